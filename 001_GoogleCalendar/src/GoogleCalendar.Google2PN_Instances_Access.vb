' Records the changed and cancelled instances of a Google Calendar recurring series as rows of the
' Access table KalendertermineSerieExceptions. An instance is handled only when it is cancelled or
' when its Sequence differs from the series event's Sequence. The OLE DB routine inserts rows
' keyed by a numeric KalID. The DAO routine keys rows by the series GUID; it inserts, flags or
' updates rows, and when a stored row is newer it writes that row's dates back to Google. Both
' routines store each date and time in separate columns, use 06:00 and 22:00 as placeholder times
' for all-day instances, and store all-day end dates one day earlier. Both rely on the form
' members AccessDatenpfad, service, Cal_ID and WriteErrorLog.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Globalization
Imports GoogleCalendar.My
Imports System.Security.Permissions
Imports System.Timers
Imports DAO
Imports Google.Apis.Calendar

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Inserts one new row per qualifying instance through the given OLE DB connection and never
    ''' looks for an existing row, so calling it twice for the same series gives duplicate rows.
    ''' Failures are logged per row and do not stop the loop. No value is assigned to the function
    ''' result.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_Access_OLEDB(ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event, ByVal items As List(Of Google.Apis.Calendar.v3.Data.Event), ByVal ID As Integer, oConn As System.Data.OleDb.OleDbConnection)
        Dim oCmd As System.Data.OleDb.OleDbCommand
        For Each CalInst In items
            ' A moved or edited instance carries a Sequence different from the series. For
            ' example, a series at Sequence 2 with one instance rescheduled to Sequence 3 yields
            ' one row here. Cancelled instances are kept even when their Sequence is unchanged.
            If CalInst.Sequence <> CalEvent.Sequence Or CalInst.Status = "cancelled" Then
                oCmd = New System.Data.OleDb.OleDbCommand()
                oCmd.Connection = oConn
                ' OLE DB binds these parameters by position, not by name, so the Add calls below
                ' must follow the order of the column list exactly.
                oCmd.CommandText = "INSERT INTO KalendertermineSerieExceptions ([LastUpdated], [StartDate], [StartTime], [EndDate], [EndTime], [OldStartDateTime], [OldEndDateTime], [KalID], [Deleted], [GoogleInstanceID]) " & _
                    " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID )"

                ' Wichtig ist die Umwandlung der Datums-/Zeitangaben von Outlook in das Google-Format, weil Outlook-Serien auf den ersten zurück- oder vorgreifen:
                ' !!!!!!!! Outlook:	        PN_Datum        PN_Zeit         Termin-Serie
                '                           24.07.2015	    09:00 - 12:00	01.01.1900
                '                           22.07.2015	    09:00 - 12:00	01.01.1900
                '                           23.07.2015	    09:00 - 12:00	01.01.1900
                ' !!!!!!!! Google	        01.01.1900	    09:00 - 12:00	Termin-Serie
                '                           24.07.2015	    09:00 - 12:00	24.07.2015
                '                           22.07.2015	    09:00 - 12:00	22.07.2015
                '                           23.07.2015	    09:00 - 12:00	23.07.2015

                ' Aufgezählt nach [LastUpdated], [StartDate], [StartTime], [EndDate], [EndTime], [OldStartDateTime], [OldEndDateTime], [KalID], [Deleted], [GoogleInstanceID]
                ' 1. [LastUpdated]
                oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@LastUpdated", OleDb.OleDbType.DBTimeStamp)).Value = New Date(CalInst.Updated.Value.Year, CalInst.Updated.Value.Month, CalInst.Updated.Value.Day, CalInst.Updated.Value.Hour, CalInst.Updated.Value.Minute, CalInst.Updated.Value.Second)
                ' 2. [StartDate]
                If CalInst.Start.DateTime.HasValue Then
                    ' Only the date part is stored, as an OLE Automation day number; the time goes
                    ' in its own column.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@StartDate", OleDb.OleDbType.Double)).Value = (New Date(CalInst.Start.DateTime.Value.Year, CalInst.Start.DateTime.Value.Month, CalInst.Start.DateTime.Value.Day)).ToOADate
                    ' 1899-12-30 is OLE Automation day 0, so the value is just the fraction of the
                    ' day. For example, 09:00 becomes 0.375 and 12:00 becomes 0.5.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@StartTime", OleDb.OleDbType.Double)).Value = (New Date(1899, 12, 30, CalInst.Start.DateTime.Value.Hour, CalInst.Start.DateTime.Value.Minute, CalInst.Start.DateTime.Value.Second)).ToOADate
                Else
                    ' An all-day instance has no DateTime, only Start.Date as text, which CDate
                    ' parses into a date.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@StartDate", OleDb.OleDbType.Double)).Value = CDate(CalInst.Start.Date).ToOADate
                    ' All-day instances get a fixed 06:00 start time. The DAO routine below uses
                    ' the same placeholder, so the two should be changed together.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@StartTime", OleDb.OleDbType.Double)).Value = (New Date(1899, 12, 30, 6, 0, 0)).ToOADate
                End If

                ' 3. [EndDate]
                If CalInst.End.DateTime.HasValue Then
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@EndDate", OleDb.OleDbType.Double)).Value = (New Date(CalInst.End.DateTime.Value.Year, CalInst.End.DateTime.Value.Month, CalInst.End.DateTime.Value.Day)).ToOADate
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@EndTime", OleDb.OleDbType.Double)).Value = (New Date(1899, 12, 30, CalInst.End.DateTime.Value.Hour, CalInst.End.DateTime.Value.Minute, CalInst.End.DateTime.Value.Second)).ToOADate
                Else
                    ' Google's all-day end date is exclusive, so one day is taken off, as in the DAO path.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@EndDate", OleDb.OleDbType.Double)).Value = DateAdd(DateInterval.Day, -1, CDate(CalInst.End.Date)).ToOADate
                    ' All-day instances get a fixed 22:00 end time. For example, an all-day
                    ' instance on 2015-07-24 arrives with Google end 2015-07-25 and is stored as
                    ' 2015-07-24, 22:00.
                    oCmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@EndTime", OleDb.OleDbType.Double)).Value = (New Date(1899, 12, 30, 22, 0, 0)).ToOADate
                End If
                '4. [OldStartDateTime]  und 5. [OldEndDateTime]
                ' The instance's original slot: its original start, and that plus the series'
                ' duration. An all-day instance has no date-time, so both are stored as Null.
                oCmd.Parameters.AddWithValue("@OldStartDateTime", OleDb.OleDbType.DBTimeStamp).Value = If(CType(CalInst.OriginalStartTime.DateTime, Object), DBNull.Value)
                ' Nullable arithmetic yields Nothing if any operand is missing, which is then
                ' stored as DBNull. For example, an original start of 2015-07-24 09:00 in a
                ' 09:00–12:00 series gives an old end of 2015-07-24 12:00.
                oCmd.Parameters.AddWithValue("@OldEndDateTime", OleDb.OleDbType.DBTimeStamp).Value = If(CType(CalInst.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                '6. [KalID]
                oCmd.Parameters.AddWithValue("@KalID", ID)
                '7. [Deleted]
                If CalInst.Status = "cancelled" Then
                    oCmd.Parameters.AddWithValue("@Deleted", True)
                Else
                    oCmd.Parameters.AddWithValue("@Deleted", False)
                End If
                '8. [GoogleInstanceID]
                oCmd.Parameters.AddWithValue("@GoogleInstanceID", CalInst.Id)

                ' The connection is opened and closed for every row, so the caller must pass it
                ' closed. If it is already open, Open throws, the row is only logged, and the
                ' Catch closes the connection.
                Try
                    oConn.Open()
                    oCmd.ExecuteNonQuery()
                    oConn.Close()
                Catch ex As Exception
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                    End If
                    ' KalID goes into the log so that the failing series can be found; the loop
                    ' then goes on with the next instance.
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                End Try
            End If
        Next
    End Function

    ''' <summary>
    ''' Reconciles each cancelled or re-sequenced instance with the rows stored under the series
    ''' GUID. Cancelled instances flag the matching rows or add a flagged row. Re-sequenced
    ''' instances add a row, or compare timestamps with the stored rows and copy the newer side over
    ''' the older one, which may call the Google API. Instances that match the series Sequence and
    ''' are not cancelled are skipped. No value is assigned to the function result.
    ''' </summary>
    Private Function Google2PN_Recurrence_Instances_Access_DAO(ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event, ByVal items As List(Of Google.Apis.Calendar.v3.Data.Event), GUID As String)
        Dim oDB = New DBEngine()
        Dim oDatab As Database
        Dim oRSet As Recordset
        Dim oConnectionstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
        ' Only the Update calls have their own Try. Any other exception, including one from the
        ' Google API call, lands in the outer Catch and ends processing of all remaining
        ' instances.
        Try
            For Each CalInst In items

                ' *******************************************************************************************
                '   Wenn ein Termin gelöscht wurde einen Eintrag in der Datenbank mit [Deleted] = True
                ' *******************************************************************************************
                If CalInst.Status = "cancelled" Then
                    oDatab = oDB.OpenDatabase(AccessDatenpfad)
                    ' Doubling apostrophes keeps a GUID or instance ID that contains one inside
                    ' the SQL string literal. Rows are matched on the pair of series GUID and
                    ' Google instance ID.
                    oRSet = oDatab.OpenRecordset("Select * From KalendertermineSerieExceptions where KalGUID = '" & Replace(GUID, "'", "''") & "' AND GoogleInstanceID = '" & Replace(CalInst.Id, "'", "''") & "'")
                    ' When rows already exist for this instance, only their Deleted flag is set;
                    ' their dates are left as stored.
                    If Not oRSet.EOF Then
                        oRSet.MoveFirst()
                        While Not oRSet.EOF
                            oRSet.Edit()
                            oRSet.Fields("Deleted").Value = True
                            Try
                                oRSet.Update()
                            Catch exx As Exception
                                WriteErrorLog(exx.Message & "_" & exx.StackTrace)
                            End Try

                            oRSet.MoveNext()
                        End While
                    Else
                        oDatab = oDB.OpenDatabase(AccessDatenpfad)
                        ' No row exists yet, so the whole table is opened as a recordset to append
                        ' a row that is already marked deleted.
                        oRSet = oDatab.OpenRecordset("KalenderTermineSerieExceptions")
                        oRSet.AddNew()
                        ' Milliseconds are dropped, so the stored LastUpdated has whole seconds
                        ' only. This affects the timestamp comparison in the update branch.
                        oRSet.Fields("LastUpdated").Value = New Date(CalInst.Updated.Value.Year, CalInst.Updated.Value.Month, CalInst.Updated.Value.Day, CalInst.Updated.Value.Hour, CalInst.Updated.Value.Minute, CalInst.Updated.Value.Second)
                        If CalInst.Start.DateTime.HasValue Then
                            oRSet.Fields("StartDate").Value = New Date(CalInst.Start.DateTime.Value.Year, CalInst.Start.DateTime.Value.Month, CalInst.Start.DateTime.Value.Day)
                            ' 1899-12-30 is the zero date in Access, so this Date value holds only
                            ' the time of day.
                            oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, CalInst.Start.DateTime.Value.Hour, CalInst.Start.DateTime.Value.Minute, CalInst.Start.DateTime.Value.Second)
                        Else
                            oRSet.Fields("StartDate").Value = CalInst.Start.Date
                            oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, 6, 0, 0)
                        End If
                        If CalInst.End.DateTime.HasValue Then
                            oRSet.Fields("EndDate").Value = New Date(CalInst.End.DateTime.Value.Year, CalInst.End.DateTime.Value.Month, CalInst.End.DateTime.Value.Day)
                            oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, CalInst.End.DateTime.Value.Hour, CalInst.End.DateTime.Value.Minute, CalInst.End.DateTime.Value.Second)
                        Else
                            Dim temp As Date = DateAdd(DateInterval.Day, -1, CType(CalInst.End.Date, Date))
                            oRSet.Fields("EndDate").Value = temp
                            oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)
                        End If
                        ' Without OriginalStartTime, the instance's own start is used as its old
                        ' start.
                        If Not CalInst.OriginalStartTime Is Nothing Then
                            oRSet.Fields("OldStartDateTime").Value = CalInst.OriginalStartTime.DateTime
                        Else
                            oRSet.Fields("OldStartDateTime").Value = CalInst.Start.DateTime
                        End If
                        ' The old end is the instance's original start plus the series' duration.
                        oRSet.Fields("OldEndDateTime").Value = CalInst.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                        ' KalGUID links the row to its series record, as KalID does in the OLE DB
                        ' routine.
                        oRSet.Fields("KalGUID").Value = GUID
                        oRSet.Fields("Deleted").Value = True
                        oRSet.Fields("GoogleInstanceID").Value = CalInst.Id
                        Try
                            oRSet.Update()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                        oDatab.Close()
                    End If
                    ' *******************************************************************************************
                    '   Wenn sich die Sequence der Termine geändert hat	
                    ' *******************************************************************************************
                ElseIf CalInst.Sequence <> CalEvent.Sequence Then
                    ' Wenn die Sequence sich verändert hat.
                    ' Entweder gab es eine zweite/dritte Terminserie am gleichen Tag
                    ' oder einen neu hinzugefügten Termin
                    ' In beiden Fällen wird ein neuer Eintrag in der Datenbank gemacht oder aktualisiert
                    Dim oCmd = New System.Data.OleDb.OleDbCommand
                    Dim oAdapt = New System.Data.OleDb.OleDbDataAdapter()
                    Dim ds = New DataSet
                    oDatab = oDB.OpenDatabase(AccessDatenpfad)
                    ' Same lookup as in the cancelled branch: this series GUID and this Google
                    ' instance ID.
                    oRSet = oDatab.OpenRecordset("Select * From KalendertermineSerieExceptions where KalGUID = '" & Replace(GUID, "'", "''") & "' AND GoogleInstanceID = '" & Replace(CalInst.Id, "'", "''") & "'")
                    ' No stored row exists, so a new exception row is added with the same field
                    ' conversions as the cancelled insert, but with Deleted set to False.
                    If oRSet.EOF Then
                        oRSet.AddNew()
                        oRSet.Fields("LastUpdated").Value = New Date(CalInst.Updated.Value.Year, CalInst.Updated.Value.Month, CalInst.Updated.Value.Day, CalInst.Updated.Value.Hour, CalInst.Updated.Value.Minute, CalInst.Updated.Value.Second)
                        If CalInst.Start.DateTime.HasValue Then
                            oRSet.Fields("StartDate").Value = New Date(CalInst.Start.DateTime.Value.Year, CalInst.Start.DateTime.Value.Month, CalInst.Start.DateTime.Value.Day)
                            oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, CalInst.Start.DateTime.Value.Hour, CalInst.Start.DateTime.Value.Minute, CalInst.Start.DateTime.Value.Second)
                        Else
                            oRSet.Fields("StartDate").Value = CalInst.Start.Date
                            oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, 6, 0, 0)
                        End If
                        If CalInst.End.DateTime.HasValue Then
                            oRSet.Fields("EndDate").Value = New Date(CalInst.End.DateTime.Value.Year, CalInst.End.DateTime.Value.Month, CalInst.End.DateTime.Value.Day)
                            oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, CalInst.End.DateTime.Value.Hour, CalInst.End.DateTime.Value.Minute, CalInst.End.DateTime.Value.Second)
                        Else
                            Dim temp As Date = DateAdd(DateInterval.Day, -1, CType(CalInst.End.Date, Date))
                            oRSet.Fields("EndDate").Value = temp
                            oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)
                        End If
                        If Not CalInst.OriginalStartTime Is Nothing Then
                            oRSet.Fields("OldStartDateTime").Value = CalInst.OriginalStartTime.DateTime
                        Else
                            oRSet.Fields("OldStartDateTime").Value = CalInst.Start.DateTime
                        End If
                        oRSet.Fields("OldEndDateTime").Value = CalInst.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                        oRSet.Fields("KalGUID").Value = GUID
                        oRSet.Fields("GoogleInstanceID").Value = CalInst.Id
                        oRSet.Fields("Deleted").Value = False
                        Try
                            oRSet.Update()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                        oDatab.Close()
                    Else
                        ' *******************************************************************************************
                        '   Es zwei Terminserien, die einander überschreiben_
                        '   oder gleiche Termine wurden mehrmals bearbeitet
                        ' *******************************************************************************************
                        ' Auslesen des Datenbankeintrags aus der Termin-Serie
                        ' Datenbank und Rekordsatz wurden bereits geöffnet
                        ' Einlesen der eventuell veränderten Termindaten aus dem Datenbank-Eintrag mit dem Termin-Serie
                        oRSet.MoveFirst()
                        ' Every matching row is reconciled on its own: whichever side has the
                        ' later LastUpdated overwrites the other.
                        While Not oRSet.EOF
                            ' Vergleich des eingelesenen Datenbankeintrags mit dem Termin-Serie
                            If oRSet.Fields("LastUpdated").Value > CalInst.Updated Then
                                ' Wenn die Termindaten des Datenbankeintrags neuer als der Termin sind, dann verändere den Termin in der Termin-Serie
                                Dim date1 As Date = CDate(oRSet.Fields("StartDate").Value)
                                Dim time1 As Date = CDate(oRSet.Fields("StartTime").Value)
                                ' The date comes from the date column and the clock time from the
                                ' time column. For example, 2015-07-24 and 09:00 become 2015-07-24
                                ' 09:00.
                                Dim datetime1 As New DateTime(date1.Year, date1.Month, date1.Day, time1.Hour, time1.Minute, time1.Second)
                                date1 = CDate(oRSet.Fields("EndDate").Value)
                                time1 = CDate(oRSet.Fields("EndTime").Value)
                                Dim datetime2 As New DateTime(date1.Year, date1.Month, date1.Day, time1.Hour, time1.Minute, time1.Second)
                                ' Termin-Datum nach "Start" speichern
                                Dim Start As New EventDateTime() With {
                                    .DateTime = datetime1
                                }
                                ' Termin-Datum nach "End" speichern
                                Dim End1 As New EventDateTime() With {
                                    .DateTime = datetime2
                                }
                                ' Only DateTime is set, so a row stored from an all-day instance
                                ' returns to Google as a timed event from 06:00 to 22:00 on its
                                ' stored dates.
                                CalInst.Start = Start
                                CalInst.End = End1
                                Dim aktualisierungsdatum1 As Date = CDate(oRSet.Fields("LastUpdated").Value)
                                ' Updated is set to the row's timestamp. The instance is then sent
                                ' with service.Events.Update to the calendar in Cal_ID under its
                                ' own Id.
                                CalInst.Updated = aktualisierungsdatum1
                                ' Aktualisiere den Termin
                                service.Events.Update(CalInst, Cal_ID, CalInst.Id).Execute()
                            Else
                                ' Wenn die Terminserie neuere Eintragungen als die Datenbank hat
                                oRSet.Edit()
                                ' This branch also handles equal timestamps. Because the stored
                                ' value has no milliseconds, an instance updated at 10:15:30.250
                                ' is not older than a stored 10:15:30, so the row is rewritten
                                ' from Google.
                                oRSet.Fields("LastUpdated").Value = New Date(CalInst.Updated.Value.Year, CalInst.Updated.Value.Month, CalInst.Updated.Value.Day, CalInst.Updated.Value.Hour, CalInst.Updated.Value.Minute, CalInst.Updated.Value.Second)
                                ' OldStartDateTime and OldEndDateTime are not touched here; only
                                ' the current dates, timestamp, ID and flag are refreshed.
                                oRSet.Fields("GoogleInstanceID").Value = CalInst.Id
                                If CalInst.Start.DateTime.HasValue Then
                                    oRSet.Fields("StartDate").Value = New Date(CalInst.Start.DateTime.Value.Year, CalInst.Start.DateTime.Value.Month, CalInst.Start.DateTime.Value.Day)
                                    oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, CalInst.Start.DateTime.Value.Hour, CalInst.Start.DateTime.Value.Minute, CalInst.Start.DateTime.Value.Second)
                                Else
                                    oRSet.Fields("StartDate").Value = CalInst.Start.Date
                                    oRSet.Fields("StartTime").Value = New DateTime(1899, 12, 30, 6, 0, 0)
                                End If
                                If CalInst.End.DateTime.HasValue Then
                                    oRSet.Fields("EndDate").Value = New Date(CalInst.End.DateTime.Value.Year, CalInst.End.DateTime.Value.Month, CalInst.End.DateTime.Value.Day)
                                    oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, CalInst.End.DateTime.Value.Hour, CalInst.End.DateTime.Value.Minute, CalInst.End.DateTime.Value.Second)
                                Else
                                    Dim temp As Date = DateAdd(DateInterval.Day, -1, CType(CalInst.End.Date, Date))
                                    oRSet.Fields("EndDate").Value = temp
                                    oRSet.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)
                                End If
                                ' A re-sequenced instance that is not cancelled is live, so a row
                                ' flagged deleted earlier is marked as not deleted again.
                                oRSet.Fields("Deleted").Value = False
                                Try
                                    oRSet.Update()
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                End Try
                            End If
                            oRSet.MoveNext()
                        End While
                        ' The database opened for the lookup is closed only after all matching
                        ' rows have been processed.
                        oDatab.Close()
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error is logged and the function returns; instances after the failing one are
            ' not written.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function


End Class
