' Synchronises the exceptions of recurring calendar series between an Access database and Google
' Calendar, in both directions. PN2Google_WriteInstances_Access loads a series' exception rows
' through GetException_FromPN_Access, matches them to Google instances, cancels or moves those
' instances and writes each instance ID back through Google2PN_WriteInstanceGoogleID_Access.
' Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO goes the other way: it stores a
' Google instance as an exception row, including its original start so the first method can match
' it later. It also links the Access appointment to the series through ParentRecurringGUID, which
' PN_Delete_KalenderSerie_Exception_Access deletes by. GetRecurrenceList_Access turns a series
' pattern row into an RRULE for Google, and every method logs failures through WriteErrorLog
' instead of passing them to the caller.
Imports System.Globalization
Imports System.Data.OleDb
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Util.Store
Imports System.Net.Mail


Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pushes the Access exception rows of series KalID to the Google instances of recurring event
    ''' EventID. A Deleted row cancels the instance whose current start and end equal the row's; any
    ''' other row moves the instance whose original start equals OldStartDateTime. In both cases the
    ''' instance ID is then stored on the row.
    ''' </summary>
    Private Sub PN2Google_WriteInstances_Access(KalID As Integer, EventID As String)
        Try

            ' Alle exceptions für den Serientermin suchen
            Dim ds As DataSet = GetException_FromPN_Access(KalID)
            ' Nothing means either that the series has no exception rows or that the query failed;
            ' in both cases nothing is sent to Google.
            If Not ds Is Nothing Then

                ' Aktuellen Termin von Google-Kalender holen
                Dim request_NewEvents As EventsResource.InstancesRequest
                request_NewEvents = service.Events.Instances(Cal_ID, EventID)
                request_NewEvents.ShowDeleted = True
                request_NewEvents.MaxResults = 2500
                ' Only instances from three days before now onward are returned, up to 2500, so
                ' older exception rows find no match. ShowDeleted keeps already-cancelled
                ' instances in the list so that they can still be matched.
                request_NewEvents.TimeMin = Date.Now.AddDays(-3)
                Dim googleinstances As Events = request_NewEvents.Execute()
                Dim Calevents As List(Of Google.Apis.Calendar.v3.Data.Event) = googleinstances.Items

                ' PN-Serie-Exceptions durchgehen und in Kalender übertragen
                For Each pnExc As DataRow In ds.Tables(0).Rows
                    If pnExc("Deleted") = True Then
                        ' Exceptiontermin ist gelöscht -> nur löschen, wenn er bereits angelegt ist


                        ' Passender Google-Termin finden
                        For Each CalEvent As Google.Apis.Calendar.v3.Data.Event In Calevents

                            ' Access keeps the day and the clock time in separate fields, so the
                            ' day comes from StartDate and the time from StartTime: a StartTime of
                            ' 1899-12-30 14:30:00 yields the StartDate day at 14:30:00.
                            Dim startdt As DateTime = New DateTime(CDate(pnExc("StartDate")).Year, CDate(pnExc("StartDate")).Month, CDate(pnExc("StartDate")).Day, CDate(pnExc("StartTime")).Hour, CDate(pnExc("StartTime")).Minute, CDate(pnExc("StartTime")).Second)
                            Dim enddt As DateTime = New DateTime(CDate(pnExc("EndDate")).Year, CDate(pnExc("EndDate")).Month, CDate(pnExc("EndDate")).Day, CDate(pnExc("EndTime")).Hour, CDate(pnExc("EndTime")).Minute, CDate(pnExc("EndTime")).Second)

                            ' Sind Start und Endtime (minus die Trennzeichen) gleich ? 
                            Dim EventEqual As Boolean? =
                                        ((CalEvent.Start.DateTime = startdt) _
                                         And (CalEvent.End.DateTime = enddt))


                            ' Start.DateTime is Nothing for all-day instances, which makes
                            ' EventEqual Nothing; If treats that as False, so all-day instances
                            ' are never cancelled here.
                            If EventEqual Then
                                ' Event löschen
                                CalEvent.Status = "cancelled"
                                ' Update sends back the whole event as fetched, with only Status
                                ' and Updated changed.
                                CalEvent.Updated = pnExc("LastUpdated")
                                service.Events.Update(CalEvent, Cal_ID, CalEvent.Id).Execute
                                ' This links the row to the Google instance, which the
                                ' Google-to-Access method later looks up by GoogleInstanceID.
                                Google2PN_WriteInstanceGoogleID_Access(pnExc("ExID"), CalEvent.Id)
                            End If

                        Next


                    Else

                        ' Exceptiontermin
                        ' Exceptiontermin soll aber (lt DB) noch bestehen
                        ' also wieder anlegen
                        For Each CalEvent As Google.Apis.Calendar.v3.Data.Event In Calevents


                            ' The instance is matched by its original start time, because its
                            ' current start may already have been moved in Google.
                            Dim oldstartdt As DateTime = pnExc("OldStartDateTime")
                            Dim oldenddt As DateTime = pnExc("OldEndDateTime")
                            Dim startdt As DateTime = New DateTime(CDate(pnExc("StartDate")).Year, CDate(pnExc("StartDate")).Month, CDate(pnExc("StartDate")).Day, CDate(pnExc("StartTime")).Hour, CDate(pnExc("StartTime")).Minute, CDate(pnExc("StartTime")).Second)
                            Dim enddt As DateTime = New DateTime(CDate(pnExc("EndDate")).Year, CDate(pnExc("EndDate")).Month, CDate(pnExc("EndDate")).Day, CDate(pnExc("EndTime")).Hour, CDate(pnExc("EndTime")).Minute, CDate(pnExc("EndTime")).Second)

                            ' Ist die ursprüngliche Startzeit gleich ? 
                            Dim EventEqual As Boolean? = CalEvent.OriginalStartTime?.DateTime = oldstartdt

                            ' Matching on the original start still finds an instance that was
                            ' already moved in Google; an instance without OriginalStartTime
                            ' yields Nothing and is skipped.
                            If EventEqual Then
                                ' Event updaten
                                CalEvent.Start.DateTime = startdt
                                CalEvent.End.DateTime = enddt
                                ' Setting "confirmed" also restores an instance cancelled earlier,
                                ' because deleted instances are part of the list.
                                CalEvent.Status = "confirmed"

                                CalEvent.Updated = pnExc("LastUpdated")
                                service.Events.Update(CalEvent, Cal_ID, CalEvent.Id).Execute
                                If IsDBNull(pnExc("GoogleInstanceID")) Then
                                    ' Der gefundene Serien-Exceptiontermin hat keine Google-ID
                                ElseIf pnExc("GoogleInstanceID") = "" Then
                                    ' Der gefundene Serien-Exceptiontermin hat keine Google-ID
                                End If
                                Google2PN_WriteInstanceGoogleID_Access(pnExc("ExID"), CalEvent.Id)
                            End If
                        Next


                    End If
                Next
            End If
        Catch ex As Exception
            ' A failure on any row, in the Google call or in a field cast, ends the whole pass and
            ' leaves the remaining rows unprocessed.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the KalenderTermine rows linked to a series through ParentRecurringGUID. Returns
    ''' True only when at least one row was removed; an empty KalGUID, zero matches or an error all
    ''' give False.
    ''' </summary>
    Private Function PN_Delete_KalenderSerie_Exception_Access(KalGUID As String) As Boolean
        Try

            ' Datenbank öffnen
            Dim connection As OleDbConnection

            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            ' The check runs before any connection is opened, so an empty GUID never reaches the
            ' database.
            If KalGUID = "" Then Return False

            Dim strSQL As String = "DELETE FROM KalenderTermine WHERE ParentRecurringGUID = @KalGUID"
            connection = New OleDbConnection()
            Using connection

                connection = New OleDbConnection(conString)
                connection.Open()
                ' Create OleDbCommand object
                Dim command As OleDbCommand = New OleDbCommand(strSQL, connection)
                ' OleDb binds parameters by position, not by name, so the order of AddWithValue
                ' calls must follow the placeholders in the SQL.
                command.Parameters.AddWithValue("@KalGUID", KalGUID)

                ' Execute the command
                Dim recordsAffected As Int32 = command.ExecuteNonQuery()

                connection.Close()

                If recordsAffected > 0 Then
                    Return True
                Else
                    Return False
                End If

            End Using

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Writes a Google instance ID into the exception row ExID. Failures are logged and not
    ''' reported to the caller.
    ''' </summary>
    Private Sub Google2PN_WriteInstanceGoogleID_Access(ID As Integer, InstanceID As String)
        Try

            Dim connection As OleDbConnection = Nothing

            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            connection = New OleDbConnection(conString)
            Dim command As OleDbCommand = New OleDbCommand()

            With command
                .Connection = connection
                .CommandText = "UPDATE KalendertermineSerieExceptions SET GoogleInstanceID = @GoogleInstanceID WHERE ExID = @ExID "
                ' InstanceID is added before ExID because that is the order of the placeholders in
                ' the UPDATE, and OleDb matches parameters by position.
                .Parameters.AddWithValue("@GoogleInstanceID", InstanceID)
                .Parameters.AddWithValue("@ExID", ID)


                Try
                    connection.Open()
                    ' Execute the command
                    .ExecuteNonQuery()
                    connection.Close()
                Catch ex As Exception
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                End Try
            End With
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Loads all exception rows of series KalID after translating KalID to the series GUID. Returns
    ''' Nothing both for zero rows and on error, so one Nothing check covers both cases.
    ''' </summary>
    Private Function GetException_FromPN_Access(KalID As Integer) As DataSet
        Dim connection As OleDbConnection = Nothing

        Try
            Dim ds As New DataSet
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            connection = New OleDbConnection(conString)
            connection.Open()

            Dim command As OleDbCommand = New OleDbCommand()
            Dim da As OleDbDataAdapter = New OleDbDataAdapter()
            With command
                .Connection = connection
                .CommandText = "Select * From KalenderTermineSerieExceptions Where KalGUID = @KalGUID"
                ' A Nothing GUID is replaced by an empty string so that the parameter always has a
                ' value.
                .Parameters.AddWithValue("@KalGUID", If(GetKalGUID_FromKalID_PN_Access(KalID), ""))
                da.SelectCommand = command

                da.Fill(ds)
                connection.Close()

                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds
                Else
                    Return Nothing
                End If

            End With

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the Google recurrence for series KalID as one RRULE made of FREQ, then COUNT or
    ''' UNTIL, INTERVAL and BYDAY, joined by semicolons. Returns an empty list when no FREQ could be
    ''' set, and Nothing on error.
    ''' </summary>
    Private Function GetRecurrenceList_Access(KalID As Integer) As List(Of String)
        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDbConnection
            Dim command As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim RecurrenceList As New List(Of String)

            Dim RecurrenceLine As String = String.Empty

            Using connection

                connection = New OleDbConnection(conString)
                connection.Open()

                With command
                    .Connection = connection
                    ' KalID is an Integer, so the concatenated SQL can only contain a number here.
                    .CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                    da.SelectCommand = command
                    da.Fill(ds)
                End With

                connection.Close()

            End Using

            ' Rhythmus
            For Each ro As DataRow In ds.Tables(0).Rows

                ' Types 2 and 3 both map to MONTHLY, and type 3 differs only by the ordinal added
                ' to BYDAY below. Type 4, like 6 and any other value, sets no FREQ.
                Select Case ro("RecurrenceType")

                    Case 0
                        RecurrenceLine &= "RRULE:FREQ=DAILY"

                    Case 1
                        RecurrenceLine &= "RRULE:FREQ=WEEKLY"

                    Case 2
                        RecurrenceLine &= "RRULE:FREQ=MONTHLY"

                    Case 3
                        RecurrenceLine &= "RRULE:FREQ=MONTHLY"

                    Case 5
                        RecurrenceLine &= "RRULE:FREQ=YEARLY"

                    Case 6

                End Select


                ' Ende (Anzahl Wiederholungen oder Datum)
                Dim enddate As String = String.Empty
                Dim occurrences As String
                If ro("NoEndDate") = False Then
                    ' The end is moved to the last second of PatternEndDate. Midnight plus one day
                    ' minus one second gives 23:59:59 local time, which in a zone one hour ahead
                    ' of UTC becomes 22:59:59Z of the same day.
                    enddate = Format(CDate(ro("PatternEndDate")).AddDays(1).AddSeconds(-1).ToUniversalTime, "yyyyMMdd'T'HHmmss'Z'")

                    occurrences = ro("Occurrences").ToString

                    ' An empty Occurrences value adds no COUNT, which leaves the rule without an
                    ' end.
                    If ro("EndOnOccurences") = True Then
                        ' Wiederholungsanzahl, nur falls PN kein Datum angibt

                        If occurrences <> "" Then
                            If RecurrenceLine <> "" Then RecurrenceLine &= ";"
                            RecurrenceLine &= "COUNT=" & occurrences
                        End If
                    End If

                    ' The two checks exclude each other, so a rule gets COUNT or UNTIL but never
                    ' both; with NoEndDate set, neither is added.
                    If ro("EndOnOccurences") = False Then
                        If RecurrenceLine <> "" Then RecurrenceLine &= ";"
                        ' The end date is sent as the end of that local day in UTC, so the last
                        ' occurrence stays in the series.
                        RecurrenceLine &= "UNTIL=" & enddate
                    End If
                End If

                ' Interval
                Dim interval As String = ro("Interval").ToString
                ' ToString of a DBNull field gives "", so a missing Interval adds nothing and the
                ' RRULE default interval of 1 applies.
                If interval <> "" Then
                    If RecurrenceLine <> "" Then RecurrenceLine &= ";"
                    RecurrenceLine &= "INTERVAL=" & interval
                End If

                ' Wochentage
                Dim byDay As String = ConvertDayOfWeekMaskToByDAY(ro("DayOfWeekMask"))
                ' Bei Monatserkennung auch instance davorsetzen
                If ro("RecurrenceType") = 3 Then
                    ' The instance number is placed in front of the weekday code. If Instance is 2
                    ' and byDay is "MO", the result is "2MO".
                    ' Instance 5 is the last such weekday, -1 in RRULE. Each day gets the ordinal.
                    Dim Ordinal As String = If(ro("Instance") = 5, "-1", ro("Instance").ToString)
                    ' With several days, each one gets the ordinal: Instance 3 and "MO,FR" give
                    ' "3MO,3FR".
                    byDay = Ordinal & byDay.Replace(",", "," & Ordinal)
                End If

                If byDay <> "" Then
                    If RecurrenceLine <> "" Then RecurrenceLine &= ";"
                    RecurrenceLine &= "BYDAY=" & byDay
                End If


            Next

            ' A relative yearly series has no FREQ that Google shows, so it gets no rule at all.
            If RecurrenceLine.StartsWith("RRULE") Then RecurrenceList.Add(RecurrenceLine)

            Return RecurrenceList

        Catch ex As Exception

            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            ' Nothing on error can be told apart from the empty list returned when no rule
            ' applies.
            Return Nothing

        End Try
    End Function



    ''' <summary>
    ''' Copies one Google instance of a recurring event into KalenderTermineSerieExceptions. It
    ''' inserts a row when none has this instance ID yet and edits the existing row otherwise, then
    ''' marks appointment KalID as belonging to the series. RecEventID is the parent event's Google
    ''' ID and is used only to find the series GUID.
    ''' </summary>
    Private Sub Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(ByVal RecEventID As String, _
                                                    CalEvent As Google.Apis.Calendar.v3.Data.Event, KalID As Integer)

        ' Serien-Exception auf dem Kalender updaten
        Try
            ' In VB a Nothing string equals "", so events without a RecurringEventId also return
            ' here.
            If CalEvent.RecurringEventId = "" Then
                ' Kein RecurringEvent - nicht PN überschreiben
                Return
            End If

            ' Termin als Exception updaten
            Dim KalGUID As String = GetKalGUID_FromGoogleUID_PN_Access(RecEventID)


            ' Without a series GUID the exception row would have no parent, so nothing is written.
            If KalGUID = "" Then

                Return

            End If


            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDbConnection
            Dim command As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet


            Using connection

                connection = New OleDbConnection(conString)
                connection.Open()

                With command
                    .Connection = connection
                    .CommandText = "SELECT * FROM KalenderTermineSerieExceptions WHERE GoogleInstanceID = @GoogleInstanceID"
                    ' This select only decides whether a row for the instance already exists; the
                    ' row itself is written through DAO below.
                    .Parameters.AddWithValue("@GoogleInstanceID", If(CalEvent.Id, ""))
                    da.SelectCommand = command
                    da.Fill(ds)
                End With

                connection.Close()

            End Using


            Dim _cb As New OleDbCommandBuilder(da)
            _cb.ConflictOption = ConflictOption.OverwriteChanges
            _cb.RefreshSchema()

            ' neu
            Dim clsid As New Guid("00000100-0000-0010-8000-00AA006D2EA4")
            ' The DAO engine is created as a COM object from its class ID, and the table is then
            ' opened as a recordset positioned on its first record.
            Dim daoEngine As DAO.DBEngine = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(clsid)), DAO.DBEngine)
            Dim db As DAO.Database = daoEngine.OpenDatabase(AccessDatenpfad)
            Dim neuRecordset As DAO.Recordset = db.OpenRecordset("KalenderTermineSerieExceptions")


            ' The walk in the Else branch relies on the select above having found the row.
            ' Convert.ToString turns Null IDs into empty strings so the comparison does not fail
            ' on them.
            If ds.Tables(0).Rows.Count = 0 Then

                ' Eintrag anlegen
                neuRecordset.AddNew()
            Else
                ' Eintrag updaten: the table is walked to the row with this Google instance ID.
                Do Until Convert.ToString(neuRecordset.Fields.Item("GoogleInstanceID").Value) = CalEvent.Id
                    neuRecordset.MoveNext()
                Loop
                neuRecordset.Edit()
            End If

            ' Nach Serverzeit journalisieren
            neuRecordset.Fields.Item("LastUpdated").Value = New Date(CalEvent.Updated.Value.Year, CalEvent.Updated.Value.Month, CalEvent.Updated.Value.Day, CalEvent.Updated.Value.Hour, CalEvent.Updated.Value.Minute, CalEvent.Updated.Value.Second)

            If Not CalEvent.Start.DateTime Is Nothing Then

                ' A timed start is split the Access way: the day goes to StartDate and the clock
                ' time to StartTime on 1899-12-30, so 14:30:15 becomes 1899-12-30 14:30:15, the
                ' form PN2Google_WriteInstances_Access recombines.
                neuRecordset.Fields.Item("StartDate").Value = New Date(CalEvent.Start.DateTime.Value.Year, CalEvent.Start.DateTime.Value.Month, CalEvent.Start.DateTime.Value.Day)
                Dim startTime As New Date(1899, 12, 30, CalEvent.Start.DateTime.Value.Hour, CalEvent.Start.DateTime.Value.Minute, CalEvent.Start.DateTime.Value.Second)
                neuRecordset.Fields.Item("StartTime").Value = startTime

            Else
                ' All-day events carry only the Start.Date string, so StartTime gets a fixed
                ' 06:00.
                neuRecordset.Fields.Item("StartDate").Value = CDate(CalEvent.Start.Date)

                ' Zeit leeren
                Dim startTime As New Date(1899, 12, 30, 6, 0, 0)
                neuRecordset.Fields.Item("StartTime").Value = startTime
            End If


            If Not CalEvent.End.DateTime Is Nothing Then


                neuRecordset.Fields.Item("EndDate").Value = New Date(CalEvent.End.DateTime.Value.Year, CalEvent.End.DateTime.Value.Month, CalEvent.End.DateTime.Value.Day)
                Dim endTime As New Date(1899, 12, 30, CalEvent.End.DateTime.Value.Hour, CalEvent.End.DateTime.Value.Minute, CalEvent.End.DateTime.Value.Second)
                neuRecordset.Fields.Item("EndTime").Value = endTime
            Else
                ' Google's all-day end date is exclusive, so one day is subtracted: a one-day
                ' event whose End.Date is the next day gets its own day as EndDate. EndTime gets a
                ' fixed 22:00.
                neuRecordset.Fields.Item("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(CalEvent.End.Date))

                ' Zeit leeren
                Dim endTime As New Date(1899, 12, 30, 22, 0, 0)
                neuRecordset.Fields.Item("EndTime").Value = endTime
            End If

            '' Das Original-Start Datum der Serien Exception (bei geänderten Terminen wichtig!)
            If Not CalEvent.OriginalStartTime Is Nothing Then
                ' PN2Google_WriteInstances_Access matches OriginalStartTime against this field, so
                ' it must keep the instance's original slot after the instance is moved.
                neuRecordset.Fields.Item("OldStartDateTime").Value = CalEvent.OriginalStartTime.DateTime
            Else
                neuRecordset.Fields.Item("OldStartDateTime").Value = CalEvent.Start.DateTime
            End If

            ' The original end is the original start plus the instance's duration.
            neuRecordset.Fields.Item("OldEndDateTime").Value = CalEvent.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
            neuRecordset.Fields.Item("KalGUID").Value = KalGUID


            ' A cancelled Google instance becomes a Deleted row, which the Access-to-Google pass
            ' cancels rather than moves.
            If CalEvent.Status = "cancelled" Then
                neuRecordset.Fields.Item("Deleted").Value = True
            Else
                neuRecordset.Fields.Item("Deleted").Value = False
            End If

            ' Google Instance ID
            neuRecordset.Fields.Item("GoogleInstanceID").Value = CalEvent.Id


            Try

                ' A failed save is only logged, so the appointment row below is still updated.
                neuRecordset.Update()

            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            End Try

            ' ParentID in Termin speichern und accesstermin 
            Dim terminRecordset As DAO.Recordset = db.OpenRecordset("Select * FROM KalenderTermine WHERE ID = " & KalID)
            ' Only an existing appointment row is changed; ParentRecurringGUID is the key
            ' PN_Delete_KalenderSerie_Exception_Access deletes by.
            If Not terminRecordset.EOF Then
                terminRecordset.Edit()
                terminRecordset.Fields.Item("KzOutlookNotSync").Value = True
                terminRecordset.Fields.Item("ParentRecurringGUID").Value = KalGUID
                ' Unlike the exception row, this keeps the full Updated value without cutting it
                ' to whole seconds.
                terminRecordset.Fields.Item("LastUpdated").Value = CalEvent.Updated.Value
                terminRecordset.Update()
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

End Class
