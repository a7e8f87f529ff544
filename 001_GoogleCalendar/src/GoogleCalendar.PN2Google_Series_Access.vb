' Keeps exceptions of recurring series in step between a local Access database and Google
' Calendar, in both directions. Going out, exception rows for a series are read and matched by
' start time against the Google instances near today; each matched instance is then cancelled or
' moved, and its Google instance ID is stored back on the exception row. Coming in, a single
' Google instance is written as an exception row, and the appointment row is tagged with the
' series GUID that the delete routine later filters on. A separate routine turns a series row into
' one RRULE string. Each routine opens its own ACE OLE DB connection on AccessDatenpfad and logs
' errors through WriteErrorLog without rethrowing.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports MySql.Data.MySqlClient
Imports System.Globalization
Imports Google.Apis.Auth.OAuth2.Responses
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports DAO


Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form



#Region "Create InstanceIDs"


    ''' <summary>
    ''' Pushes the stored exceptions of series KalID onto the Google recurring event EventID. It
    ''' does nothing when GetException_FromPN_Access returns Nothing, which covers both an empty
    ''' result and a read error.
    ''' </summary>
    Private Sub PN2Google_WriteInstances_Access(KalID As Integer, EventID As String)   '----------> Adds Exceptions to PN and Google

        Try
            Dim ds As DataSet = GetException_FromPN_Access(KalID)  'ds from Kalender Serie Exception
            If Not ds Is Nothing Then

                ' All instances come from one request with deleted ones included and a start no
                ' earlier than three days ago. An exception whose instance falls outside that
                ' window finds no match and is left alone.
                Dim requestRecurringInstances As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, EventID)    'Get list of instances from Google
                requestRecurringInstances.ShowDeleted = True
                requestRecurringInstances.MaxResults = 2500
                requestRecurringInstances.TimeMin = DateTime.Now.AddDays(-3)        'Check only appointments that start no earlier than 3 days ago
                Dim Response As Events = requestRecurringInstances.Execute
                Dim googleInstances As List(Of [Event]) = Response.Items           'list instances from Google

                Dim oStartDate As DateTime
                Dim oStartTime As DateTime
                Dim oEndDate As DateTime
                Dim oEndTime As DateTime
                Dim StartDateTime As DateTime
                Dim EndDateTime As DateTime

                '----------- Loop Event exceptions from PN ---------------
                For Each dr As DataRow In ds.Tables(0).Rows   'loop recurrences Exception from PN Kalender

                    If dr("Deleted") = True Then 'Wenn Exception gelöscht wurde
                        '----------- delete corresponding event in Google
                        '----------- Loop instances from Google
                        For Each googleInstance As [Event] In googleInstances
                            oStartDate = dr("StartDate")
                            oStartTime = dr("StartTime")
                            ' StartDate supplies the day and StartTime supplies the clock time,
                            ' because they are stored as separate fields. For example, a StartTime
                            ' of 09:30:00 gives the StartDate's day at 09:30:00.
                            StartDateTime = New Date(oStartDate.Year, oStartDate.Month, oStartDate.Day, oStartTime.Hour, oStartTime.Minute, oStartTime.Second)
                            oEndDate = dr("EndDate")
                            oEndTime = dr("EndTime")
                            EndDateTime = New Date(oEndDate.Year, oEndDate.Month, oEndDate.Day, oEndTime.Hour, oEndTime.Minute, oEndTime.Second)
                            ' Despite its name, TimeChanged is true when the instance's start and
                            ' end both equal the exception's stored times. An all-day instance has
                            ' no Start.DateTime, so the nullable comparison yields Nothing, and If
                            ' treats that as False.
                            Dim TimeChanged As Boolean? = (googleInstance.Start.DateTime = StartDateTime And googleInstance.End.DateTime = EndDateTime)

                            If TimeChanged Then
                                googleInstance.Status = "cancelled"
                                googleInstance.Updated = dr("LastUpdated")
                                ' The instance is saved as cancelled before its ID is written to
                                ' the exception row, so a failed Google update skips the write to
                                ' the database.
                                service.Events.Update(googleInstance, Cal_ID, googleInstance.Id).Execute()
                                Google2PN_WriteInstanceGoogleID_Access(dr("ExID"), googleInstance.Id)
                            End If
                        Next
                        '----------- END of instance loop
                    Else
                        ' Each exception is compared with every instance, and every instance that
                        ' matches is changed.
                        For Each googleInstance As [Event] In googleInstances   'If Exception not deleted
                            Dim oldStartDateTime As DateTime = dr("OldStartDateTime")
                            Dim OldEndDateTime As DateTime = dr("OldEndDateTime")

                            oStartDate = dr("StartDate")
                            oStartTime = dr("StartTime")
                            StartDateTime = New Date(oStartDate.Year, oStartDate.Month, oStartDate.Day, oStartTime.Hour, oStartTime.Minute, oStartTime.Second)
                            oEndDate = dr("EndDate")
                            oEndTime = dr("EndTime")
                            EndDateTime = New Date(oEndDate.Year, oEndDate.Month, oEndDate.Day, oEndTime.Hour, oEndTime.Minute, oEndTime.Second)
                            Dim TimeChanged As Boolean? = (googleInstance.Start.DateTime = oldStartDateTime)

                            If TimeChanged Then  'If Exception not deleted-> check if Google InstanceID is empty (GoogleInstanceID has to be empty for PN created exception), then update appointment
                                ' The matched instance moves to the exception's new start and end
                                ' and is marked confirmed, so a cancelled instance can become
                                ' active again.
                                googleInstance.Start.DateTime = StartDateTime
                                googleInstance.End.DateTime = EndDateTime
                                googleInstance.Status = "confirmed"
                                googleInstance.Updated = dr("LastUpdated")
                                service.Events.Update(googleInstance, Cal_ID, googleInstance.Id).Execute()
                                If IsDBNull(dr("GoogleInstanceID")) Then
                                ElseIf dr("GoogleInstanceID") = "" Then
                                End If
                                ' The Google ID is written whatever the empty-ID check above
                                ' found.
                                Google2PN_WriteInstanceGoogleID_Access(dr("ExID"), googleInstance.Id)
                            End If
                        Next
                    End If
                Next

            End If  'ds from KalenderException is nothing
        Catch ex As Exception
            ' An exception anywhere ends the whole loop, so any remaining exception rows are not
            ' processed in that call.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Delete Exceptions"

    Private Function PN_Delete_KalenderSerie_Exception_Access(ByVal KalGUID As String) As Boolean
        Try
            'write command to Access database
            Dim cs As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim sqlCmd As String
            If KalGUID = "" Then Return False
            Dim cn As OleDbConnection = New OleDbConnection()

            sqlCmd = "DELETE FROM KalenderTermine WHERE ParentRecurringGUID = ?"
            Using cn
                Dim NumChanges As Integer
                cn = New OleDbConnection(cs)
                cn.Open()
                Dim cmd As OleDbCommand = New OleDbCommand(sqlCmd, cn)
                cmd.Parameters.AddWithValue("@ParentRecurringGUID", KalGUID)
                NumChanges = cmd.ExecuteNonQuery()
                cn.Close()
                If NumChanges > 0 Then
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

#Region "InstanceID"
    ''' <summary>
    ''' Stores Google's instance ID on the exception row whose key is ExID. It returns nothing, and
    ''' failures are only logged.
    ''' </summary>
    Private Sub Google2PN_WriteInstanceGoogleID_Access(ByVal ID As Integer, ByVal InstanceID As String)
        Try
            Dim strSql As String
            Dim objConn As OleDbConnection = Nothing
            Dim cs As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            objConn = New OleDbConnection(cs)
            Dim objCmd As OleDbCommand = New OleDbCommand()
            objCmd.Connection = objConn
            ' With OleDb the named markers still bind by position, so the parameters must be added
            ' in this order: the ID first, then ExID.
            strSql = "UPDATE KalendertermineSerieExceptions SET GoogleInstanceID = @GoogleInstanceID WHERE ExID = @ExID "
            objCmd.CommandText = strSql
            objCmd.Parameters.AddWithValue("@GoogleInstanceID", InstanceID)
            objCmd.Parameters.AddWithValue("@ExID", ID)
            ' The inner handler logs failures to open or run the command. The outer one logs
            ' failures while building the command.
            Try
                objConn.Open()
                objCmd.ExecuteNonQuery()
                objConn.Close()
            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            End Try
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every exception row for the series whose GUID is looked up from KalID. It returns
    ''' Nothing when there are no rows or when an error occurs, so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Private Function GetException_FromPN_Access(ByVal KalID As Integer) As DataSet   'Gets PN exceptions from PN
        Dim objConn As OleDbConnection = Nothing
        Try
            Dim ds As New DataSet
            Dim cs As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            objConn = New OleDbConnection(cs)
            objConn.Open()
            Dim objCmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            objCmd.Connection = objConn
            objCmd.CommandText = "Select * From KalenderTermineSerieExceptions Where KalGUID = ?"
            objCmd.Parameters.AddWithValue("@KalGUID", GetKalGUID_FromKalID_PN_Access(KalID))
            da.SelectCommand = objCmd
            da.Fill(ds)

            If ds.Tables(0).Rows.Count > 0 Then
                Return ds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Recurring Appointment"

#Region "Get Recurrence Pattern"

    ''' <summary>
    ''' Builds a list holding at most one RRULE string from the series rows of KalID. It returns
    ''' Nothing on error.
    ''' </summary>
    Private Function GetRecurrenceList_Access(ByVal KalID As Integer) As List(Of String)

        Try

            Dim cs As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim cn As OleDbConnection = New OleDbConnection()
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim da As OleDbDataAdapter = New OleDbDataAdapter()
            Dim ds As DataSet = New DataSet()

            Dim ListRecurrence As New List(Of String)
            ' StrRecurrence is shared by every row that is read, so several rows would be joined
            ' into one string.
            Dim StrRecurrence As String = String.Empty

            '----- Get recurrence data
            Using cn
                cn = New OleDbConnection(cs)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            '-----Get recurrence data

            '---- Convert PN recurrence data to Google -----
            For Each dr As DataRow In ds.Tables(0).Rows
                Dim strUntil As String
                Dim strInterval As String
                Dim strByday As String

                Select Case dr("RecurrenceType")    'build freq
                    Case 0      'täglich
                        StrRecurrence &= "RRULE:FREQ=DAILY"
                    Case 1      'wöchentlich
                        StrRecurrence &= "RRULE:FREQ=WEEKLY"
                    Case 2      'monatlich
                        StrRecurrence &= "RRULE:FREQ=MONTHLY"
                    Case 3      'monatlich
                        StrRecurrence &= "RRULE:FREQ=MONTHLY"
                    Case 5      'jährlich
                        StrRecurrence &= "RRULE:FREQ=YEARLY"
                    Case 6
                End Select
                '---- until
                strUntil = String.Empty

                ' A series with no end date gets neither COUNT nor UNTIL. Otherwise
                ' EndOnOccurences chooses between COUNT, taken from Occurrences, and UNTIL.
                If dr("NoEndDate") = False Then     'build until
                    ' The end of the local day is found by adding one day and subtracting one
                    ' second, and it is then converted to UTC in RRULE's basic format.
                    strUntil = Format(CDate(dr("PatternEndDate")).AddDays(1).AddSeconds(-1).ToUniversalTime, "yyyyMMdd'T'HHmmss'Z'")
                    Dim strCount As String = dr("Occurrences").ToString      'build count
                    If dr("EndOnOccurences") = True Then
                        ' An empty Occurrences value adds no COUNT, even when COUNT was chosen.
                        If strCount = "" Then
                        Else
                            If StrRecurrence <> "" Then StrRecurrence &= ";"
                            StrRecurrence &= "COUNT=" & strCount
                        End If
                    End If
                    If dr("EndOnOccurences") = False Then
                        If StrRecurrence <> "" Then StrRecurrence &= ";"
                        ' The UNTIL value is the end of PatternEndDate's local day in UTC.
                        StrRecurrence &= "UNTIL=" & strUntil
                    End If
                End If
                '-----

                '-----Interval
                strInterval = dr("Interval").ToString
                ' An empty Interval adds nothing, and Google then uses its default interval.
                If strInterval = "" Then
                Else
                    If StrRecurrence <> "" Then StrRecurrence &= ";"
                    StrRecurrence &= "INTERVAL=" & strInterval
                End If
                '-----

                '-----byday
                strByday = Me.ConvertDayOfWeekMaskToByDAY(dr("DayOfWeekMask"))
                If dr("RecurrenceType") = 3 Then    'monthly type 2
                    ' Instance goes in front of the converted days, so Instance 2 before days X
                    ' gives 2X, the second such weekday of the month.
                    ' Instance 5 is the last such weekday, -1 in RRULE. Each day gets the ordinal.
                    Dim Ordinal As String = If(dr("Instance") = 5, "-1", dr("Instance").ToString)
                    ' For example, if the converted text were "MO,WE" and Instance were 2, this
                    ' would give "2MO,2WE". Instance 5 would give "-1MO,-1WE".
                    strByday = Ordinal & strByday.Replace(",", "," & Ordinal)
                End If
                If strByday = "" Then
                Else
                    If StrRecurrence <> "" Then StrRecurrence &= ";"
                    StrRecurrence &= "BYDAY=" & strByday
                End If
                '-----byday
            Next
            ' Example: type 0 with an end date, Interval 3 and a mask that converts to empty gives
            ' "RRULE:FREQ=DAILY;INTERVAL=3".
            ' A relative yearly series has no FREQ that Google shows, so it gets no rule at all.
            If Not StrRecurrence.StartsWith("RRULE") Then
            Else
                ' Only a string that begins with a FREQ rule is returned. Otherwise the list is
                ' empty.
                ListRecurrence.Add(StrRecurrence)
            End If
            Return ListRecurrence

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return Nothing
        End Try

    End Function

#End Region

#Region "CHECK RECURRING EVENT"

    ''' <summary>
    ''' Records the Google instance CalEvent as an exception row of the series found through
    ''' RecEventID, then tags appointment row KalID. It exits early when the instance has no
    ''' recurring ID or when no series GUID is found.
    ''' </summary>
    Private Sub Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(RecEventID As String, CalEvent As [Event], KalID As Integer)
        Try

            If CalEvent.RecurringEventId = "" Then Exit Sub         'No recurringEventID -> do nothing
            Dim KalGUID As String = GetKalGUID_FromGoogleUID_PN_Access(RecEventID)

            If KalGUID = "" Then Exit Sub         'No recurringEventID in PN terminserie -> do nothing

            '-----Get old data from KalenderTermineSerieExceptions
            Dim cs As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim cn As OleDbConnection = New OleDbConnection()
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim da As OleDbDataAdapter = New OleDbDataAdapter()
            Dim ds As DataSet = New DataSet()

            Using cn
                cn = New OleDbConnection(cs)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermineSerieExceptions WHERE GoogleInstanceID = ?"
                cmd.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            Dim cmdB As OleDbCommandBuilder = New OleDbCommandBuilder(da)
            cmdB.ConflictOption = ConflictOption.OverwriteChanges
            cmdB.RefreshSchema()

            Dim ObjDBEngine As DBEngine = New DAO.DBEngine
            Dim ObjDatabase As Database
            Dim ObjRecordset As Recordset
            ObjDatabase = ObjDBEngine.OpenDatabase(AccessDatenpfad, Nothing, False)       'open 

            ' The DAO query uses the same filter as the OleDb query, with apostrophes doubled so
            ' that the ID fits inside the quoted SQL literal.
            ObjRecordset = ObjDatabase.OpenRecordset("SELECT * FROM KalenderTermineSerieExceptions WHERE GoogleInstanceID = '" & Replace(CalEvent.Id, "'", "''") & "'")
            If ds.Tables(0).Rows.Count = 0 Then  'add new
                ObjRecordset.AddNew()
            Else                                       'update
                ObjRecordset.Edit()
            End If
            ' The Updated value is rebuilt from its parts, which drops fractions of a second.
            ObjRecordset.Fields("LastUpdated").Value = New Date(CalEvent.Updated.Value.Year, CalEvent.Updated.Value.Month, CalEvent.Updated.Value.Day, CalEvent.Updated.Value.Hour, CalEvent.Updated.Value.Minute, CalEvent.Updated.Value.Second)

            If CalEvent.Start.DateTime.HasValue Then
                ObjRecordset.Fields("StartDate").Value = New Date(CalEvent.Start.DateTime.Value.Year, CalEvent.Start.DateTime.Value.Month, CalEvent.Start.DateTime.Value.Day)
                ' The time is placed on Access's zero day, so the field holds only a time of day.
                ' StartDate separately holds the date without a time.
                Dim dTime As Date = New Date(1899, 12, 30, CalEvent.Start.DateTime.Value.Hour, CalEvent.Start.DateTime.Value.Minute, CalEvent.Start.DateTime.Value.Second)
                ObjRecordset.Fields("StartTime").Value = dTime
            Else
                ObjRecordset.Fields("StartDate").Value = CDate(CalEvent.Start.Date)
                ' An all-day instance has only a date, so a fixed start time of 06:00 is stored.
                Dim dTime As Date = New Date(1899, 12, 30, 6, 0, 0)
                ObjRecordset.Fields("StartTime").Value = dTime
            End If
            If CalEvent.End.DateTime.HasValue Then
                ObjRecordset.Fields("EndDate").Value = New Date(CalEvent.End.DateTime.Value.Year, CalEvent.End.DateTime.Value.Month, CalEvent.End.DateTime.Value.Day)
                Dim dTime As Date = New Date(1899, 12, 30, CalEvent.End.DateTime.Value.Hour, CalEvent.End.DateTime.Value.Minute, CalEvent.End.DateTime.Value.Second)
                ObjRecordset.Fields("EndTime").Value = dTime
            Else
                ' Google's all-day end date is exclusive, so one day is taken off, as in Check_RecurringEventID_InKalenderTermineExceptions_MySQL.
                ObjRecordset.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(CalEvent.End.Date))
                ' The all-day end gets a fixed time of 22:00.
                Dim dTime As Date = New Date(1899, 12, 30, 22, 0, 0)
                ObjRecordset.Fields("EndTime").Value = dTime
            End If
            If CalEvent.OriginalStartTime IsNot Nothing Then
                ObjRecordset.Fields("OldStartDateTime").Value = CalEvent.OriginalStartTime.DateTime
            Else
                ObjRecordset.Fields("OldStartDateTime").Value = CalEvent.Start.DateTime
            End If

            ' The original end is the original start plus the instance's duration.
            ObjRecordset.Fields("OldEndDateTime").Value = CalEvent.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)

            ' KalGUID links the row to its series, which is the key GetException_FromPN_Access
            ' queries by.
            ObjRecordset.Fields("KalGUID").Value = KalGUID

            If CalEvent.Status = "cancelled" Then           'if Google Event status delete -> create PN exception "Deleted"
                ObjRecordset.Fields("Deleted").Value = True
            Else
                ObjRecordset.Fields("Deleted").Value = False
            End If
            ObjRecordset.Fields("GoogleInstanceID").Value = CalEvent.Id

            Try
                ' A failed save is logged, and the appointment row is still updated after it.
                ObjRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)       'update exceptions Record in PN
            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            End Try

            Dim ObjRecordset2 As Recordset
            ' KalID is a typed Integer, so it is joined directly into the SQL. When no row has
            ' that ID, the appointment step is skipped.
            ObjRecordset2 = ObjDatabase.OpenRecordset("Select * FROM KalenderTermine WHERE ID = " & KalID)       'update PN appointment - ParentRecurringGUID and LastUpdated
            If Not (ObjRecordset2.EOF) Then
                ObjRecordset2.Edit()
                ObjRecordset2.Fields("KzOutlookNotSync").Value = True
                ObjRecordset2.Fields("ParentRecurringGUID").Value = KalGUID
                ObjRecordset2.Fields("LastUpdated").Value = CalEvent.Updated.Value
                ObjRecordset2.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

#End Region

#End Region


End Class
