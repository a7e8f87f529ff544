' Mirrors the instances of one recurring Google Calendar event into the MySQL table
' KalendertermineSerieExceptions, and deletes a series and its exception rows by KalID. The
' instance sync takes the series event, its expanded instances, the local KalID and a connection
' owned by the caller. Cancelled instances become rows flagged Deleted. Instances whose Sequence
' differs from the series are inserted, or reconciled by LastUpdated so that the newer side wins,
' and a newer local row is written back to Google through the class's service and Cal_ID. Date and
' time of day are kept in separate columns, and all-day instances get fixed times; both delete
' functions open their own connection and report whether any row went away.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports Google.Apis.Download
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports MySql.Data.MySqlClient

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each database step opens and closes oConn itself, so the connection must be closed on entry
    ''' or the first Open throws. A failed insert is logged and the loop goes on with the next
    ''' instance; any other exception ends the whole loop through the outer catch.
    ''' </summary>
    Private Function Google2PN_Recurrence_Instances_MySQL(ByVal CalEvent As [Event], ByVal items As List(Of [Event]), ByVal ID As Int32, ByVal oConn As MySqlConnection)
        Try
            For Each entry As [Event] In items

                ' A cancelled instance is kept as an exception row flagged Deleted rather than
                ' removed, so the gap in the series stays recorded locally.
                If entry.Status = "cancelled" Then
                    Dim cmd As New MySqlCommand

                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet
                        ' The row for this series and Google instance id is loaded into ds; it is
                        ' the key for both the Deleted update and the insert below.
                        oConn.Open()
                        cmd.Connection = oConn

                        cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = @KalID AND GoogleInstanceID = @GoogleInstanceID"
                        cmd.Parameters.AddWithValue("@KalID", ID)
                        cmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)
                        da.SelectCommand = cmd
                        da.Fill(ds)
                        oConn.Close()


                    ' The builder derives the UPDATE for da.Update from the SELECT. This needs a
                    ' primary key in the result.
                    Dim cb As New MySqlCommandBuilder(da)
                    ' With OverwriteChanges the generated UPDATE matches the row by primary key
                    ' only, so the write succeeds even if other columns changed in the database
                    ' since the Fill.
                    cb.ConflictOption = ConflictOption.OverwriteChanges
                    ' Rebuilds the generated commands from the current SelectCommand before
                    ' da.Update needs them.
                    cb.RefreshSchema()

                    ' An existing exception row, for example one moved earlier, is only flagged
                    ' Deleted; its dates stay as they were.
                    If ds.Tables(0).Rows.Count <> 0 Then
                        For Each tmpRow As DataRow In ds.Tables(0).Rows
                            tmpRow.BeginEdit()
                            tmpRow("Deleted") = True
                            tmpRow.EndEdit()
                        Next
                        ' Update sends only rows whose RowState changed; the adapter opens and
                        ' closes the closed connection itself.
                        da.Update(ds)
                    Else

                        Dim aCmd As New MySqlCommand
                        aCmd.Connection = oConn

                        ' No row exists yet, so the cancellation is inserted directly with Deleted
                        ' set to True.
                        aCmd.CommandText = "INSERT INTO KalendertermineSerieExceptions " &
    "(KalID, StartTime, EndTime, StartDate, EndDate, LastUpdated, Deleted, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " &
    " VALUES (@KalID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @Deleted, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); SELECT LAST_INSERT_ID();"
                        ' Rebuilding from the components drops the fractions of a second of
                        ' Google's Updated value.
                        aCmd.Parameters.AddWithValue("@LastUpdated", New Date(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second))


                        ' A timed instance is split into a date-only StartDate and a StartTime
                        ' placed on 30 Dec 1899. For example, a start at 14:30:00 on the 10th
                        ' stores the 10th and 1899-12-30 14:30:00.
                        If Not entry.Start.DateTime Is Nothing Then
                            aCmd.Parameters.AddWithValue("@StartDate", New Date(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day))
                            Dim StartTime As Date = New Date(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                            aCmd.Parameters.AddWithValue("@StartTime", StartTime)
                        Else
                            aCmd.Parameters.AddWithValue("@StartDate", entry.Start.Date)
                            ' An all-day instance has only a date, so its start time is fixed at
                            ' 06:00.
                            Dim StartTime As Date = New Date(1899, 12, 30, 6, 0, 0)
                            aCmd.Parameters.AddWithValue("@StartTime", StartTime)
                        End If
                        If Not entry.End.DateTime Is Nothing Then
                            aCmd.Parameters.AddWithValue("@EndDate", New Date(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day))
                            Dim EndTime As Date = New Date(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                            aCmd.Parameters.AddWithValue("@EndTime", EndTime)
                        Else
                            ' Google's all-day end date is exclusive, so one day is subtracted. A
                            ' one-day instance on the 10th has End.Date on the 11th and is stored
                            ' with EndDate on the 10th and an end time fixed at 22:00.
                            Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                            aCmd.Parameters.AddWithValue("@EndDate", EndDate)
                            Dim EndTime As Date = New Date(1899, 12, 30, 22, 0, 0)
                            aCmd.Parameters.AddWithValue("@EndTime", EndTime)
                        End If
                        If Not entry.OriginalStartTime Is Nothing Then
                            ' An all-day instance has no original date-time, so both stay empty. The original
                            ' end is the original start plus the series' duration.
                            aCmd.Parameters.AddWithValue("@OldStartDateTime", entry.OriginalStartTime.DateTime)
                            ' Example: a series running 09:00 to 10:30 has a duration of 1:30, so
                            ' an original start at 09:00 gives an old end of 10:30 on that same
                            ' day.
                            aCmd.Parameters.AddWithValue("@OldEndDateTime", entry.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                        Else
                            ' Without an original start time, the series event's own start and end
                            ' are written as the old values.
                            aCmd.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                            aCmd.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                        End If

                        aCmd.Parameters.AddWithValue("@KalID", ID)
                        aCmd.Parameters.AddWithValue("@Deleted", True)
                        aCmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)
                        ' This inner Try keeps a failed insert from ending the loop; the log line
                        ' names the KalID.
                        Try
                            oConn.Open()
                            aCmd.ExecuteScalar()
                            oConn.Close()
                        Catch ex As Exception

                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                        End Try

                    End If


                Else
                    ' Instances whose Sequence equals the series' Sequence are skipped. Only
                    ' instances with a different Sequence get an exception row here.
                    If entry.Sequence <> CalEvent.Sequence Then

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


                        Dim cb As New MySqlCommandBuilder(da)
                        cb.ConflictOption = ConflictOption.OverwriteChanges
                        cb.RefreshSchema()

                        ' Deleted is not in this insert's column list, so a new row for a changed
                        ' instance takes the table's default for that column.
                        If ds.Tables(0).Rows.Count = 0 Then

                            Dim aCmd As New MySqlCommand
                            aCmd.Connection = oConn

                            aCmd.CommandText = "INSERT INTO KalendertermineSerieExceptions " &
        "(KalID, StartTime, EndTime, StartDate, EndDate, LastUpdated, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " &
        " VALUES (@KalID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); SELECT LAST_INSERT_ID();"
                            aCmd.Parameters.AddWithValue("@LastUpdated", New Date(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second))


                            If Not entry.Start.DateTime Is Nothing Then
                                aCmd.Parameters.AddWithValue("@StartDate", New Date(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day))
                                Dim StartTime As Date = New Date(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                                aCmd.Parameters.AddWithValue("@StartTime", StartTime)
                            Else
                                aCmd.Parameters.AddWithValue("@StartDate", entry.Start.Date)
                                Dim StartTime As Date = New Date(1899, 12, 30, 6, 0, 0)
                                aCmd.Parameters.AddWithValue("@StartTime", StartTime)
                            End If
                            If Not entry.End.DateTime Is Nothing Then
                                aCmd.Parameters.AddWithValue("@EndDate", New Date(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day))
                                Dim EndTime As Date = New Date(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                                aCmd.Parameters.AddWithValue("@EndTime", EndTime)
                            Else
                                Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                                aCmd.Parameters.AddWithValue("@EndDate", EndDate)
                                Dim EndTime As Date = New Date(1899, 12, 30, 22, 0, 0)
                                aCmd.Parameters.AddWithValue("@EndTime", EndTime)
                            End If
                            If Not entry.OriginalStartTime Is Nothing Then
                                ' An all-day instance has no original date-time, so both stay empty. The original
                                ' end is the original start plus the series' duration.
                                aCmd.Parameters.AddWithValue("@OldStartDateTime", entry.OriginalStartTime.DateTime)
                                aCmd.Parameters.AddWithValue("@OldEndDateTime", entry.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                            Else
                                aCmd.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                                aCmd.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                            End If

                            aCmd.Parameters.AddWithValue("@KalID", ID)
                            aCmd.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)
                            Try
                                oConn.Open()
                                aCmd.ExecuteScalar()
                                oConn.Close()
                            Catch ex As Exception

                                WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                            End Try
                        Else
                            ' When a row exists, the newer of the two sides wins, judged by
                            ' comparing the row's LastUpdated with Google's Updated.
                            For Each tmpRow As DataRow In ds.Tables(0).Rows

                                ' The local row is newer, so its values are pushed to Google
                                ' instead of being overwritten.
                                If tmpRow.Item("LastUpdated") > entry.Updated Then

                                    ' The date comes from StartDate and the time of day from
                                    ' StartTime. For example, StartDate on the 10th and StartTime
                                    ' 1899-12-30 14:30 give the 10th at 14:30.
                                    Dim newStartDateTime As DateTime = New Date(CDate(tmpRow("StartDate")).Year, CDate(tmpRow("StartDate")).Month, CDate(tmpRow("StartDate")).Day, CDate(tmpRow("StartTime")).Hour, CDate(tmpRow("StartTime")).Minute, CDate(tmpRow("StartTime")).Second)
                                    Dim newEndDateTime As DateTime = New Date(CDate(tmpRow("EndDate")).Year, CDate(tmpRow("EndDate")).Month, CDate(tmpRow("EndDate")).Day, CDate(tmpRow("EndTime")).Hour, CDate(tmpRow("EndTime")).Minute, CDate(tmpRow("EndTime")).Second)

                                    Dim newStart As New EventDateTime()
                                    newStart.DateTime = newStartDateTime

                                    Dim newEnd As New EventDateTime()
                                    newEnd.DateTime = newEndDateTime

                                    ' Only DateTime is set on the new start and end, so the
                                    ' instance is sent to Google as a timed instance, even if it
                                    ' was all-day there.
                                    entry.Start = newStart
                                    entry.End = newEnd
                                    entry.Updated = CDate(tmpRow("LastUpdated"))
                                    ' The change goes to calendar Cal_ID through the class-level
                                    ' service. This call runs inside the loop, so a failure here
                                    ' ends the loop through the outer catch.
                                    service.Events.Update(entry, Cal_ID, entry.Id).Execute()
                                Else

                                    ' Google is newer or equally new, so the row is overwritten
                                    ' from the instance with the same date and time rules as the
                                    ' insert. Setting LastUpdated to Google's value means the next
                                    ' run will not treat this row as newer.
                                    tmpRow.BeginEdit()
                                    tmpRow("LastUpdated") = New Date(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second)
                                    tmpRow("GoogleInstanceID") = entry.Id
                                    If Not entry.Start.DateTime Is Nothing Then
                                        tmpRow("StartDate") = New Date(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day)
                                        Dim StartTime As Date = New Date(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                                        tmpRow("StartTime") = StartTime
                                    Else
                                        tmpRow("StartDate") = entry.Start.Date
                                        Dim StartTime As Date = New Date(1899, 12, 30, 6, 0, 0)
                                        tmpRow("StartTime") = StartTime
                                    End If
                                    If Not entry.End.DateTime Is Nothing Then
                                        tmpRow("EndDate") = New Date(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day)
                                        Dim EndTime As Date = New Date(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                                        tmpRow("EndTime") = EndTime
                                    Else
                                        Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                                        tmpRow("EndDate") = EndDate
                                        Dim EndTime As Date = New Date(1899, 12, 30, 22, 0, 0)
                                        tmpRow("EndTime") = EndTime
                                    End If
                                    tmpRow.EndEdit()
                                    ' Update is called once per row, but only the rows edited so
                                    ' far are sent.
                                    da.Update(ds)
                                End If
                            Next

                        End If
                    End If
                End If


            Next


        Catch ex As Exception
            ' This handler logs the error and stops processing the remaining instances.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try


    End Function

    ''' <summary>
    ''' Deletes the series rows for KalID ID from KalenderTermineSerie. It returns True only when at
    ''' least one row was removed.
    ''' </summary>
    Private Function DeleteKalenderTerminSerie_MySQL(ByVal ID As Int32) As Boolean
        Try
            ' The connection string is built from class-level settings. Connect Timeout and
            ' Default Command Timeout are in seconds.
            Dim MysqlConString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            ' An ID below 1 returns False before any connection is opened.
            If ID < 1 Then Return False
            Dim MysqlConn As New MySqlConnection
            Dim strSql As String = "DELETE FROM KalenderTermineSerie WHERE KalID = @KalID"
            Using MysqlConn
                MysqlConn = New MySqlConnection(MysqlConString)

                MysqlConn.Open()
                Dim command As MySqlCommand = New MySqlCommand(strSql, MysqlConn)
                command.Parameters.AddWithValue("@KalID", ID)
                Dim DeletedRows As Integer = command.ExecuteNonQuery()
                MysqlConn.Close()
                ' Zero deleted rows, for example for an unknown KalID, gives False, which is the
                ' same result as a failure.
                If DeletedRows > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' Any connection or SQL error is logged and reported as False.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the exception rows of series ID, matched by its KalGUID or by its KalID. It returns
    ''' True when at least one row was removed.
    ''' </summary>
    Private Function DeleteKalenderTerminSerieExceptions_MySQL(ByVal ID As Int32) As Boolean
        Try
            Dim MysqlConString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            If ID < 1 Then Return False
            Dim MysqlConn As New MySqlConnection
            ' Rows are selected by the KalGUID looked up for ID, and rows that the instance sync
            ' wrote with the KalID alone by KalID.
            Dim KalGUID As String = GetKalGUID_FromKalID_PN_MySQL(ID)
            Dim strSql As String = "DELETE FROM KalenderTermineSerieExceptions WHERE KalGUID = @KalGUID OR KalID = @KalID"
            Using MysqlConn
                MysqlConn = New MySqlConnection(MysqlConString)

                MysqlConn.Open()
                Dim command As MySqlCommand = New MySqlCommand(strSql, MysqlConn)
                command.Parameters.AddWithValue("@KalGUID", KalGUID)
                command.Parameters.AddWithValue("@KalID", ID)
                Dim DeletedRows As Integer = command.ExecuteNonQuery()
                MysqlConn.Close()
                ' One row removed through either condition is enough for True.
                If DeletedRows > 0 Then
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
End Class
