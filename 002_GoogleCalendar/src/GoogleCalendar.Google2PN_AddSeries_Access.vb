' Each routine writes one recurring Google Calendar event as a single new row in the Access table
' KalenderTermineSerie. One routine sends a parameterised OLE DB INSERT and the other adds a DAO
' recordset row. Both derive the same column values from the event's start and end and from the
' recurrence parts the caller has already parsed (type, interval, count, until date, BYDAY
' entries). Start and end can be timed (DateTime) or all-day (Date). Both read the database path
' from the class member AccessDatenpfad. They report errors only through Debug.Print, so the
' caller never learns whether the row was written.
Imports System.Reflection

Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Util.Store
Imports Google.Apis.Services
Imports Google.Apis.Calendar.v3.CalendarListResource
Imports Google.Apis.Calendar.v3.CalendarListResource.ListRequest
Imports System.Data.OleDb

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Inserts the series row through the ACE OLE DB provider. Until equal to Nothing
    ''' (Date.MinValue) means the rule had no UNTIL, and Count 0 means it had no COUNT.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_Access_OLEDB(RecurrenceType As Integer, KalID As Integer, evnt As [Event], Interval As Integer, Count As Integer, Until As Date, ByDay() As String)
        Dim objCommand As OleDbCommand
        Dim conn As OleDbConnection
        Dim conString As String
        'Connection String to Access
        Try
            conString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            conn = New OleDbConnection
            objCommand = New OleDbCommand
            ' Opening and closing once before any parameter is built makes a bad path or a missing
            ' provider throw into the outer Catch, so no command is run. The connection created
            ' from conString stays assigned to conn and is reopened for the insert below.
            Using conn
                conn = New OleDbConnection(conString)
                'Establish Connection
                conn.Open()
                conn.Close()
            End Using
            objCommand.Connection = conn
            ' OLE DB passes parameters to Access by position, not by name, so the Add calls below
            ' must keep exactly the order of the placeholders in this VALUES list. Moving one call
            ' would shift values into the wrong columns.
            objCommand.CommandText = "INSERT INTO KalenderTermineSerie ([PatternStartDate], [PatternEndDate], [StartTime], [EndTime], " & _
                 "[KalID], [RecurrenceType], [Interval],  [Duration], [DayOfMonth], [DayOfWeekMask], [Instance], [MonthOfYear], " & _
                 "[NoEndDate], [Occurrences], [SerienText], [EndOnOccurences], [EndOnDate])  VALUES (@PatternStartDate, @PatternEndDate, @StartTime, @EndTime, " & _
                 "@KalID, @RecurrenceType, @Interval,  @Duration, @DayOfMonth, @DayOfWeekMask, " & _
                 "@Instance, @MonthOfYear,  @NoEndDate, @Occurrences, @Serientext, @EndOnOccurences, @EndOnDate)"
            ' The pattern start keeps only the calendar day; the time of day goes to StartTime.
            If evnt.Start.DateTime IsNot Nothing Then
                Dim PatternStartDate = New OleDbParameter("@PatternStartDate", OleDbType.DBTimeStamp)
                PatternStartDate.Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                objCommand.Parameters.Add(PatternStartDate)
            Else
                Dim tmpStartDate As Date = evnt.Start.Date
                Dim PatternStartDate = New OleDbParameter("@PatternStartDate", OleDbType.DBTimeStamp)
                PatternStartDate.Value = tmpStartDate
                objCommand.Parameters.Add(PatternStartDate)
            End If
            ' Without an UNTIL the pattern ends on the first occurrence's end day. With one, the
            ' UNTIL value is stored unchanged.
            If Until = Nothing Then
                If evnt.End.DateTime IsNot Nothing Then
                    Dim PatternEndDate = New OleDbParameter("@PatternEndDate", OleDbType.DBTimeStamp)
                    PatternEndDate.Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                    objCommand.Parameters.Add(PatternEndDate)
                Else
                    ' Google's all-day end date is exclusive. An event that occupies only day 10
                    ' has end date 11, so one day is subtracted and the pattern ends on day 10.
                    Dim tmpEndDate As Date = evnt.End.Date
                    tmpEndDate = tmpEndDate.AddDays(-1)
                    objCommand.Parameters.AddWithValue("@PatternEndDate", OleDbType.DBTimeStamp).Value = tmpEndDate
                End If
            Else
                Dim PatternEndDate = New OleDbParameter("@PatternEndDate", OleDbType.DBTimeStamp)
                PatternEndDate.Value = Until
                objCommand.Parameters.Add(PatternEndDate)
            End If
            If evnt.Start.DateTime IsNot Nothing Then
                Dim StartTime = New OleDbParameter("@StartTime", OleDbType.DBTimeStamp)
                ' 1899-12-30 is day zero of the Access/OLE date system, so this stores a pure time
                ' of day.
                StartTime.Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                objCommand.Parameters.Add(StartTime)
            Else
                Dim StartTime = New OleDbParameter("@StartTime", OleDbType.DBTimeStamp)
                ' All-day events get a fixed 06:00 to 22:00 window. This matches the 960-minute
                ' default duration further down (16 hours).
                StartTime.Value = New Date(1899, 12, 30, 6, 0, 0)
                objCommand.Parameters.Add(StartTime)
            End If
            If evnt.End.DateTime IsNot Nothing Then
                Dim EndTime = New OleDbParameter("@EndTime", OleDbType.DBTimeStamp)
                EndTime.Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                objCommand.Parameters.Add(EndTime)
            Else
                Dim EndTime = New OleDbParameter("@EndTime", OleDbType.DBTimeStamp)
                EndTime.Value = New Date(1899, 12, 30, 22, 0, 0)
                objCommand.Parameters.Add(EndTime)
            End If
            ' The second argument of AddWithValue is only an initial value. The assignment to
            ' Value on the same line replaces it with the real one.
            objCommand.Parameters.AddWithValue("@KalID", OleDbType.Integer).Value = KalID
            objCommand.Parameters.AddWithValue("@RecurrenceType", OleDbType.Integer).Value = RecurrenceType
            ' An Integer equal to Nothing is 0, so a missing interval is stored as 1, meaning
            ' every period.
            If Interval = Nothing Then
                objCommand.Parameters.AddWithValue("@Interval", OleDbType.Integer).Value = 1
            Else
                objCommand.Parameters.AddWithValue("@Interval", OleDbType.Integer).Value = Interval
            End If
            ' Duration is in whole minutes over the full span. For example, 09:00 to 10:30 gives
            ' 90, and a timed event ending the next day at the same hour gives 1440.
            If evnt.Start.DateTime IsNot Nothing And evnt.End.DateTime IsNot Nothing Then
                objCommand.Parameters.AddWithValue("@Duration", OleDbType.Integer).Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes)
            Else
                objCommand.Parameters.AddWithValue("@Duration", OleDbType.Integer).Value = 960
            End If
            If evnt.Start.DateTime IsNot Nothing Then
                objCommand.Parameters.AddWithValue("@DayOfMonth", OleDbType.Integer).Value = evnt.Start.DateTime.Value.Day
            Else
                Dim StartDate As Date = evnt.Start.Date
                objCommand.Parameters.AddWithValue("@DayOfMonth", OleDbType.Integer).Value = StartDate.Day
            End If
            ' For type 3 the code reads ByDay(0), so the array must hold at least one entry. An
            ' empty or Nothing array throws into the outer Catch, and no row is inserted.
            Select Case RecurrenceType
                Case 3
                    'Monthly On The
                    objCommand.Parameters.AddWithValue("@DayOfWeekMask", OleDbType.Integer).Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                    ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                    ' instance 5, and an entry without an ordinal 0.
                    objCommand.Parameters.AddWithValue("@Instance", OleDbType.Integer).Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                Case Else
                    objCommand.Parameters.AddWithValue("@DayOfWeekMask", OleDbType.Integer).Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                    objCommand.Parameters.AddWithValue("@Instance", OleDbType.Integer).Value = 0
            End Select
            If evnt.Start.DateTime IsNot Nothing Then
                objCommand.Parameters.AddWithValue("@MonthOfYear", OleDbType.Integer).Value = evnt.Start.DateTime.Value.Month
            Else
                Dim StartDate As Date = evnt.Start.Date
                objCommand.Parameters.AddWithValue("@MonthOfYear", OleDbType.Integer).Value = StartDate.Month
            End If
            ' These three flags encode how the series ends. Count 5 gives NoEndDate False,
            ' EndOnOccurences True and EndOnDate False, even if an UNTIL is also set. With no
            ' count and no UNTIL, NoEndDate is True and both End flags are False.
            If Count > 0 Or Until <> Nothing Then
                objCommand.Parameters.AddWithValue("@NoEndDate", False)
            Else
                objCommand.Parameters.AddWithValue("@NoEndDate", True)
            End If
            ' Occurrences holds 0 when the series ends by date or never ends.
            objCommand.Parameters.AddWithValue("@Occurrences", OleDbType.Integer).Value = Count
            ' An event without a title gets an empty series text.
            objCommand.Parameters.AddWithValue("@Serientext", If(evnt.Summary, ""))
            If Count > 0 Then
                objCommand.Parameters.AddWithValue("@EndOnOccurences", True)
            Else
                objCommand.Parameters.AddWithValue("@EndOnOccurences", False)
            End If
            ' EndOnDate is True only when there is no count and an UNTIL was given, so it is never
            ' True together with EndOnOccurences.
            objCommand.Parameters.AddWithValue("@EndOnDate", Count = 0 And [Until] <> Nothing)
            ' An insert failure closes the connection if it is open and only prints the message.
            ' Execution then leaves the method normally.
            Try
                'Open Connection
                conn.Open()
                'Execute Command
                objCommand.ExecuteNonQuery()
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
    ''' <summary>
    ''' Writes the same series row as the OLE DB routine, but through a DAO recordset. Fields are
    ''' set by name, so their order does not matter here. Values and defaults match the OLE DB
    ''' routine field for field: date-only pattern start, exclusive all-day end minus one day, times
    ''' on 1899-12-30, 06:00 to 22:00 and 960 minutes for all-day events, interval 0 stored as 1.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_Access_DAO(RecurrenceType As Integer, KalID As Integer, evnt As [Event], Interval As Integer, Count As Integer, Until As Date, ByDay() As String)
        Dim oDB As DAO.Database
        Dim Engine As DAO.DBEngine
        Dim rst As DAO.Recordset
        Try
            Engine = New DAO.DBEngine
            ' The arguments are the database path, no options, read-only False so the table can be
            ' written, and Missing for the connect string.
            oDB = Engine.OpenDatabase(AccessDatenpfad, Nothing, False, Reflection.Missing.Value)
            rst = oDB.OpenRecordset("KalenderTermineSerie")
            With rst
                ' AddNew starts a pending row. The row is written only when Update runs below.
                .AddNew()
                If evnt.Start.DateTime IsNot Nothing Then
                    .Fields.Item("PatternStartDate").Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                Else
                    Dim tmpStartDate As Date = evnt.Start.Date
                    .Fields.Item("PatternStartDate").Value = tmpStartDate
                End If
                ' Date.MinValue stands for no UNTIL, exactly as in the OLE DB routine.
                If Until = Nothing Then
                    If evnt.End.DateTime IsNot Nothing Then
                        .Fields.Item("PatternEndDate").Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                    Else
                        Dim tmpEndDate As Date = evnt.End.Date
                        tmpEndDate = tmpEndDate.AddDays(-1)
                        .Fields.Item("PatternEndDate").Value = tmpEndDate
                    End If
                Else
                    .Fields.Item("PatternEndDate").Value = Until
                End If
                If evnt.Start.DateTime IsNot Nothing Then
                    .Fields.Item("StartTime").Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                Else
                    .Fields.Item("StartTime").Value = New Date(1899, 12, 30, 6, 0, 0)
                End If
                If evnt.End.DateTime IsNot Nothing Then
                    .Fields.Item("EndTime").Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                Else
                    .Fields.Item("EndTime").Value = New Date(1899, 12, 30, 22, 0, 0)
                End If
                .Fields.Item("KalID").Value = KalID
                .Fields.Item("RecurrenceType").Value = RecurrenceType
                ' An interval of 0 is stored as 1.
                If Interval = Nothing Then
                    .Fields.Item("Interval").Value = 1
                Else
                    .Fields.Item("Interval").Value = Interval
                End If
                If evnt.Start.DateTime IsNot Nothing And evnt.End.DateTime IsNot Nothing Then
                    .Fields.Item("Duration").Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes)
                Else
                    .Fields.Item("Duration").Value = 960
                End If
                If evnt.Start.DateTime IsNot Nothing Then
                    .Fields.Item("DayOfMonth").Value = evnt.Start.DateTime.Value.Day
                Else
                    Dim tmpStartDate As Date = evnt.Start.Date
                    .Fields.Item("DayOfMonth").Value = tmpStartDate.Day
                End If
                'Monthly On The
                Select Case RecurrenceType
                    Case 3
                        ' The True flag selects the mask for the monthly-by-weekday case. As in
                        ' the OLE DB routine, ByDay(0) must exist or the outer Catch ends the
                        ' routine without writing a row.
                        .Fields.Item("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                        ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                        ' instance 5, and an entry without an ordinal 0.
                        .Fields.Item("Instance").Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                    Case Else
                        .Fields.Item("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                        .Fields.Item("Instance").Value = 0
                End Select
                If evnt.Start.DateTime IsNot Nothing Then
                    .Fields.Item("MonthOfYear").Value = evnt.Start.DateTime.Value.Month
                Else
                    Dim tmpStartDate As Date = evnt.Start.Date
                    .Fields.Item("MonthOfYear").Value = tmpStartDate.Month
                End If
                ' This follows the same end rules as the OLE DB routine: a count takes precedence
                ' over an UNTIL, and neither one means NoEndDate.
                If Count > 0 Or Until <> Nothing Then
                    .Fields.Item("NoEndDate").Value = False
                Else
                    .Fields.Item("NoEndDate").Value = True
                End If
                .Fields.Item("Occurrences").Value = Count
                ' An event without a title gets an empty series text.
                .Fields.Item("Serientext").Value = If(evnt.Summary, "")
                If Count > 0 Then
                    .Fields.Item("EndOnOccurences").Value = True
                Else
                    .Fields.Item("EndOnOccurences").Value = False
                End If
                .Fields.Item("EndOnDate").Value = (Count = 0 And [Until] <> Nothing)
                Try
                    ' Update commits the pending row. If it fails, the message is printed and the
                    ' row is not added.
                    .Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                Catch ex As Exception
                    Debug.Print(ex.Message)
                End Try
            End With
        Catch ex As Exception
            ' Failures in opening the database or the table land here. The Finally block still
            ' runs, and its Nothing checks cover objects that were never opened.
            Debug.Print(ex.Message)
        Finally
            ' Closed on every path, so the Access file is not left open.
            If rst IsNot Nothing Then rst.Close()
            If oDB IsNot Nothing Then oDB.Close()
        End Try
    End Sub
End Class
