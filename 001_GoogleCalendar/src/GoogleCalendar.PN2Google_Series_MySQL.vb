' Keeps recurring calendar series in a MySQL database in step with Google Calendar, through the
' shared `service` and `Cal_ID` and the connection settings `MySqlServer`, `MySqlUser`, `MySqlPW`
' and `MySqlAdressen`. `PN2Google_WriteInstances_MySQL` loads a series' exception rows with
' `GetException_FromPN_MySQL` and fetches the Google occurrences of the series event. It matches
' each row to an occurrence by start and end time, cancels or moves that occurrence, then stores
' the Google instance ID back with `Google2PN_WriteInstanceGoogleID_MySQL`.
' `GetRecurrenceList_MySQL` turns stored series rows into an RRULE line. The other helpers delete,
' flag or look up appointment rows, and each opens its own connection.
Option Strict Off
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
    ''' For each exception row of series KalID, finds the matching occurrences of Google event
    ''' EventID and cancels or reschedules them. A row changes Google only when both start and end
    ''' match exactly.
    ''' </summary>
    Private Sub PN2Google_WriteInstances_MySQL(KalID As Integer, EventID As String)
        ' Nothing means either no exception rows or a database error; in both cases Google is left
        ' untouched.
        Dim dsInstances As DataSet = GetException_FromPN_MySQL(KalID)
        If dsInstances Is Nothing Then
            Exit Sub
        End If
        Dim InstancesRequest As EventsResource.InstancesRequest
        ' Google API errors from this request or from the updates below are not caught here and
        ' leave the method.
        InstancesRequest = service.Events.Instances(Cal_ID, EventID)
        ' Occurrences that are already cancelled are returned as well, so a deleted row can still
        ' match and get its instance ID stored again.
        InstancesRequest.ShowDeleted = True
        InstancesRequest.MaxResults = 2500
        ' Only occurrences from three days before now onward are fetched, so exception rows for
        ' older occurrences find no match.
        InstancesRequest.TimeMin = System.DateTime.Now.AddDays(-3)
        Dim GoogleCalEventInstanceCollection As Events
        GoogleCalEventInstanceCollection = InstancesRequest.Execute()
        Dim GoogleCalEventInstance As List(Of [Event]) = GoogleCalEventInstanceCollection.Items
        ' Every exception row is compared with every fetched occurrence, and there is no exit
        ' after a match.
        For Each InstanceRow As DataRow In dsInstances.Tables(0).Rows
            If InstanceRow.Item("Deleted") = True Then
                For Each GoogleInstance As [Event] In GoogleCalEventInstance
                    Dim OC_Date As Date
                    Dim OC_Time As Date
                    Dim StartDateTimeGitter As Date
                    OC_Date = InstanceRow.Item("StartDate")
                    OC_Time = InstanceRow.Item("StartTime")
                    ' Joins the date part of one column with the time part of another and drops
                    ' milliseconds. For example, StartDate 2021-06-30 with StartTime 14:30:00
                    ' gives 2021-06-30 14:30:00.
                    StartDateTimeGitter = New Date(OC_Date.Year, OC_Date.Month, OC_Date.Day, OC_Time.Hour, OC_Time.Minute, OC_Time.Second)
                    OC_Date = InstanceRow.Item("EndDate")
                    OC_Time = InstanceRow.Item("EndTime")
                    Dim EndDateTimeGitter As Date
                    EndDateTimeGitter = New Date(OC_Date.Year, OC_Date.Month, OC_Date.Day, OC_Time.Hour, OC_Time.Minute, OC_Time.Second)
                    ' `Start.DateTime` is nullable, and it is empty for all-day occurrences. The
                    ' comparison then yields Nothing, which the `If` below treats as False, so
                    ' all-day occurrences are never matched.
                    Dim CompareStartDate As Boolean? = (GoogleInstance.Start.DateTime = StartDateTimeGitter)
                    Dim CompareEndDate As Boolean? = (GoogleInstance.End.DateTime = EndDateTimeGitter)
                    CompareEndDate = CompareStartDate AndAlso CompareEndDate
                    If CompareEndDate Then
                        ' Updating one occurrence with status "cancelled" removes just that date
                        ' from the series in Google.
                        GoogleInstance.Status = "cancelled"
                        GoogleInstance.Updated = InstanceRow.Item("LastUpdated")
                        service.Events.Update(GoogleInstance, Cal_ID, GoogleInstance.Id).Execute()
                        ' ExID keys the exception row, so the row records which Google occurrence
                        ' it was applied to.
                        Google2PN_WriteInstanceGoogleID_MySQL(InstanceRow.Item("ExID"), GoogleInstance.Id)
                    End If
                Next
            Else
                'Bei Geänderten Instances Fall = True bei Google. Bei der Wiederholung Status = confirmed. Daten immer im GMT Format ablegen
                For Each GoogleInstance As [Event] In GoogleCalEventInstance

                    ' A moved occurrence still sits at its old time in Google, so matching uses
                    ' the stored old start and end, not the new ones.
                    Dim OldStartdatetime As Date
                    Dim OldEndDateTime As Date
                    OldStartdatetime = InstanceRow.Item("OldStartDateTime")
                    OldEndDateTime = InstanceRow.Item("OldEndDateTime")

                    Dim OC_Date As Date
                    Dim OC_Time As Date
                    Dim StartDateTimeGitter As Date
                    OC_Date = InstanceRow.Item("StartDate")
                    OC_Time = InstanceRow.Item("StartTime")
                    StartDateTimeGitter = New Date(OC_Date.Year, OC_Date.Month, OC_Date.Day, OC_Time.Hour, OC_Time.Minute, OC_Time.Second)
                    OC_Date = InstanceRow.Item("EndDate")
                    OC_Time = InstanceRow.Item("EndTime")
                    Dim EndDateTimeGitter As Date
                    EndDateTimeGitter = New Date(OC_Date.Year, OC_Date.Month, OC_Date.Day, OC_Time.Hour, OC_Time.Minute, OC_Time.Second)
                    Dim CompareStartDate As Boolean? = (GoogleInstance.Start.DateTime = OldStartdatetime)
                    Dim CompareEndDate As Boolean? = (GoogleInstance.End.DateTime = OldEndDateTime)
                    CompareEndDate = CompareStartDate AndAlso CompareEndDate
                    If CompareEndDate Then
                        ' The occurrence is moved to the new times built from the row, and its
                        ' status is reset to confirmed.
                        GoogleInstance.Start.DateTime = StartDateTimeGitter
                        GoogleInstance.End.DateTime = EndDateTimeGitter
                        GoogleInstance.Status = "confirmed"
                        GoogleInstance.Updated = InstanceRow.Item("LastUpdated")
                        service.Events.Update(GoogleInstance, Cal_ID, GoogleInstance.Id).Execute()
                        Google2PN_WriteInstanceGoogleID_MySQL(InstanceRow.Item("ExID"), GoogleInstance.Id)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes the appointment rows whose ParentRecurringGUID equals KalGUID. Returns True only
    ''' when at least one row was removed, and False for zero rows, a key of 0 or any error.
    ''' </summary>
    Private Function PN_Delete_KalenderSerie_Exception_MySQL(KalGUID As Integer) As Boolean
        Try
            Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            ' A key of 0 is rejected before any connection is opened.
            If KalGUID = 0 Then Return False
            Dim MysqlConn2 As MySqlConnection = New MySqlConnection
            Dim command As MySqlCommand
            Dim strSql As String
            strSql = "DELETE FROM kalendertermine WHERE ParentRecurringGUID = @ParentRecurringGUID"
            Using (MysqlConn2)
                MysqlConn2 = New MySqlConnection(conString)
                MysqlConn2.Open()
                command = New MySqlCommand(strSql, MysqlConn2)
                ' The key is sent as text, matching the text column that `Set_KzOutlookNotSync`
                ' fills with the same kind of value.
                command.Parameters.AddWithValue("@ParentRecurringGUID", CStr(KalGUID))
                ' `j` is the number of affected rows, and it alone decides the return value.
                Dim j As Integer = command.ExecuteNonQuery()
                MysqlConn2.Close()
                If j > 0 Then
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
    ''' Stores a Google instance ID on the exception row with key ID. An update that matches no row
    ''' changes nothing, and errors are only logged, so the caller's loop keeps going.
    ''' </summary>
    Private Sub Google2PN_WriteInstanceGoogleID_MySQL(ID As Integer, InstanceID As String)
        'Datum : 13.01.2020
        'Neu : wg. GUID aufnehmen
        Try
            Dim MysqlConn7 As MySqlConnection = Nothing

            Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            MysqlConn7 = New MySqlConnection(conString)
            Dim command7 As MySqlCommand = New MySqlCommand
            command7.Connection = MysqlConn7
            command7.CommandText = "UPDATE kalendertermineserieexceptions SET GoogleInstanceID = @GoogleInstanceID WHERE ExID = @ExID "
            command7.Parameters.AddWithValue("@GoogleInstanceID", InstanceID)
            command7.Parameters.AddWithValue("@ExID", ID)
            Try
                MysqlConn7.Open()
                command7.ExecuteNonQuery()
                MysqlConn7.Close()
            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            End Try
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Converts KalID to the series GUID with `GetKalGUID_FromKalID_PN_MySQL`, then loads all
    ''' exception rows for that GUID. The caller receives Nothing both for no rows and for a
    ''' failure.
    ''' </summary>
    Private Function GetException_FromPN_MySQL(KalID As Integer) As DataSet
        Dim MysqlConn3 As MySqlConnection = Nothing
        Try
            Dim Instance_ds As New DataSet
            Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            MysqlConn3 = New MySqlConnection(conString)
            MysqlConn3.Open()
            Dim command3 As MySqlCommand = New MySqlCommand
            Dim adapter3 As New MySqlDataAdapter
            command3.Connection = MysqlConn3
            command3.CommandText = "Select * From kalendertermineserieexceptions Where KalGUID = @KalGUID"
            ' The lookup runs before the adapter is filled, and its result becomes the only filter
            ' value.
            command3.Parameters.AddWithValue("@KalGUID", GetKalGUID_FromKalID_PN_MySQL(KalID))
            adapter3.SelectCommand = command3
            adapter3.Fill(Instance_ds)
            MysqlConn3.Close()
            If (Instance_ds.Tables(0).Rows.Count > 0) Then
                Return Instance_ds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            ' Closes the connection on failure, since the normal close is skipped when an
            ' exception is thrown.
            If MysqlConn3 IsNot Nothing Then MysqlConn3.Close()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the RRULE text from the stored series rows. A daily series with interval 1 ending
    ''' 2021-06-30 gives RRULE:FREQ=DAILY;UNTIL=20210630T215959Z;INTERVAL=1 (in UTC+2). The list
    ''' holds at most one line and is empty when no rule is produced.
    ''' </summary>
    Private Function GetRecurrenceList_MySQL(KalID As Integer) As List(Of String)
        Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Dim MysqlConn4 As MySqlConnection = New MySqlConnection
        Dim command4 As MySqlCommand = New MySqlCommand
        Dim adapter4 As New MySqlDataAdapter
        Dim ds4 As New DataSet
        Dim RecurrenceList As List(Of String) = New List(Of String)
        Dim RecurrenceLine As String = String.Empty
        Using (MysqlConn4)
            MysqlConn4 = New MySqlConnection(conString)
            MysqlConn4.Open()
            command4.Connection = MysqlConn4
            command4.CommandText = "SELECT * FROM kalendertermineserie WHERE KalID = @KalID"
            command4.Parameters.AddWithValue("@KalID", KalID)
            adapter4.SelectCommand = command4
            adapter4.Fill(ds4)
            MysqlConn4.Close()
        End Using
        ' Every series row for KalID appends to the same `RecurrenceLine`; normally a single row
        ' is expected.
        For Each row4 As DataRow In ds4.Tables(0).Rows
            'NEUE KONVERTIERUNG

            Select Case row4.Item("RecurrenceType")
                ' RecurrenceType values without a case here, such as 4 and 6, add no FREQ part, so
                ' the final `StartsWith` check drops the whole rule.
                Case 0 'Täglich
                    RecurrenceLine += "RRULE:FREQ=DAILY"
                Case 1 'Wöchentlich
                    RecurrenceLine += "RRULE:FREQ=WEEKLY"
                Case 2 'Monatlich
                    RecurrenceLine += "RRULE:FREQ=MONTHLY"
                Case 3 'Relativ - Monatlich
                    RecurrenceLine += "RRULE:FREQ=MONTHLY"
                Case 5 'Jährlich
                    RecurrenceLine += "RRULE:FREQ=YEARLY"
                Case 6 'Relativ - Jährlich
                    'Jahr      -  kann von Google Kalender nicht so dargestellt werden

            End Select
            Dim UntilDate As String = String.Empty
            ' With an end date, exactly one of COUNT or UNTIL is added, chosen by
            ' `EndOnOccurences`; without one, the series repeats forever.
            If row4.Item("NoEndDate") = False Then
                UntilDate = Format(CDate(row4.Item("PatternEndDate")).AddDays(1).AddSeconds(-1).ToUniversalTime, "yyyyMMdd'T'HHmmss'Z'")
                Dim Occurrences As String = row4.Item("Occurrences").ToString

                ' For example, Occurrences 10 with a daily type gives RRULE:FREQ=DAILY;COUNT=10,
                ' and the computed UntilDate goes unused.
                If row4.Item("EndOnOccurences") = True Then
                    If Occurrences <> "" Then
                        If RecurrenceLine <> "" Then
                            RecurrenceLine += ";"
                        End If

                        ' A database null turns into an empty string through `ToString`, so no
                        ' COUNT part is written for it.
                        RecurrenceLine += "COUNT=" & Occurrences
                    End If

                End If


                If row4.Item("EndOnOccurences") = False Then
                    If RecurrenceLine <> "" Then
                        RecurrenceLine += ";"
                    End If
                    ' The end date is sent as the end of that local day in UTC, so its last
                    ' occurrence stays in the series. For example, a PatternEndDate of 2021-06-30
                    ' gives UNTIL=20210630T215959Z in UTC+2.
                    RecurrenceLine += "UNTIL=" & UntilDate
                End If
            End If
            ' An empty or null Interval leaves out the INTERVAL part, so Google's default of 1
            ' applies.
            Dim Intervall As String = row4.Item("Interval").ToString

            If Intervall <> "" Then
                If RecurrenceLine <> "" Then
                    RecurrenceLine += ";"
                End If

                RecurrenceLine += "INTERVAL=" & Intervall
            End If

            ' The mask's day codes are expected to be comma-separated, because the ordinal step
            ' below relies on those commas.
            Dim ByDay As String = ConvertDayOfWeekMaskToByDAY(row4.Item("DayOfWeekMask"))
            If row4.Item("RecurrenceType") = 3 Then
                ' In RRULE BYDAY, the ordinal goes before the day code, for example 2TU for the
                ' second Tuesday of the month.
                ' Instance 5 is the last such weekday, -1 in RRULE. Each day gets the ordinal.
                Dim Ordinal As String = If(row4.Item("Instance") = 5, "-1", row4.Item("Instance").ToString)
                ' With a mask giving MO,WE and Instance 2, the result is 2MO,2WE. With Instance 5,
                ' it becomes -1MO,-1WE.
                ByDay = Ordinal & ByDay.Replace(",", "," & Ordinal)
            End If
            ' An empty mask leaves out BYDAY, and Google then takes the weekday or day from the
            ' event's own start.
            If ByDay <> "" Then
                If RecurrenceLine <> "" Then
                    RecurrenceLine += ";"
                End If
                RecurrenceLine += "BYDAY=" & ByDay
            End If
        Next
        ' A relative yearly series has no FREQ that Google shows, so it gets no rule at all.
        If RecurrenceLine.StartsWith("RRULE") Then
            RecurrenceList.Add(RecurrenceLine)
        End If
        ' The caller gets an empty list when no RRULE was produced.
        Return RecurrenceList
    End Function

    ''' <summary>
    ''' Marks appointment row ID as not to be synced, and sets its ParentRecurringGUID to its own ID
    ''' as text. `PN_Delete_KalenderSerie_Exception_MySQL` deletes by that column.
    ''' </summary>
    Private Sub Set_KzOutlookNotSync(ID As Integer)
        Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Try
            Dim MysqlConn5 As MySqlConnection = New MySqlConnection
            Dim command5 As MySqlCommand = New MySqlCommand
            Dim adapter5 As New MySqlDataAdapter
            Dim ds5 As New DataSet
            ' The `Using` block disposes only the connection created first; the new connection
            ' stored in `MysqlConn5` is the one opened below.
            Using (MysqlConn5)
                MysqlConn5 = New MySqlConnection(conString)
            End Using
            Dim cb5 As New MySqlCommandBuilder(adapter5)
            cb5.ConflictOption = ConflictOption.OverwriteChanges
            cb5.RefreshSchema()
            Dim cmdUpdate As MySqlCommand = New MySqlCommand
            cmdUpdate.Connection = MysqlConn5
            cmdUpdate.CommandText = "UPDATE Kalendertermine SET KzOutlookNotSync = @KzOutlookNotSync, ParentRecurringGUID = @ParentRecurringGUID  WHERE ID = @ID"
            cmdUpdate.Parameters.AddWithValue("@KzOutlookNotSync", True)
            cmdUpdate.Parameters.AddWithValue("@ParentRecurringGUID", ID)
            cmdUpdate.Parameters.AddWithValue("@ID", ID)
            Try
                MysqlConn5.Open()
                ' The statement is an UPDATE, so the scalar result is empty and is thrown away;
                ' only the side effect matters.
                cmdUpdate.ExecuteScalar()
                MysqlConn5.Close()
            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            End Try
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the GUID of the first appointment whose GoogleUID equals ID, without braces or
    ''' spaces. For example, "{1234-ABCD}" becomes "1234-ABCD". Returns "" when no row exists, and
    ''' database errors are not caught.
    ''' </summary>
    Private Function GetKalGUID_FromGoogleUID_PN_MySQL(ID As String) As String

        Dim conString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        Dim MysqlConn3 As MySqlConnection = New MySqlConnection
        Dim command3 As MySqlCommand = New MySqlCommand
        Dim ds3 As New DataSet
        Dim adapter3 As New MySqlDataAdapter
        Dim KalGUID As String = String.Empty
        Using (MysqlConn3)
            MysqlConn3 = New MySqlConnection(conString)
            MysqlConn3.Open()
            command3.Connection = MysqlConn3
            command3.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
            command3.Parameters.AddWithValue("@GoogleUID", ID)
            adapter3.SelectCommand = command3
            adapter3.Fill(ds3)
            MysqlConn3.Close()
        End Using
        If ds3.Tables(0).Rows.Count = 0 Then
            Return ""
        End If
        ' The loop returns on its first pass, so later rows with the same GoogleUID are ignored.
        For Each row3 As DataRow In ds3.Tables(0).Rows
            KalGUID = row3.Item("GUID").ToString
            KalGUID = KalGUID.Replace("{", "")
            KalGUID = KalGUID.Replace("}", "")
            KalGUID = KalGUID.Replace(" ", "")
            Return KalGUID
        Next
        Return ""
    End Function

End Class
