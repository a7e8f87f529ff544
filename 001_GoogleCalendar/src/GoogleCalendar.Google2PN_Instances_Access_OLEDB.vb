' Writes the instances and recurrence patterns of Google Calendar series into an Access database
' through OLE DB, and in one case writes back to Google. The instance routine walks a series'
' instances and records cancelled ones as exception rows flagged Deleted. It also records
' individually changed instances as new or updated exception rows, and for existing rows it
' compares last-updated stamps to decide whether Google or the database wins. The other routines
' delete a series' pattern row or exception rows by KalID, and insert a pattern row built from the
' event and the recurrence values its caller parsed. Dates and times go into separate columns,
' with times on Access's zero date, and all-day events map to a fixed 06:00 to 22:00 slot.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Data.OleDb
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Util.Store
Imports System.IO


Partial Public Class GoogleCalendar
    Inherits Form

#Region "Variablen"

#End Region

#Region "Recurrence_Instances_Import"

    ' ################################################################################################################
    ' ############################ Updates und Appointmets are in one File/Database!!!!!!!! ##########################
    ' ################################################################################################################
    Private Function Google2PN_Recurrence_Instances_Access_OLEDB(ByVal CalEvent As [Event], items As List(Of [Event]), ID As Integer, ByVal oConn As OleDbConnection)
        ' Checks each Google instance of the series CalEvent against the exception rows of series
        ' ID. The two checks below are independent, so a cancelled instance whose Sequence also
        ' differs from the series passes through both. oConn must arrive closed, because each step
        ' opens and closes it itself and opening an already open connection throws.
        Try

            ' Each instance is matched to exception rows by the series KalID together with its own
            ' Google instance Id.
            For Each Item As [Event] In items

                ' A cancelled instance becomes a deleted exception: any existing rows for it are
                ' flagged, and if there are none a flagged row is inserted.
                If Item.Status = "cancelled" Then

                    Dim cmd As New OleDbCommand()
                    Dim da As New OleDbDataAdapter()
                    Dim ds As New DataSet()
                    Dim CmdBuilder As OleDbCommandBuilder

                    ' The connection is open only around the fill and closed right after, so the
                    ' later insert or adapter update can open it again.
                    oConn.Open()
                    cmd.Connection = oConn
                    ' OLE DB binds the ? marks by position, so KalID must be added before
                    ' GoogleInstanceID.
                    cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = ? AND GoogleInstanceID = ?"
                    cmd.Parameters.AddWithValue("@KalID", ID)
                    cmd.Parameters.AddWithValue("@GoogleInstanceID", Item.Id)
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    oConn.Close()

                    ' The builder derives the UPDATE command from the select. OverwriteChanges
                    ' makes it match rows by primary key alone, so da.Update needs a key in the
                    ' table and overwrites whatever is stored.
                    CmdBuilder = New OleDbCommandBuilder(da)
                    CmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
                    CmdBuilder.RefreshSchema()

                    ' Every row that matches this instance is flagged, and da.Update then writes
                    ' only the rows whose state changed.
                    If ds.Tables(0).Rows.Count <> 0 Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            row.BeginEdit()
                            row("Deleted") = True
                            row.EndEdit()
                        Next
                        da.Update(ds)
                    Else
                        Dim command As New OleDbCommand
                        command.Connection = oConn

                        ' OLE DB ignores the @ names and binds by order, so the parameters below
                        ' must be added in the same order as the VALUES list.
                        command.CommandText = "INSERT INTO KalendertermineSerieExceptions (LastUpdated, StartDate, StartTime, EndDate, EndTime, OldStartDateTime, OldEndDateTime, KalID, Deleted, GoogleInstanceID) " & _
                        " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID); "
                        ' The enum passed here is only the parameter's first value, and the
                        ' assigned Value replaces it. Rebuilding the DateTime keeps whole seconds
                        ' and drops any sub-second part of Item.Updated.
                        command.Parameters.AddWithValue("@LastUpdated", OleDbType.DBTimeStamp).Value = New DateTime(Item.Updated.Value.Year, Item.Updated.Value.Month, Item.Updated.Value.Day, Item.Updated.Value.Hour, Item.Updated.Value.Minute, Item.Updated.Value.Second)

                        ' Im Fall von GanzTägig ste.Start.DateTime ist Nothing
                        ' Bedingung muss also sein: If Not Nothing.
                        If Item.Start.DateTime.HasValue Then

                            ' Timed instance: the date column gets midnight of the start day, and
                            ' the time column gets the clock time on Access's zero date. For
                            ' example, a 14:30:00 start is split into that day at 00:00 and the
                            ' zero date at 14:30:00.
                            command.Parameters.AddWithValue("@StartDate", OleDbType.DBTimeStamp).Value = New DateTime(Item.Start.DateTime.Value.Year, Item.Start.DateTime.Value.Month, Item.Start.DateTime.Value.Day)
                            Dim dtmStart As Date = New DateTime(1899, 12, 30, Item.Start.DateTime.Value.Hour, Item.Start.DateTime.Value.Minute, Item.Start.DateTime.Value.Second)
                            command.Parameters.AddWithValue("@StartTime", OleDbType.DBTimeStamp).Value = dtmStart

                        Else
                            ' All-day instance: Start.Date holds the day as text and is passed
                            ' unchanged, while the time is fixed at 06:00.
                            command.Parameters.AddWithValue("@StartDate", OleDbType.DBTimeStamp).Value = Item.Start.Date
                            Dim dtmStart As Date = New DateTime(1899, 12, 30, 6, 0, 0)
                            command.Parameters.AddWithValue("@StartTime", OleDbType.DBTimeStamp).Value = dtmStart
                        End If

                        If Item.End.DateTime.HasValue Then
                            command.Parameters.AddWithValue("@EndDate", OleDbType.DBTimeStamp).Value = New DateTime(Item.End.DateTime.Value.Year, Item.End.DateTime.Value.Month, Item.End.DateTime.Value.Day)
                            Dim dtmEnd As Date = New DateTime(1899, 12, 30, Item.End.DateTime.Value.Hour, Item.End.DateTime.Value.Minute, Item.End.DateTime.Value.Second)
                            command.Parameters.AddWithValue("@EndTime", OleDbType.DBTimeStamp).Value = dtmEnd

                        Else
                            ' Google's all-day end date is exclusive, so one day is subtracted to
                            ' store the instance's last day. With the fixed 22:00 end time, an
                            ' all-day instance covers 06:00 to 22:00.
                            Dim dtmEndDate As Date = DateAdd(DateInterval.Day, -1, CDate(Item.End.Date))
                            command.Parameters.AddWithValue("@EndDate", OleDbType.DBTimeStamp).Value = dtmEndDate
                            Dim dtmEnd As Date = New DateTime(1899, 12, 30, 22, 0, 0)
                            command.Parameters.AddWithValue("@EndTime", OleDbType.DBTimeStamp).Value = dtmEnd
                        End If

                        ' Old start and end are the instance's original slot: its original start,
                        ' and that plus the series' duration. An all-day instance has no date-time,
                        ' so both are stored as Null.
                        command.Parameters.AddWithValue("@OldStartDateTime", OleDbType.DBTimeStamp).Value = If(CType(Item.OriginalStartTime.DateTime, Object), DBNull.Value)
                        ' Example: an original start of 09:00 in a series that runs 09:00 to 10:30
                        ' gives an old end of 10:30.
                        command.Parameters.AddWithValue("@OldEndDateTime", OleDbType.DBTimeStamp).Value = If(CType(Item.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                        command.Parameters.AddWithValue("@KalID", ID)
                        ' Deleted is set directly, because this new row exists only to record the
                        ' cancellation.
                        command.Parameters.AddWithValue("@Deleted", True)
                        command.Parameters.AddWithValue("@GoogleInstanceID", Item.Id)

                        ' Update the Database
                        Try
                            ' A failed insert is logged with the KalID and does not stop the
                            ' remaining instances.
                            oConn.Open()
                            command.ExecuteNonQuery()
                            oConn.Close()

                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                        End Try

                    End If

                End If

                ' A Sequence that differs from the series marks an instance that was changed on
                ' its own. If either value is Nothing, the comparison yields Nothing, which If
                ' treats as False, so such instances are skipped.
                If Item.Sequence <> CalEvent.Sequence Then

                    Dim cmd As New OleDbCommand()
                    Dim da As New OleDbDataAdapter()
                    Dim ds As New DataSet()
                    Dim CmdBuilder As OleDbCommandBuilder

                    oConn.Open()
                    cmd.Connection = oConn
                    ' This is the same lookup as for cancellations; an instance that already has
                    ' rows gets them updated instead of a second insert.
                    cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = ? AND GoogleInstanceID = ?"
                    cmd.Parameters.AddWithValue("@KalID", ID)
                    cmd.Parameters.AddWithValue("@GoogleInstanceID", Item.Id)
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    oConn.Close()

                    CmdBuilder = New OleDbCommandBuilder(da)
                    CmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
                    CmdBuilder.RefreshSchema()
                    ' No row exists for this instance yet, so one is inserted from Google's
                    ' values. It has the same shape as the cancellation insert but leaves the
                    ' Deleted column out.
                    If ds.Tables(0).Rows.Count = 0 Then

                        ' ' ' ' ' The idea is to change a appointment schedule in the database ' ' ' ' '

                        Dim command As New OleDbCommand
                        command.Connection = oConn
                        command.CommandText = "INSERT INTO KalendertermineSerieExceptions (LastUpdated, StartDate, StartTime, EndDate, EndTime, OldStartDateTime, OldEndDateTime, KalID, GoogleInstanceID) " & _
                        " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @GoogleInstanceID); "
                        command.Parameters.AddWithValue("@LastUpdated", OleDbType.DBTimeStamp).Value = New DateTime(Item.Updated.Value.Year, Item.Updated.Value.Month, Item.Updated.Value.Day, Item.Updated.Value.Hour, Item.Updated.Value.Minute, Item.Updated.Value.Second)

                        ' Im Fall von GanzTägig ste.Start.DateTime ist Nothing
                        ' Bedingung muss also sein: If Not Nothing.
                        If Item.Start.DateTime.HasValue Then

                            command.Parameters.AddWithValue("@StartDate", OleDbType.DBTimeStamp).Value = New DateTime(Item.Start.DateTime.Value.Year, Item.Start.DateTime.Value.Month, Item.Start.DateTime.Value.Day)
                            Dim dtmStart As Date = New DateTime(1899, 12, 30, Item.Start.DateTime.Value.Hour, Item.Start.DateTime.Value.Minute, Item.Start.DateTime.Value.Second)
                            command.Parameters.AddWithValue("@StartTime", OleDbType.DBTimeStamp).Value = dtmStart

                        Else
                            command.Parameters.AddWithValue("@StartDate", OleDbType.DBTimeStamp).Value = Item.Start.Date
                            Dim dtmStart As Date = New DateTime(1899, 12, 30, 6, 0, 0)
                            command.Parameters.AddWithValue("@StartTime", OleDbType.DBTimeStamp).Value = dtmStart
                        End If

                        If Item.End.DateTime.HasValue Then
                            command.Parameters.AddWithValue("@EndDate", OleDbType.DBTimeStamp).Value = New DateTime(Item.End.DateTime.Value.Year, Item.End.DateTime.Value.Month, Item.End.DateTime.Value.Day)
                            Dim dtmEnd As Date = New DateTime(1899, 12, 30, Item.End.DateTime.Value.Hour, Item.End.DateTime.Value.Minute, Item.End.DateTime.Value.Second)
                            command.Parameters.AddWithValue("@EndTime", OleDbType.DBTimeStamp).Value = dtmEnd

                        Else
                            Dim dtmEndDate As Date = DateAdd(DateInterval.Day, -1, CDate(Item.End.Date))
                            command.Parameters.AddWithValue("@EndDate", OleDbType.DBTimeStamp).Value = dtmEndDate
                            Dim dtmEnd As Date = New DateTime(1899, 12, 30, 22, 0, 0)
                            command.Parameters.AddWithValue("@EndTime", OleDbType.DBTimeStamp).Value = dtmEnd
                        End If

                        command.Parameters.AddWithValue("@OldStartDateTime", OleDbType.DBTimeStamp).Value = If(CType(Item.OriginalStartTime.DateTime, Object), DBNull.Value)
                        command.Parameters.AddWithValue("@OldEndDateTime", OleDbType.DBTimeStamp).Value = If(CType(Item.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                        command.Parameters.AddWithValue("@KalID", ID)

                        command.Parameters.AddWithValue("@GoogleInstanceID", Item.Id)

                        ' Update the Database
                        Try
                            oConn.Open()
                            command.ExecuteNonQuery()
                            oConn.Close()

                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                        End Try
                    Else
                        ' Dieser Zweig tritt in Kraft wenn eine eine Ausnahme für eine Serienpatter zum wiederholten male 
                        ' geändert wird. also egal ob alles oder nur ein Serientermin


                        ' ' ' ' ' ' ' ' ' ' ' ' ' '
                        'Now We Update the Recordset with the new Values
                        ' ' ' ' ' ' ' ' ' ' ' ' ' '

                        For Each row As DataRow In ds.Tables(0).Rows

                            ' An dieser Stelle wird in PN später entschieden welches hochgeladen wird.
                            ' Das wird mit "Last Updated in der tabelle"-Verglichen!!!!!!
                            If row("LastUpdated") > Item.Updated Then

                                ' since the Date and the Time are different columns we will build the thing new:
                                Dim StartD As Date = row("StartDate")
                                ' Reached when the stored LastUpdated is later than Google's
                                ' stamp, compared late-bound between the row's Object value and
                                ' the nullable Updated. The separate date and time columns are
                                ' recombined here: a StartDate at midnight plus a StartTime of
                                ' 14:30 on the zero date give that day at 14:30.
                                Dim StartT As Date = row("StartTime")
                                Dim dtmStart As Date = New Date(StartD.Year, StartD.Month, StartD.Day, StartT.Hour, StartT.Minute, StartT.Second)
                                Dim EndpatternD As Date = row("EndDate")
                                Dim EndpatternT As Date = row("EndTime")
                                Dim dtmEnd As Date = New Date(EndpatternD.Year, EndpatternD.Month, EndpatternD.Day, EndpatternT.Hour, EndpatternT.Minute, EndpatternT.Second)

                                ' Only DateTime is set on the new EventDateTime values, so the
                                ' instance is sent as a timed event even if Google had it as
                                ' all-day.
                                Dim StartET As EventDateTime = New EventDateTime() With {.DateTime = dtmStart}
                                Dim EndET As EventDateTime = New EventDateTime() With {.DateTime = dtmEnd}
                                Item.Start = StartET
                                Item.End = EndET

                                Dim DatePNLastUpdated As Date = row("LastUpdated")
                                ' The local Item also takes the row's stamp before it is sent.
                                Item.Updated = DatePNLastUpdated

                                ' Sends the instance back to Google through the class's service
                                ' and Cal_ID. An exception here has no inner handler, so it goes
                                ' to the outer Catch and ends the loop for all remaining
                                ' instances.
                                service.Events.Update(Item, Cal_ID, Item.Id).Execute()


                            Else

                                ' Hier kann die PN-Tabelle einfach aus Google aktualisiert werden.

                                row.BeginEdit()

                                ' Google's stamp is equal or newer, so its stamp and times are
                                ' copied into the row. They use the same date/time split and
                                ' all-day defaults as the inserts above.
                                row("LastUpdated") = New DateTime(Item.Updated.Value.Year, Item.Updated.Value.Month, Item.Updated.Value.Day, Item.Updated.Value.Hour, Item.Updated.Value.Minute, Item.Updated.Value.Second)
                                row("GoogleInstanceID") = Item.Id


                                ' Im Fall von GanzTägig ste.Start.DateTime ist Nothing
                                ' Bedingung muss also sein: If Not Nothing.
                                If Item.Start.DateTime.HasValue Then
                                    row("StartDate") = New DateTime(Item.Start.DateTime.Value.Year, Item.Start.DateTime.Value.Month, Item.Start.DateTime.Value.Day)
                                    Dim dtmStart As Date = New DateTime(1899, 12, 30, Item.Start.DateTime.Value.Hour, Item.Start.DateTime.Value.Minute, Item.Start.DateTime.Value.Second)
                                    row("StartTime") = dtmStart

                                Else
                                    row("StartDate") = Item.Start.Date
                                    Dim dtmStart As Date = New DateTime(1899, 12, 30, 6, 0, 0)
                                    row("StartTime") = dtmStart
                                End If

                                If Item.End.DateTime.HasValue Then
                                    row("EndDate") = New DateTime(Item.End.DateTime.Value.Year, Item.End.DateTime.Value.Month, Item.End.DateTime.Value.Day)
                                    Dim dtmEnd As Date = New DateTime(1899, 12, 30, Item.End.DateTime.Value.Hour, Item.End.DateTime.Value.Minute, Item.End.DateTime.Value.Second)
                                    row("EndTime") = dtmEnd

                                Else
                                    Dim dtmEndDate As Date = DateAdd(DateInterval.Day, -1, CDate(Item.End.Date))
                                    row("EndDate") = dtmEndDate
                                    Dim dtmEnd As Date = New DateTime(1899, 12, 30, 22, 0, 0)
                                    row("EndTime") = dtmEnd
                                End If

                                row.EndEdit()
                                Try
                                    ' Update runs once per row. Rows already written were
                                    ' accepted, so each call writes only what changed since the
                                    ' last one, and a failure is logged without leaving the loop.
                                    da.Update(ds)
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                End Try
                            End If
                        Next

                    End If ' Ende Zweig nicht die Exception


                End If

            Next

        Catch ex As Exception
            ' Anything not handled inside ends up here, such as a failed fill or Google update,
            ' and the instances after it are then not processed.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try


    End Function


#End Region

#Region "Recurrence Kommandozentrale"

    ''' <summary>
    ''' Deletes the pattern rows of a series and returns True only when at least one row was
    ''' removed. An ID below 1, no matching row or any exception gives False.
    ''' </summary>
    Private Function DeleteKalenderTerminSerie_Access(ID As Integer) As Boolean
        Try
            ' Uses the ACE OLE DB provider with the class's database path; the other routines
            ' build the same string.
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            If ID < 1 Then
                Return False
            Else

                Dim conn As New OleDbConnection()
                Dim qstring As String = "DELETE FROM KalenderTermineSerie WHERE KalID = " & ID
                Using conn
                    ' conn is replaced by a connection built from conString, and that connection
                    ' is the one opened and used for the delete.
                    conn = New OleDbConnection(conString)
                    conn.Open()
                    Dim objCmd As New OleDbCommand(qstring, conn)
                    Dim count = objCmd.ExecuteNonQuery()
                    conn.Close()
                    ' ExecuteNonQuery returns the number of deleted rows, so 0 means the series
                    ' had no pattern row.
                    If count > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every exception row of a series, matched by its GUID or by its KalID. Returns True
    ''' if any row went, and False for an ID below 1, no match or an exception.
    ''' </summary>
    Private Function DeleteKalenderTerminSerieExceptions_Access(ID As Integer) As Boolean
        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            If ID < 1 Then
                Return False
            Else
                Dim conn As New OleDbConnection()
                ' Exception rows are matched by KalGUID, so the KalID is first mapped to its GUID.
                ' Rows that the instance sync wrote with the KalID alone are matched by KalID.
                Dim qstringGuid As String = GetKalGUID_FromKalID_PN_Access(ID)
                ' The parameters are added in the order of the ? marks, GUID first. Access table
                ' names ignore case, so this is the table the instance routine writes to.
                Dim qstring As String = "DELETE FROM KalenderTermineSerieExceptions WHERE KalGUID = ? OR KalID = ?"
                Using conn
                    conn = New OleDbConnection(conString)
                    conn.Open()
                    Dim objCmd As New OleDbCommand(qstring, conn)
                    objCmd.Parameters.AddWithValue("@KalGUID", qstringGuid)
                    objCmd.Parameters.AddWithValue("@KalID", ID)
                    Dim count = objCmd.ExecuteNonQuery()
                    conn.Close()
                    If count > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one pattern row for KalID, taken from the event's first occurrence and the
    ''' recurrence values its caller parsed. Until equal to the default Date means no UNTIL was
    ''' given, and Count 0 means no COUNT. Errors only reach the debug output.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_Access_OLEDB(ByVal RecurrenceType As Integer, ByVal KalID As Integer, ByVal evnt As Google.Apis.Calendar.v3.Data.Event, ByVal Interval As Integer, ByVal Count As Integer, ByVal Until As Date, ByVal ByDay As String())

        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim conn As New OleDbConnection()
            Dim command As New OleDbCommand()

            ' Opening and closing once makes an unreachable database throw into the outer Catch
            ' before the command is built. conn keeps the connection made from conString, which is
            ' reopened for the insert.
            Using conn
                conn = New OleDbConnection(conString)
                conn.Open()
                conn.Close()
            End Using

            command.Connection = conn

            ' Parameters bind by position, so the Add calls below follow the VALUES order exactly.
            ' Moving one block would shift every later value into the wrong column.
            command.CommandText = "INSERT INTO KalenderTermineSerie (" & _
                          "[PatternStartDate], [PatternEndDate], [StartTime], [EndTime], [KalID]," & _
                          " [RecurrenceType], [Interval],  [Duration], [DayOfMonth], [DayOfWeekMask], [Instance], [MonthOfYear]," & _
                          " [NoEndDate], [Occurrences], [SerienText], [EndOnOccurences], [EndOnDate]) " & _
                          " VALUES (@PatternStartDate, @PatternEndDate, @StartTime, @EndTime, @KalID, " & _
                          "@RecurrenceType, @Interval,  @Duration, @DayOfMonth, @DayOfWeekMask, @Instance, @MonthOfYear, " & _
                          " @NoEndDate, @Occurrences, @Serientext, @EndOnOccurences, @EndOnDate)"

            ' The pattern starts on the first occurrence's day, with no time part.
            If evnt.Start.DateTime.HasValue Then

                Dim param As New OleDbParameter("@PatternStartDate", OleDbType.DBTimeStamp)
                param.Value = New DateTime(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                command.Parameters.Add(param)

            Else

                Dim pStart As Date = evnt.Start.Date
                Dim param As New OleDbParameter("@PatternStartDate", OleDbType.DBTimeStamp)
                param.Value = pStart
                command.Parameters.Add(param)

            End If

            ' #12:00:00 AM# is the default Date value, meaning no UNTIL was passed. The end date
            ' then comes from the event's own end, and for all-day events one day is subtracted
            ' because Google's end date is exclusive.
            If DateTime.Compare(Until, #12:00:00 AM#) = 0 Then
                If evnt.End.DateTime.HasValue Then
                    Dim param As New OleDbParameter("@PatternEndDate", OleDbType.DBTimeStamp)
                    param.Value = New DateTime(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                    command.Parameters.Add(param)

                Else

                    Dim pEnd As Date = evnt.End.Date
                    pEnd = pEnd.AddDays(-1)
                    command.Parameters.AddWithValue("@PatternEndDate", OleDbType.DBTimeStamp).Value = pEnd
                End If
            Else

                Dim param As New OleDbParameter("@PatternEndDate", OleDbType.DBTimeStamp)
                ' With an UNTIL, the pattern ends on that value exactly as it was passed.
                param.Value = Until
                command.Parameters.Add(param)

            End If


            ' Times sit on the zero date, as in the exception rows, and all-day events get 06:00
            ' and 22:00.
            If evnt.Start.DateTime.HasValue Then
                Dim param As New OleDbParameter("@StartTime", OleDbType.DBTimeStamp)
                param.Value = New DateTime(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                command.Parameters.Add(param)
            Else
                Dim param As New OleDbParameter("@StartTime", OleDbType.DBTimeStamp)
                param.Value = New DateTime(1899, 12, 30, 6, 0, 0)
                command.Parameters.Add(param)
            End If
            If evnt.End.DateTime.HasValue Then

                Dim param As New OleDbParameter("@EndTime", OleDbType.DBTimeStamp)
                param.Value = New DateTime(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                command.Parameters.Add(param)
            Else
                Dim param As New OleDbParameter("@EndTime", OleDbType.DBTimeStamp)
                param.Value = New DateTime(1899, 12, 30, 22, 0, 0)
                command.Parameters.Add(param)
            End If

            command.Parameters.AddWithValue("@KalID", OleDbType.Integer).Value = KalID

            command.Parameters.AddWithValue("@RecurrenceType", OleDbType.Integer).Value = RecurrenceType
            ' An RRULE without INTERVAL repeats every period, so 0 is stored as 1.
            If Interval = 0 Then
                command.Parameters.AddWithValue("@Interval", OleDbType.Integer).Value = 1
            Else
                command.Parameters.AddWithValue("@Interval", OleDbType.Integer).Value = Interval
            End If

            If evnt.Start.DateTime.HasValue And evnt.End.DateTime.HasValue Then
                ' Duration is in minutes, so 09:00 to 10:30 gives 90. All-day events get 960, the
                ' 16 hours between the 06:00 and 22:00 defaults.
                command.Parameters.AddWithValue("@Duration", OleDbType.Integer).Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes)
            Else
                command.Parameters.AddWithValue("@Duration", OleDbType.Integer).Value = 960
            End If

            ' Day of month here, and month of year further down, come from the first occurrence;
            ' for all-day events the date text is first converted to Date.
            If evnt.Start.DateTime.HasValue Then
                command.Parameters.AddWithValue("@DayOfMonth", OleDbType.Integer).Value = evnt.Start.DateTime.Value.Day
            Else
                Dim pStart As Date = evnt.Start.Date
                command.Parameters.AddWithValue("@DayOfMonth", OleDbType.Integer).Value = pStart.Day
            End If


            ' Only type 3 passes True to ConvertByDayToDayOfWeekMask and reads an ordinal. If
            ' ByDay is empty there, ByDay(0) throws and the outer Catch leaves the row unwritten.
            Select Case RecurrenceType
                Case 3 'Monthly with Instance and Weekday 3rd Sunday
                    command.Parameters.AddWithValue("@DayOfWeekMask", OleDbType.Integer).Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                    ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                    ' instance 5, and an entry without an ordinal 0.
                    command.Parameters.AddWithValue("@Instance", OleDbType.Integer).Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                Case Else
                    command.Parameters.AddWithValue("@DayOfWeekMask", OleDbType.Integer).Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                    command.Parameters.AddWithValue("@Instance", OleDbType.Integer).Value = 0
            End Select


            If evnt.Start.DateTime.HasValue Then
                command.Parameters.AddWithValue("@MonthOfYear", OleDbType.Integer).Value = evnt.Start.DateTime.Value.Month
            Else
                Dim pStart As Date = evnt.Start.Date
                command.Parameters.AddWithValue("@MonthOfYear", OleDbType.Integer).Value = pStart.Month
            End If


            ' The three end flags follow from Count and Until. COUNT=10 gives NoEndDate False,
            ' EndOnOccurences True and EndOnDate False; an UNTIL alone gives False, False, True;
            ' neither gives True, False, False.
            If Count > 0 Or DateTime.Compare(Until, #12:00:00 AM#) <> 0 Then
                command.Parameters.AddWithValue("@NoEndDate", False)
            Else
                command.Parameters.AddWithValue("@NoEndDate", True)
            End If

            command.Parameters.AddWithValue("@Occurrences", OleDbType.Integer).Value = Count
            ' An event without a title gets an empty series text.
            command.Parameters.AddWithValue("@Serientext", If(evnt.Summary, ""))


            If Count > 0 Then
                command.Parameters.AddWithValue("@EndOnOccurences", True)
            Else
                command.Parameters.AddWithValue("@EndOnOccurences", False)
            End If

            ' Until <> Nothing compares against the default Date, so it is True only when an UNTIL
            ' was passed.
            command.Parameters.AddWithValue("@EndOnDate", Count = 0 And [Until] <> Nothing)


            Try
                ' A failed insert closes the connection if it was left open, and the error is only
                ' printed to the debug output. Being a Sub, this routine gives the caller no
                ' result to check.
                conn.Open()
                command.ExecuteNonQuery()
                conn.Close()
            Catch ex As Exception
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                Debug.Print(ex.Message)
            End Try

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

#End Region

End Class
