Imports System.Threading
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports Google.Apis.Requests
Imports Microsoft.Win32
Imports MySql.Data
Imports MySql.Data.MySqlClient
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Records an online change to one instance of a recurring event as a series exception, then
    ''' flags the parent appointment. An existing row with the same GoogleInstanceID is updated;
    ''' otherwise a new row is inserted.
    ''' </summary>
    Private Sub Check_RecurringEventID_InKalenderTermineExceptions_MySQL(RecEventID As String, CalEvent As [Event], KalID As Integer)
        ' In Visual Basic, Nothing = "" is True, so an event with no RecurringEventId also exits
        ' here.
        If CalEvent.RecurringEventId = "" Then
            Exit Sub
        End If
        Dim KalGUID As String = GetKalGUID_FromGoogleUID_PN_MySQL(RecEventID)
        ' An empty GUID means the parent event has no local appointment, so nothing is recorded.
        If KalGUID = "" Then
            Exit Sub
        End If
        Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Dim MysqlConn6 As MySqlConnection = New MySqlConnection
        Dim command6 As MySqlCommand = New MySqlCommand
        Dim ds6 As New DataSet
        Dim adapter6 As New MySqlDataAdapter
        Using (MysqlConn6)
            MysqlConn6 = New MySqlConnection(conString)
            MysqlConn6.Open()
            command6.Connection = MysqlConn6
            command6.CommandText = "SELECT * FROM kalendertermineserieexceptions WHERE GoogleInstanceID = @GoogleInstanceID"
            command6.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)
            adapter6.SelectCommand = command6
            adapter6.Fill(ds6)
            MysqlConn6.Close()
        End Using
        Dim cb6 As New MySqlCommandBuilder(adapter6)
        cb6.ConflictOption = ConflictOption.OverwriteChanges
        cb6.RefreshSchema()
        Dim cmdWrite As MySqlCommand = New MySqlCommand
        cmdWrite.Connection = MysqlConn6
        ' Parameters are cleared on each pass, so when several rows share the instance ID, only
        ' the last row's ExID is kept.
        If ds6.Tables(0).Rows.Count = 0 Then
            'Neu'
            cmdWrite.CommandText = "INSERT INTO KalendertermineSerieExceptions (KalGUID, StartTime, EndTime, StartDate, EndDate, LastUpdated, Deleted, GoogleInstanceID, OldStartDateTime, OldEndDateTime)  VALUES (@KalGUID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @Deleted, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); SELECT LAST_INSERT_ID();"
        Else
            'Update'
            For Each row As DataRow In ds6.Tables(0).Rows
                cmdWrite.CommandText = "UPDATE KalendertermineSerieExceptions SET KalGUID = @KalGUID, StartTime = @StartTime, EndTime = @EndTime, StartDate = @StartDate, EndDate = @EndDate, LastUpdated = @LastUpdated, Deleted = @Deleted, GoogleInstanceID = @GoogleInstanceID, OldStartDateTime = @OldStartDateTime, OldEndDateTime = @OldEndDateTime  WHERE ExID = @ExID; SELECT LAST_INSERT_ID();"
                cmdWrite.Parameters.Clear()
                cmdWrite.Parameters.AddWithValue("@ExID", row.Item("ExID"))
            Next
        End If
        ' Milliseconds are dropped. For example, 10:15:42.873 is stored as 10:15:42.
        cmdWrite.Parameters.AddWithValue("@LastUpdated", New Date(CalEvent.Updated.Value.Year, CalEvent.Updated.Value.Month, CalEvent.Updated.Value.Day, CalEvent.Updated.Value.Hour, CalEvent.Updated.Value.Minute, CalEvent.Updated.Value.Second))
        If CalEvent.Start.DateTime.HasValue Then
            cmdWrite.Parameters.AddWithValue("@StartDate", New Date(CalEvent.Start.DateTime.Value.Year, CalEvent.Start.DateTime.Value.Month, CalEvent.Start.DateTime.Value.Day))
            ' Only the time part of StartTime/EndTime counts, so it is stored on the base date
            ' 1899-12-30. The instance sync reads back only Hour, Minute and Second from it.
            Dim dTime As Date = New Date(1899, 12, 30, CalEvent.Start.DateTime.Value.Hour, CalEvent.Start.DateTime.Value.Minute, CalEvent.Start.DateTime.Value.Second)
            cmdWrite.Parameters.AddWithValue("@StartTime", dTime)
        Else
            cmdWrite.Parameters.AddWithValue("@StartDate", CalEvent.Start.Date)
            ' An all-day instance has no time of day, so its start is stored at 06:00.
            Dim dTime As Date = New Date(1899, 12, 30, 6, 0, 0)
            cmdWrite.Parameters.AddWithValue("@StartTime", dTime)
        End If
        If CalEvent.End.DateTime.HasValue Then
            cmdWrite.Parameters.AddWithValue("@EndDate", New Date(CalEvent.End.DateTime.Value.Year, CalEvent.End.DateTime.Value.Month, CalEvent.End.DateTime.Value.Day))
            Dim dTime As Date = New Date(1899, 12, 30, CalEvent.End.DateTime.Value.Hour, CalEvent.End.DateTime.Value.Minute, CalEvent.End.DateTime.Value.Second)
            cmdWrite.Parameters.AddWithValue("@EndTime", dTime)
        Else
            ' Google stores an all-day end date as exclusive, so one day is taken off. For
            ' example, an all-day instance on 2021-03-05 arrives with End.Date 2021-03-06 and is
            ' stored as EndDate 2021-03-05, with EndTime fixed at 22:00.
            Dim dDate As Date = DateAdd(DateInterval.Day, -1, CDate(CalEvent.End.Date))
            cmdWrite.Parameters.AddWithValue("@EndDate", dDate)
            Dim dTime As Date = New Date(1899, 12, 30, 22, 0, 0)
            cmdWrite.Parameters.AddWithValue("@EndTime", dTime)
        End If
        'Alte starttime
        If CalEvent.End.DateTime.HasValue Then
            ' For a timed instance, OriginalStartTime is the slot before any move. The instance
            ' sync matches on this value when it pushes a moved occurrence back.
            cmdWrite.Parameters.AddWithValue("@OldStartDateTime", CalEvent.OriginalStartTime.DateTime.Value)
        Else
            cmdWrite.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
        End If
        ' The original end is the original start plus the instance's duration.
        cmdWrite.Parameters.AddWithValue("@OldEndDateTime", CalEvent.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
        cmdWrite.Parameters.AddWithValue("@KalGUID", KalGUID)
        ' Only the status "cancelled" sets Deleted. The instance sync then cancels, rather than
        ' moves, the matching instance.
        If CalEvent.Status = "cancelled" Then
            cmdWrite.Parameters.AddWithValue("@Deleted", True)
        Else
            cmdWrite.Parameters.AddWithValue("@Deleted", False)
        End If
        cmdWrite.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)

        Try
            MysqlConn6.Open()
            cmdWrite.ExecuteScalar()
            MysqlConn6.Close()
        Catch ex As Exception
            ' A failed write is only logged; the appointment is still flagged below.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & KalID)
        End Try
        'Outlook KZ setzen'
        Dim ParentKalID As Integer = GetKalID_FromGoogleUID_PN_MySQL(RecEventID)
        Set_KzOutlookNotSync(ParentKalID)
    End Sub

End Class
