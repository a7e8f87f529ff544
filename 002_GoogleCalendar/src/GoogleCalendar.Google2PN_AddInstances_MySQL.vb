' Copies the changed and cancelled instances of one recurring Google Calendar event into the MySQL
' table KalendertermineSerieExceptions. For each instance that qualifies, it builds one
' parameterised INSERT and splits every start and end into a date column and a time column. It
' also records the slot the instance originally held, then writes the row by opening the shared
' connection, executing the command and closing the connection again. A failed insert is written
' to the error log, and the loop goes on with the next instance.
Option Strict Off
Option Explicit On

Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Data.OleDb
Imports Google.Apis.Calendar.v3.EventsResource
Imports Google.Apis.Calendar.v3.EventsResource.ListRequest
Imports Google.Apis.Calendar.v3.CalendarListResource.ListRequest
Imports MySql.Data.MySqlClient
Imports System.Math


Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' CalEvent is the series master, items are its instances, and ID is the series' KalID. Every
    ''' stored row gets this KalID and the KalGUID looked up from it.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_MySQL(ByVal CalEvent As [Event], ByVal items As List(Of [Event]), ByVal ID As Int32, ByVal oConn As MySqlConnection)
        For Each CalEventException In items ' I am not checking the end date of the exception here (just assuming that the recurring event CANNOT be deleted by Google.
            ' An instance is stored when its Sequence differs from the master's or its status is
            ' cancelled. For example, with a master Sequence of 2, an instance with Sequence 3 is
            ' stored, while a confirmed instance with Sequence 2 is skipped.
            If (CalEventException.Sequence <> CalEvent.Sequence) Or (CalEventException.Status = "cancelled") Then
                Dim KalGUID As String
                Dim cmd As New MySqlCommand
                cmd.Connection = oConn
                cmd.CommandText = "INSERT INTO KalendertermineSerieExceptions (KalID, KalGUID, StartTime, EndTime, StartDate, EndDate, LastUpdated, Deleted, GoogleInstanceID, OldStartDateTime, OldEndDateTime) " _
                                  & " VALUES (@KalID, @KalGUID, @StartTime, @EndTime, @StartDate, @EndDate, @LastUpdated, @Deleted, @GoogleInstanceID, @OldStartDateTime, @OldEndDateTime); SELECT LAST_INSERT_ID();"
                ' Updated must hold a value here, and rebuilding the Date from its parts drops any
                ' fraction of a second.
                cmd.Parameters.AddWithValue("@LastUpdated", New Date(CalEventException.Updated.Value.Year, CalEventException.Updated.Value.Month, CalEventException.Updated.Value.Day, CalEventException.Updated.Value.Hour, CalEventException.Updated.Value.Minute, CalEventException.Updated.Value.Second))
                If CalEventException.Start.DateTime IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@StartDate", New Date(CalEventException.Start.DateTime.Value.Year, CalEventException.Start.DateTime.Value.Month, CalEventException.Start.DateTime.Value.Day))
                    ' A timed start is split: the date goes to StartDate at midnight, and the
                    ' clock time is set on the fixed day 1899-12-30, so 14:30:15 becomes
                    ' 1899-12-30 14:30:15.
                    Dim StartTime = New Date(1899, 12, 30, CalEventException.Start.DateTime.Value.Hour, CalEventException.Start.DateTime.Value.Minute, CalEventException.Start.DateTime.Value.Second)
                    cmd.Parameters.AddWithValue("@StartTime", StartTime)
                Else
                    ' An all-day start passes the API's date string unchanged and gets a fixed
                    ' start time of 06:00.
                    cmd.Parameters.AddWithValue("@StartDate", CalEventException.Start.Date)
                    Dim StartTime = New Date(1899, 12, 30, 6, 0, 0)
                    cmd.Parameters.AddWithValue("@StartTime", StartTime)
                End If
                If CalEventException.End.DateTime IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@EndDate", New Date(CalEventException.End.DateTime.Value.Year, CalEventException.End.DateTime.Value.Month, CalEventException.End.DateTime.Value.Day))
                    ' The end is split the same way as the start, and the end date is kept exactly
                    ' as Google gives it.
                    Dim EndTime = New Date(1899, 12, 30, CalEventException.End.DateTime.Value.Hour, CalEventException.End.DateTime.Value.Minute, CalEventException.End.DateTime.Value.Second)
                    cmd.Parameters.AddWithValue("@EndTime", EndTime)
                Else
                    ' Google's all-day end date is exclusive, so one day is taken off. All-day
                    ' instances get a fixed end time of 22:00.
                    cmd.Parameters.AddWithValue("@EndDate", DateAdd(DateInterval.Day, -1, CDate(CalEventException.End.Date)))
                    Dim EndTime = New Date(1899, 12, 30, 22, 0, 0)
                    cmd.Parameters.AddWithValue("@EndTime", EndTime)
                End If
                If CalEventException.OriginalStartTime IsNot Nothing Then
                    ' An all-day instance has no original date-time, so both are stored empty.
                    cmd.Parameters.AddWithValue("@OldStartDateTime", CalEventException.OriginalStartTime.DateTime)
                    ' The instance's original end is its original start plus the series' duration.
                    cmd.Parameters.AddWithValue("@OldEndDateTime", CalEventException.OriginalStartTime.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime))
                Else
                    ' Without an original start on the instance, the series start and end are used.
                    cmd.Parameters.AddWithValue("@OldStartDateTime", CalEvent.Start.DateTime)
                    cmd.Parameters.AddWithValue("@OldEndDateTime", CalEvent.End.DateTime)
                End If

                ' The GUID is looked up again for each stored instance, before the connection is
                ' opened.
                KalGUID = GetKalGUID_FromKalID_PN_MySQL(ID)

                cmd.Parameters.AddWithValue("@KalID", ID)
                cmd.Parameters.AddWithValue("@KalGUID", KalGUID)
                ' A cancelled instance is stored with Deleted set, and a changed one with Deleted
                ' cleared.
                If CalEventException.Status = "cancelled" Then
                    cmd.Parameters.AddWithValue("@Deleted", True)
                Else
                    cmd.Parameters.AddWithValue("@Deleted", False)
                End If

                ' The row keeps the instance's own Google id rather than the series id.
                cmd.Parameters.AddWithValue("@GoogleInstanceID", CalEventException.Id)

                Try
                    ' oConn is opened for each single insert and closed after it, so it stays
                    ' closed between instances.
                    oConn.Open()
                    ' The INSERT and the trailing SELECT LAST_INSERT_ID() run together in one
                    ' call.
                    cmd.ExecuteScalar()
                    oConn.Close()
                Catch ex As Exception
                    ' Closed again, so that the next instance can open it.
                    If oConn.State = ConnectionState.Open Then oConn.Close()
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                End Try
            End If
        Next
    End Function

End Class
