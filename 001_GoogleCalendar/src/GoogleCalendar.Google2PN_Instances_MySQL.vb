' Mirrors the instances of a recurring Google Calendar event into the MySQL table
' KalendertermineSerieExceptions, and removes a series' rows from the series tables. Two lookups
' translate between the local KalenderTermine ID, its GUID and the Google UID, and each opens its
' own short-lived connection from the form's MySqlServer, MySqlUser, MySqlPW and MySqlAdressen
' fields. The two sync methods take the series event, its instance list, the local ID and a shared
' connection, which they open and close around each statement, so the caller must hand that
' connection over closed. Instances are stored with the date and the time of day in separate
' columns. Conflicts on existing exception rows are settled by comparing LastUpdated with Google's
' Updated stamp and keeping the newer side, pushing to Google through the form's calendar service
' when the database is newer.
Imports System.Threading
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Timers
Imports System.Globalization
Imports System.Math
Imports System.Net.Mail
Imports System.Drawing.Printing
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form


#Region "Google Calendar Termin-Serie -> Quelle: Google Cal"

#End Region


    ''' <summary>
    ''' Looks up the GUID column of the KalenderTermine row with the given ID over its own
    ''' connection, and returns the first row's value, or an empty string when no row matches.
    ''' </summary>
    Private Function GetKalGUID_FromKalID_PN_MySQL(ByVal ID As Integer) As String
        ' Built anew on each call from the form's server, user, password and database fields; both
        ' the connect timeout and the command timeout are 120 seconds.
        Dim MySqlConnectString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim StrGUID As String = String.Empty
        Using cn
            cn = New MySqlConnection(MySqlConnectString)
            cn.Open()
            cmd.Connection = cn
            cmd.CommandText = "SELECT * FROM KalenderTermine WHERE ID = " & ID
            da.SelectCommand = cmd
            ' Fill adds ds.Tables(0) with its columns even when no row matches, so the row count
            ' check below always finds a table.
            da.Fill(ds)
            cn.Close()
        End Using
        ' With no match there is nothing to read, so control falls through to the empty-string
        ' return.
        If ds.Tables(0).Rows.Count = 0 Then

        Else
            ' Only the first matching row is read, because the Return inside the loop ends it.
            For Each row As DataRow In ds.Tables(0).Rows
                StrGUID = row.Item("GUID").ToString()
                StrGUID.Replace("{", "")
                StrGUID.Replace("}", "")
                StrGUID.Replace(" ", "")
                Return StrGUID
            Next

        End If
        Return ""

    End Function

    ''' <summary>
    ''' Finds the local KalenderTermine ID stored for a Google event UID; 0 means no row carries
    ''' that GoogleUID, a value the delete methods below turn away through their ID &lt; 1 check.
    ''' </summary>
    Private Function GetKalID_FromGoogleUID_PN_MySQL(ByVal ID As String) As Integer
        Dim MySqlConnectString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet

        Using cn
            cn = New MySqlConnection(MySqlConnectString)
            cn.Open()
            cmd.Connection = cn
            cmd.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
            ' The UID is bound as a parameter, so its characters never become part of the SQL
            ' text.
            cmd.Parameters.AddWithValue("@GoogleUID", ID)
            da.SelectCommand = cmd
            da.Fill(ds)
            cn.Close()
        End Using

        If ds.Tables(0).Rows.Count = 0 Then

        Else
            For Each row As DataRow In ds.Tables(0).Rows
                ' CInt converts the ID column of the first match; any further matches are ignored.
                Return CInt(row.Item("ID"))
            Next

        End If
        Return 0

    End Function

#Region "Google Calender -> MySQL"

    ''' <summary>
    ''' Inserts one KalendertermineSerieExceptions row for each instance whose Sequence differs from
    ''' the series event's Sequence or whose Status is "cancelled", and skips every other instance.
    ''' ID is the local series row, and its GUID is read anew for each inserted row. No existing row
    ''' is looked up first; the method below does that matching.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_MySQL(ByVal CalEvent As Data.Event, ByVal items As List(Of Data.Event), ByVal ID As Integer, ByVal oConn As MySqlConnection)


        For Each entry In items

            ' Example: with the series at Sequence 2, an instance edited to Sequence 3 is stored,
            ' and a cancelled instance is stored whatever its Sequence. Or does not short-circuit,
            ' so both tests run every time.
            If entry.Sequence <> CalEvent.Sequence Or entry.Status = "cancelled" Then
                '   Neue Serien-Ausnahme hinzufügen

                Dim cmd As New MySqlCommand
                cmd.Connection = oConn

                ' The trailing SELECT LAST_INSERT_ID() makes ExecuteScalar return the key of the
                ' new row.
                cmd.CommandText = "INSERT INTO KalendertermineSerieExceptions " & _
                                "(KalID, KalGUID, StartTime, EndTime, StartDate, EndDate, LastUpdated, Deleted, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " & _
                                " VALUES " & _
                                "(@KalID, @KalGUID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @Deleted, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); " & _
                                "SELECT LAST_INSERT_ID();"

                ' Rebuilding the stamp from its components keeps whole seconds only; the dropped
                ' fraction matters later, when LastUpdated is compared with Google's Updated
                ' stamp.
                cmd.Parameters.AddWithValue("@LastUpdated", New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second))

                ' A timed instance is split in two: the date goes into StartDate, and the time of
                ' day goes into StartTime on the fixed base day the code uses for every time
                ' column, so a start at 14:45:10 keeps only 14:45:10 in StartTime.
                If entry.Start.DateTime.HasValue Then
                    cmd.Parameters.AddWithValue("@StartDate", New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day))
                    Dim sTime = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                    cmd.Parameters.AddWithValue("@StartTime", sTime)
                Else
                    ' An all-day instance has only Start.Date, which is passed as Google's date
                    ' text; its start time is fixed at 06:00.
                    cmd.Parameters.AddWithValue("@StartDate", entry.Start.Date)
                    Dim sTime = New DateTime(1899, 12, 30, 6, 0, 0)
                    cmd.Parameters.AddWithValue("@StartTime", sTime)
                End If

                ' Example for an all-day instance: an end date one day after the start gives an
                ' EndDate equal to the start day, with the time 22:00.
                If entry.End.DateTime.HasValue Then
                    cmd.Parameters.AddWithValue("@EndDate", New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day))
                    Dim eTime = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                    cmd.Parameters.AddWithValue("@EndTime", eTime)
                Else
                    ' Google's all-day end date is exclusive, so one day is taken off. All-day events
                    ' are stored as ending at 22:00.
                    cmd.Parameters.AddWithValue("@EndDate", DateAdd(DateInterval.Day, -1, CDate(entry.End.Date)))
                    Dim eTime = New DateTime(1899, 12, 30, 22, 0, 0)
                    cmd.Parameters.AddWithValue("@EndTime", eTime)
                End If

                ' OriginalStartTime names the occurrence this instance replaces. Without it, the
                ' series start and end are stored instead.
                If Not (entry.OriginalStartTime Is Nothing) Then
                    'happens all the time for exception to recurring events
                    ' An all-day instance has no original date-time, so both stay empty. The original
                    ' end is the original start plus the series' duration.
                    cmd.Parameters.AddWithValue("@OldStartDateTime", entry.OriginalStartTime.DateTime)
                    ' Example: a series running from 09:00 to 10:30 has a duration of 1:30, so an
                    ' instance originally at 09:00 gets an OldEndDateTime of 10:30 on that day.
                    ' All the values are nullable, so the sum is Nothing when any of them is
                    ' Nothing.
                    cmd.Parameters.AddWithValue("@OldEndDateTime", entry.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                Else
                    ' Without an original start, the series' own start and end are stored instead,
                    ' and both are Nothing for an all-day series.
                    cmd.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                    cmd.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                End If


                ' Opens a separate connection for every inserted instance in order to read the
                ' series GUID.
                Dim KalGUID As String = GetKalGUID_FromKalID_PN_MySQL(ID)
                cmd.Parameters.AddWithValue("@KalID", ID)
                cmd.Parameters.AddWithValue("@KalGUID", KalGUID)

                ' A cancelled instance is still written as a row, with Deleted set, so the removed
                ' occurrence is recorded rather than left out.
                If entry.Status = "cancelled" Then
                    cmd.Parameters.AddWithValue("@Deleted", True)
                Else
                    cmd.Parameters.AddWithValue("@Deleted", False)
                End If

                cmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)

                Try
                    ' Only opening and executing are guarded. A failure, including Open on a
                    ' connection that is already open, is logged with the series ID, and the loop
                    ' goes on with the next instance.
                    oConn.Open()
                    Dim vID As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                    oConn.Close()
                Catch ex As Exception
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                End Try

            End If
        Next

    End Function
    ''' <summary>
    ''' Reconciles each instance with the exception rows already stored for series ID, matching rows
    ''' on KalID and GoogleInstanceID. A cancelled instance ends up with Deleted set, whether its
    ''' row is new or existing. An instance whose Sequence differs from the series is inserted when
    ''' new; when its row exists, the side with the later update stamp wins. Instances that are
    ''' neither cancelled nor re-sequenced are left alone, and rows inserted here carry no KalGUID.
    ''' </summary>
    Private Function Google2PN_Recurrence_Instances_MySQL(ByVal CalEvent As Data.Event, ByVal items As List(Of Data.Event), ByVal ID As Integer, ByVal oConn As MySqlConnection)

        ' One Try covers the whole loop, so the first failure outside the inner insert guards ends
        ' processing of the remaining instances and is only logged.
        Try
            For Each entry In items

                ' Cancelled is tested first, so a cancelled instance with a changed Sequence is
                ' handled only as a deletion.
                If entry.Status = "cancelled" Then
                    '   Serien-Ausnahme löschen

                    Dim cmd As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                        ' The shared connection is opened just for this read. The adapter keeps
                        ' this SelectCommand, and the command builder below derives its UPDATE
                        ' from it.
                        oConn.Open()
                        cmd.Connection = oConn
                        cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = @KalID AND GoogleInstanceID = @GoogleInstanceID"
                        cmd.Parameters.AddWithValue("@KalID", ID)
                        cmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)
                        da.SelectCommand = cmd
                        da.Fill(ds)
                        oConn.Close()

                    ' The builder attaches to da and generates the UPDATE that da.Update uses.
                    ' With OverwriteChanges, the WHERE clause matches on the primary key alone,
                    ' not on the old column values, so the selected columns must include a key.
                    ' RefreshSchema makes the builder re-read the schema before it generates the
                    ' command.
                    Dim c2 = New MySqlCommandBuilder(da)
                    c2.ConflictOption = ConflictOption.OverwriteChanges
                    c2.RefreshSchema()

                    ' No stored row exists for this cancelled instance, so a new one is inserted
                    ' with Deleted already set.
                    If ds.Tables(0).Rows.Count = 0 Then
                        '  muss neu angelegt werden!

                        '  Neue Serien-Ausnahme hinzufügen

                        Dim cmd2 As New MySqlCommand
                        cmd2.Connection = oConn

                        ' Uses the same column mapping as the add method above, except that
                        ' KalGUID is not written.
                        cmd2.CommandText = "INSERT INTO KalendertermineSerieExceptions " & _
                                        "(KalID, StartTime, EndTime, StartDate, EndDate, LastUpdated, Deleted, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " & _
                                        " VALUES " & _
                                        "(@KalID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @Deleted, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); " & _
                                        "SELECT LAST_INSERT_ID();"

                        cmd2.Parameters.AddWithValue("@LastUpdated", New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second))

                        If entry.Start.DateTime.HasValue Then
                            cmd2.Parameters.AddWithValue("@StartDate", New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day))
                            Dim sTime = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                            cmd2.Parameters.AddWithValue("@StartTime", sTime)
                        Else
                            cmd2.Parameters.AddWithValue("@StartDate", entry.Start.Date)
                            Dim sTime = New DateTime(1899, 12, 30, 6, 0, 0)
                            cmd2.Parameters.AddWithValue("@StartTime", sTime)
                        End If

                        If entry.End.DateTime.HasValue Then
                            cmd2.Parameters.AddWithValue("@EndDate", New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day))
                            Dim eTime = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                            cmd2.Parameters.AddWithValue("@EndTime", eTime)
                        Else
                            Dim mEndDate = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                            cmd2.Parameters.AddWithValue("@EndDate", mEndDate)
                            Dim eTime = New DateTime(1899, 12, 30, 22, 0, 0)
                            cmd2.Parameters.AddWithValue("@EndTime", eTime)
                        End If

                        If Not (entry.OriginalStartTime Is Nothing) Then
                            'happens all the time for exception to recurring events
                            ' An all-day instance has no original date-time, so both stay empty. The original
                            ' end is the original start plus the series' duration.
                            cmd2.Parameters.AddWithValue("@OldStartDateTime", entry.OriginalStartTime.DateTime)
                            cmd2.Parameters.AddWithValue("@OldEndDateTime", entry.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                        Else
                            cmd2.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                            cmd2.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                        End If

                        '  update der Termine
                        cmd2.Parameters.AddWithValue("@KalID", ID)

                        ' Always True here, since this branch handles only cancelled instances.
                        cmd2.Parameters.AddWithValue("@Deleted", True)
                        cmd2.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)

                        Try
                            oConn.Open()
                            Dim vID As Integer = Convert.ToInt32(cmd2.ExecuteScalar())
                            oConn.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                        End Try
                    Else
                        '  vorhandene Serien-Ausnahme als gelöscht markieren
                        For Each drRow As DataRow In ds.Tables(0).Rows
                            ' Every row matching the instance is flagged, not just the first.
                            drRow.BeginEdit()
                            drRow.Item("Deleted") = True
                            drRow.EndEdit()
                        Next
                        ' Update opens the closed shared connection for its statements and closes
                        ' it again; only rows that were changed produce an UPDATE.
                        da.Update(ds)
                    End If
                ElseIf entry.Sequence <> CalEvent.Sequence Then
                    '  Updaten, sollte es die GoogleUID in den Serien-Ausnahmen geben, wohl als existierendes Event!!!

                    Dim cmd As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                        oConn.Open()
                        cmd.Connection = oConn
                        cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = @KalID AND GoogleInstanceID = @GoogleInstanceID"
                        cmd.Parameters.AddWithValue("@KalID", ID)
                        cmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)
                        da.SelectCommand = cmd
                        da.Fill(ds)
                        oConn.Close()

                    Dim c2 = New MySqlCommandBuilder(da)
                    c2.ConflictOption = ConflictOption.OverwriteChanges
                    c2.RefreshSchema()

                    ' No stored row exists for this re-sequenced instance, so it is inserted.
                    ' Deleted is not in the column list, so it takes the table's default.
                    If ds.Tables(0).Rows.Count = 0 Then
                        '  muss neu angelegt werden, gibt es ja nicht!

                        '  Neue Serien-Ausnahme hinzufügen

                        Dim cmd2 As New MySqlCommand
                        cmd2.Connection = oConn

                        cmd2.CommandText = "INSERT INTO KalendertermineSerieExceptions " & _
                                        "(KalID, StartTime, EndTime, StartDate, EndDate, LastUpdated, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " & _
                                        " VALUES " & _
                                        "(@KalID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); " & _
                                        "SELECT LAST_INSERT_ID();"

                        cmd2.Parameters.AddWithValue("@LastUpdated", New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second))

                        If entry.Start.DateTime.HasValue Then
                            cmd2.Parameters.AddWithValue("@StartDate", New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day))
                            Dim sTime = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                            cmd2.Parameters.AddWithValue("@StartTime", sTime)
                        Else
                            cmd2.Parameters.AddWithValue("@StartDate", entry.Start.Date)
                            Dim sTime = New DateTime(1899, 12, 30, 6, 0, 0)
                            cmd2.Parameters.AddWithValue("@StartTime", sTime)
                        End If

                        If entry.End.DateTime.HasValue Then
                            cmd2.Parameters.AddWithValue("@EndDate", New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day))
                            Dim eTime = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                            cmd2.Parameters.AddWithValue("@EndTime", eTime)
                        Else
                            Dim mEndDate = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                            cmd2.Parameters.AddWithValue("@EndDate", mEndDate)
                            Dim eTime = New DateTime(1899, 12, 30, 22, 0, 0)
                            cmd2.Parameters.AddWithValue("@EndTime", eTime)
                        End If

                        If Not (entry.OriginalStartTime Is Nothing) Then
                            'happens all the time for exception to recurring events
                            ' An all-day instance has no original date-time, so both stay empty. The original
                            ' end is the original start plus the series' duration.
                            cmd2.Parameters.AddWithValue("@OldStartDateTime", entry.OriginalStartTime.DateTime)
                            cmd2.Parameters.AddWithValue("@OldEndDateTime", entry.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                        Else
                            cmd2.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                            cmd2.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                        End If

                        '  update der Termine
                        cmd2.Parameters.AddWithValue("@KalID", ID)

                        cmd2.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)

                        Try
                            oConn.Open()
                            Dim vID As Integer = Convert.ToInt32(cmd2.ExecuteScalar())
                            oConn.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                        End Try
                    Else
                        ' Exception bereits vorhanden.
                        For Each drRow As DataRow In ds.Tables(0).Rows
                            ' When the stored LastUpdated is later than Google's Updated, the row
                            ' is pushed to Google; otherwise Google's values overwrite the row.
                            ' Stored stamps keep whole seconds, so a stored 10:15:30 against
                            ' Google's 10:15:30.4 is not later and Google wins, and equal stamps
                            ' also go to Google.
                            If drRow.Item("LastUpdated") > entry.Updated Then
                                '   Events sind neuer aus der Datenbank, bei Google updaten!

                                Dim mStartDate As Date = drRow.Item("StartDate")
                                Dim mStartTime As Date = drRow.Item("StartTime")
                                ' Rebuilds a full start from the separate date and time columns:
                                ' StartDate's day with a StartTime of 14:45:10 gives that day at
                                ' 14:45:10. The same two variables are then reused for the end.
                                Dim mStartDateTime As New Date(mStartDate.Year, mStartDate.Month, mStartDate.Day, mStartTime.Hour, mStartTime.Minute, mStartTime.Second)

                                mStartDate = drRow.Item("EndDate")
                                mStartTime = drRow.Item("EndTime")
                                Dim mEndDateTime As New Date(mStartDate.Year, mStartDate.Month, mStartDate.Day, mStartTime.Hour, mStartTime.Minute, mStartTime.Second)

                                ' The pushed start and end always carry date-times, so a row
                                ' stored from an all-day instance goes back as a timed event from
                                ' 06:00 to 22:00, ending on the stored end date, which was already
                                ' shortened by one day.
                                Dim mStart As New EventDateTime With {.DateTime = mStartDateTime}
                                Dim mEnd As New EventDateTime With {.DateTime = mEndDateTime}
                                entry.Start = mStart
                                entry.End = mEnd

                                ' The update is sent through the form's service to calendar Cal_ID
                                ' under the instance's own Id, so only this occurrence changes;
                                ' the row itself is left unedited.
                                Dim mUpdated As Date = drRow.Item("LastUpdated")
                                entry.Updated = mUpdated

                                ' Update!
                                ' https://developers.google.com/google-apps/calendar/v3/reference/events/update
                                Dim updatedEvent As Data.Event = service.Events.Update(entry, Cal_ID, entry.Id).Execute()

                            Else
                                '   Abgleich-Termin ist neuer geändert, dort Daten hineinkopieren
                                drRow.BeginEdit()
                                ' Google wins here: the row gets Google's stamp, cut to whole
                                ' seconds, and its start and end are split the same way as on
                                ' insert.
                                drRow.Item("LastUpdated") = New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second)
                                drRow.Item("GoogleInstanceID") = entry.Id

                                If entry.Start.DateTime.HasValue Then
                                    drRow.Item("StartDate") = New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day)
                                    Dim sTime = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                                    drRow.Item("StartTime") = sTime
                                Else
                                    drRow.Item("StartDate") = entry.Start.Date
                                    Dim sTime = New DateTime(1899, 12, 30, 6, 0, 0)
                                    drRow.Item("StartTime") = sTime
                                End If

                                If entry.End.DateTime.HasValue Then
                                    drRow.Item("EndDate") = New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day)
                                    Dim eTime = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                                    drRow.Item("EndTime") = eTime
                                Else
                                    Dim mEndDate = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                                    drRow.Item("EndDate") = mEndDate
                                    Dim eTime = New DateTime(1899, 12, 30, 22, 0, 0)
                                    drRow.Item("EndTime") = eTime
                                End If

                                drRow.EndEdit()
                                ' Update runs once per row inside the loop, and it writes only
                                ' this row's edits.
                                da.Update(ds)
                            End If
                        Next
                    End If

                End If
            Next

        Catch ex As Exception
            ' Logged without the series ID, unlike the errors caught around the inserts.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Function

#End Region

#Region "Serien-Daten löschen"

    '   Alle Seriendaten löschen
    Private Function DeleteKalenderTerminSerie_MySQL(ByVal ID As Integer) As Boolean

        ' Returns True only when at least one KalenderTermineSerie row with this KalID was
        ' removed. False covers an ID below 1, no matching rows and any error, which is logged.
        Try
            Dim mySqlConnectString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            ' IDs below 1, such as the 0 that the Google UID lookup returns for an unknown UID,
            ' are turned away without touching the database.
            If ID < 1 Then
                Return False
            End If

            Dim cn As New MySqlConnection
            Const sqlCommand = "DELETE FROM KalenderTermineSerie WHERE KalID = @ID"

            Using cn
                cn = New MySqlConnection(mySqlConnectString)
                cn.Open()

                Dim cmd As New MySqlCommand(sqlCommand, cn)
                cmd.Parameters.AddWithValue("@ID", ID)
                Dim aRows As Integer = cmd.ExecuteNonQuery()

                cn.Close()

                If aRows > 0 Then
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

    '   Alle Ausnahmedaten der Serie löschen
    Private Function DeleteKalenderTerminSerieExceptions_MySQL(ByVal ID As Integer) As Boolean

        ' Follows the same return rules as the series delete: True only if at least one exception
        ' row was removed.
        Try
            Dim mySqlConnectString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            If ID < 1 Then
                Return False
            End If

            Dim cn As New MySqlConnection
            ' The GUID is read over its own connection, which is closed before this method opens
            ' its own, so the two connections do not overlap.
            Dim StrGUID As String = GetKalGUID_FromKalID_PN_MySQL(ID)
            ' Rows that the instance sync wrote with the KalID alone are deleted too.
            Const sqlCommand = "DELETE FROM KalenderTermineSerieExceptions WHERE KalGUID = @KalGUID OR KalID = @KalID"

            Using cn
                cn = New MySqlConnection(mySqlConnectString)
                cn.Open()

                Dim cmd As New MySqlCommand(sqlCommand, cn)
                cmd.Parameters.AddWithValue("@KalGUID", StrGUID)
                cmd.Parameters.AddWithValue("@KalID", ID)
                ' A row that matches both conditions is counted once in the affected-row total.
                Dim aRows As Integer = cmd.ExecuteNonQuery()

                cn.Close()

                If aRows > 0 Then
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
#End Region

End Class
