' Copies Google Calendar recurring events into the KalenderTermineSerie table of an Access
' database, maintains the KalenderTermineMitarbeiter rows that link employees to calendar entries,
' and looks up an employee number from a Google calendar e-mail address. The three series methods
' share one field mapping from the event and its recurrence parts. The mapping takes the date part
' from the start, takes the pattern end from Until or from the event end, and stores times on a
' fixed base day, with 06:00–22:00 and 960 minutes as defaults for all-day events. One series
' method adds a row through DAO, and the other two rewrite the row for a KalID through OLE DB or
' DAO. Every method opens the database file named by AccessDatenpfad. Errors are caught and go to
' debug output or WriteErrorLog; none are rethrown to the caller.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Util.Store
Imports Google.Apis.Services
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Security.Cryptography

Imports Newtonsoft
Imports System.Net.Mail

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'Wird vom Windows Form-Designer benötigt.
#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Appends one series row through DAO and fills every column from the event and the parsed
    ''' recurrence parts. Count is 0 when the rule has no count. Until equals the default DateTime
    ''' when the rule has no end date. The two Edit methods use the same mapping, so a change to one
    ''' column rule has to be made in all three methods.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_Access_DAO(RecurrenceType As Integer, KalID As Integer,
       evnt As Google.Apis.Calendar.v3.Data.Event, Interval As Int32, Count As Int32, Until As DateTime, ByDay() As String)
        Try

            Dim DBEngine As New DAO.DBEngine
            Dim db As DAO.Database
            Dim rst As DAO.Recordset

            ' Opens the database for writing: no options, ReadOnly False, and no connect string.
            db = DBEngine.OpenDatabase(AccessDatenpfad, Nothing, False, Reflection.Missing.Value)
            rst = db.OpenRecordset("KalenderTermineSerie")
            ' AddNew only starts an edit buffer. Nothing is stored until Update at the end, so an
            ' exception anywhere in between leaves the table unchanged.
            rst.AddNew()

            ' A timed event keeps only the date part of its start. An all-day event has no
            ' DateTime, only a date string in Start.Date, which CDate parses.
            If evnt.Start.DateTime.HasValue Then
                rst.Fields("PatternStartDate").Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
            Else
                Dim tmpDate As Date = CDate(evnt.Start.Date)
                rst.Fields("PatternStartDate").Value = tmpDate
            End If

            ' #12:00:00 AM# is the default DateTime value, so this branch means no Until was given
            ' and the pattern end comes from the event's own end.
            If Until = #12:00:00 AM# Then
                If evnt.End.DateTime.HasValue Then
                    rst.Fields("PatternEndDate").Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                Else

                    ' For an all-day event the Google Calendar end date is exclusive, so one day
                    ' is subtracted. A one-day event whose end date is the day after its start
                    ' stores its start day as the pattern end.
                    Dim EndDate As Date = CDate(evnt.End.Date)
                    EndDate = EndDate.AddDays(-1)
                    rst.Fields("PatternEndDate").Value = EndDate
                End If
            Else
                rst.Fields("PatternEndDate").Value = Until
            End If

            If evnt.Start.DateTime.HasValue Then
                ' Access keeps time-only values on its day zero, 30 Dec 1899, so only hour, minute
                ' and second are carried over. A start at 14:30 is stored as that base day at
                ' 14:30.
                rst.Fields("StartTime").Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
            Else
                ' An all-day event has no clock time, so its series is given a default start of
                ' 06:00.
                rst.Fields("StartTime").Value = New Date(1899, 12, 30, 6, 0, 0)
            End If

            If evnt.End.DateTime.HasValue Then
                rst.Fields("EndTime").Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
            Else
                ' The default end of 22:00 matches the 06:00 default start and the 960-minute
                ' default duration below.
                rst.Fields("EndTime").Value = New Date(1899, 12, 30, 22, 0, 0)
            End If

            rst.Fields("KalID").Value = KalID

            rst.Fields("RecurrenceType").Value = RecurrenceType

            If Interval = 0 Then
                rst.Fields("Interval").Value = 1
            Else
                rst.Fields("Interval").Value = Interval
            End If

            If evnt.Start.DateTime.HasValue And evnt.End.DateTime.HasValue Then
                ' Duration in minutes, taken from the full start and end values. An event from
                ' 09:00 to 10:30 gives 90, and one from 22:00 to 01:00 the next day gives 180.
                ' CInt rounds any fractional minute.
                rst.Fields("Duration").Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes)
            Else
                ' 960 minutes is 16 hours, the span from the 06:00 default start to the 22:00
                ' default end.
                rst.Fields("Duration").Value = 960
            End If


            If evnt.Start.DateTime.HasValue Then
                rst.Fields("DayOfMonth").Value = evnt.Start.DateTime.Value.Day
            Else
                Dim tmpDate As Date = CDate(evnt.Start.Date)
                rst.Fields("DayOfMonth").Value = tmpDate.Day
            End If

            ' Only recurrence type 3 stores an ordinal weekday, and only that case passes True to
            ' ConvertByDayToDayOfWeekMask. For this case ByDay must hold at least one entry.
            ' Otherwise the index throws, the outer Catch prints the message, and no row is saved.
            Select Case RecurrenceType
                Case Is = 3
                    rst.Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                    ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                    ' instance 5, and an entry without an ordinal 0.
                    rst.Fields("Instance").Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                Case Else
                    ' Every other recurrence type passes False for the mask and has no ordinal, so
                    ' Instance is 0.
                    rst.Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                    rst.Fields("Instance").Value = 0
            End Select

            If evnt.Start.DateTime.HasValue Then
                rst.Fields("MonthOfYear").Value = evnt.Start.DateTime.Value.Month
            Else
                Dim tmpDate As Date = CDate(evnt.Start.Date)
                rst.Fields("MonthOfYear").Value = tmpDate.Month
            End If

            ' NoEndDate is True only when neither a count nor an end date bounds the series. Count
            ' 10 gives False, Until set with Count 0 gives False, and Count 0 with no Until gives
            ' True.
            If Count > 0 Or Until <> #12:00:00 AM# Then
                rst.Fields("NoEndDate").Value = False
            Else
                rst.Fields("NoEndDate").Value = True
            End If

            ' The raw count is stored, including 0 when the series ends by date or never ends.
            rst.Fields("Occurrences").Value = Count

            ' An event without a title gets an empty series text.
            rst.Fields("Serientext").Value = If(evnt.Summary, "")

            ' EndOnOccurences follows Count alone. EndOnDate is set further down when Until ends
            ' the series without a Count.
            If Count > 0 Then
                rst.Fields("EndOnOccurences").Value = True
            Else
                rst.Fields("EndOnOccurences").Value = False
            End If

            ' Comparing with Nothing tests against the default DateTime, the same value as
            ' #12:00:00 AM# above. If both Count and Until are given, EndOnOccurences is True and
            ' EndOnDate is False, so the count decides how the series ends.
            rst.Fields("EndOnDate").Value = (Count = 0 And [Until] <> Nothing)

            ' A failed Update is only printed to debug output, and the caller gets no sign that
            ' the row is missing.
            Try
                rst.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try


        Catch e As Exception
            Debug.Print(e.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the series row for KalID with an OLE DB UPDATE that uses the same column mapping as
    ''' the Add method. A SELECT on the same KalID runs first, and the UPDATE is only built inside
    ''' the loop over its result rows.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_Access_OLEDB(RecurrenceType As Integer, KalID As Integer, _
                                              evnt As Google.Apis.Calendar.v3.Data.Event, Interval As Int32, Count As Int32, Until As DateTime, ByDay() As String)
        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDb.OleDbConnection 'SQL Verbindung ausserhalb von deklarieren
            Dim command As New OleDb.OleDbCommand
            Dim adapter As New OleDb.OleDbDataAdapter("", connection)
            Dim dataset As New DataSet

            Using connection
                connection = New OleDb.OleDbConnection(conString)

                connection.Open()

                command.Connection = connection

                ' KalID is an Integer, so the concatenated filter contains only digits.
                command.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                adapter.SelectCommand = command
                adapter.Fill(dataset)

                connection.Close()
            End Using


            Dim command2 As New OleDb.OleDbCommand

            ' The body runs once per row found for KalID. When no row matches, no command text and
            ' no parameters are set on command2.
            For Each row As DataRow In dataset.Tables(0).Rows
                command2.Connection = connection

                ' OLE DB binds parameters by position, not by name. The Add calls below must
                ' therefore keep the same order as the placeholders in this SET list, from
                ' RecurrenceType through EndOnDate. Insert any new column at the matching place in
                ' both lists.
                command2.CommandText = "UPDATE KalendertermineSerie SET RecurrenceType = @RecurrenceType, PatternStartDate = @PatternStartDate, PatternEndDate = @PatternEndDate, StartTime = @StartTime, " & _
                    "EndTime = @EndTime, Interval = @Interval, Duration = @Duration,  " & _
                    "DayOfMonth = @DayOfMonth, DayOfWeekMask = @DayOfWeekMask, Instance = @Instance, MonthOfYear = @MonthOfYear, " & _
                    "NoEndDate = @NoEndDate, Occurrences = @Occurrences,  " & _
                    "Serientext = @Serientext, EndOnOccurences = @EndOnOccurences, EndOnDate = @EndOnDate" & _
                    "  WHERE KalID = " & KalID

                command2.Parameters.AddWithValue("@RecurrenceType", RecurrenceType)

                If evnt.Start.DateTime.HasValue Then
                    ' The date and time parameters are created with an explicit DBTimeStamp type
                    ' and then added, instead of going through AddWithValue.
                    Dim PatternStartDate As New OleDb.OleDbParameter("@PatternStartDate", OleDb.OleDbType.DBTimeStamp)
                    PatternStartDate.Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                    command2.Parameters.Add(PatternStartDate)
                Else
                    Dim tmpDate As Date = CDate(evnt.Start.Date)
                    Dim PatternStartDate As New OleDb.OleDbParameter("@PatternStartDate", OleDb.OleDbType.DBTimeStamp)
                    PatternStartDate.Value = tmpDate
                    command2.Parameters.Add(PatternStartDate)
                End If

                ' Same check as in the Add method: the default DateTime means no Until, so the end
                ' comes from the event itself.
                If Until = #12:00:00 AM# Then
                    If evnt.End.DateTime.HasValue Then
                        Dim PatternEndDate As New OleDb.OleDbParameter("@PatternEndDate", OleDb.OleDbType.DBTimeStamp)
                        PatternEndDate.Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                        command2.Parameters.Add(PatternEndDate)
                    Else
                        Dim tmpDate As Date = CDate(evnt.End.Date)
                        ' Same adjustment as in the Add method: the exclusive all-day end date is
                        ' moved back one day.
                        tmpDate = tmpDate.AddDays(-1)
                        Dim PatternEndDate As New OleDb.OleDbParameter("@PatternEndDate", OleDb.OleDbType.DBTimeStamp)
                        PatternEndDate.Value = tmpDate
                        command2.Parameters.Add(PatternEndDate)

                    End If
                Else

                    ' AddWithValue receives the enum member as its initial value. The .Value
                    ' assignment that follows replaces it, so the parameter sends the Until date.
                    command2.Parameters.AddWithValue("@PatternEndDate", OleDb.OleDbType.DBDate).Value = Until
                End If

                If evnt.Start.DateTime.HasValue Then
                    Dim StartTime As New OleDb.OleDbParameter("@StartTime", OleDb.OleDbType.DBTimeStamp)
                    StartTime.Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                    command2.Parameters.Add(StartTime)

                Else
                    Dim StartTime As New OleDb.OleDbParameter("@StartTime", OleDb.OleDbType.DBTimeStamp)
                    StartTime.Value = New Date(1899, 12, 30, 6, 0, 0)
                    command2.Parameters.Add(StartTime)
                End If

                If evnt.End.DateTime.HasValue Then
                    Dim EndTime As New OleDb.OleDbParameter("@EndTime", OleDb.OleDbType.DBTimeStamp)
                    EndTime.Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                    command2.Parameters.Add(EndTime)

                Else
                    Dim EndTime As New OleDb.OleDbParameter("@EndTime", OleDb.OleDbType.DBTimeStamp)
                    EndTime.Value = New Date(1899, 12, 30, 22, 0, 0)
                    command2.Parameters.Add(EndTime)
                End If


                If Interval = 0 Then
                    ' Same pattern as for the end date: the enum is only the first value and is
                    ' overwritten with 1 or with Interval.
                    command2.Parameters.AddWithValue("@Interval", OleDb.OleDbType.Integer).Value = 1
                Else
                    command2.Parameters.AddWithValue("@Interval", OleDb.OleDbType.Integer).Value = Interval
                End If


                If evnt.Start.DateTime.HasValue And evnt.End.DateTime.HasValue Then
                    ' Minutes between the full start and end values, the same calculation as in
                    ' the Add method: 09:00 to 10:30 gives 90.
                    command2.Parameters.AddWithValue("@Duration", CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes))
                Else
                    command2.Parameters.AddWithValue("@Duration", 960)
                End If

                If evnt.Start.DateTime.HasValue Then
                    command2.Parameters.AddWithValue("@DayOfMonth", evnt.Start.DateTime.Value.Day)
                Else
                    Dim tmpDate As Date = CDate(evnt.Start.Date)
                    command2.Parameters.AddWithValue("@DayOfMonth", tmpDate.Day)
                End If

                Select Case RecurrenceType
                    Case Is = 3
                        command2.Parameters.AddWithValue("@DayOfWeekMask", ConvertByDayToDayOfWeekMask(ByDay, True))
                        ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                        ' instance 5, and an entry without an ordinal 0.
                        command2.Parameters.AddWithValue("@Instance", If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0)))))
                    Case Else
                        command2.Parameters.AddWithValue("@DayOfWeekMask", ConvertByDayToDayOfWeekMask(ByDay, False))
                        command2.Parameters.AddWithValue("@Instance", 0)
                End Select

                If evnt.Start.DateTime.HasValue Then
                    command2.Parameters.AddWithValue("@MonthOfYear", evnt.Start.DateTime.Value.Month)
                Else
                    Dim tmpDate As Date = CDate(evnt.Start.Date)
                    command2.Parameters.AddWithValue("@MonthOfYear", tmpDate.Month)
                End If

                If Count > 0 Or Until <> #12:00:00 AM# Then
                    command2.Parameters.AddWithValue("@NoEndDate", False)
                Else
                    command2.Parameters.AddWithValue("@NoEndDate", True)
                End If

                command2.Parameters.AddWithValue("@Occurrences", Count)

                ' An event without a title gets an empty series text.
                command2.Parameters.AddWithValue("@Serientext", If(evnt.Summary, ""))

                If Count > 0 Then
                    command2.Parameters.AddWithValue("@EndOnOccurences", True)
                Else
                    command2.Parameters.AddWithValue("@EndOnOccurences", False)
                End If

                ' True only for Count 0 with Until set. This is the same rule as the EndOnDate
                ' field in the Add method.
                command2.Parameters.AddWithValue("@EndOnDate", Count = 0 And [Until] <> Nothing)
            Next

            'updaten über datasets nicht möglich!!! sonst wird kontakttreffen kalID überschrieben

            Try
                ' The UPDATE runs once, after the loop has set up command2. Any failure is only
                ' printed to debug output.
                connection.Open()
                command2.ExecuteNonQuery()
                connection.Close()

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try


        Catch e As Exception
            Debug.Print(e.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Rewrites the series row for KalID with the same mapping as the Add method, but writes
    ''' through DAO. The OLE DB SELECT only decides how often the loop runs. Each pass opens a DAO
    ''' recordset with the same KalID filter and edits its current record. Failures go to
    ''' WriteErrorLog with the stack trace.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_Access_DAO(RecurrenceType As Integer, KalID As Integer, _
                                             evnt As Google.Apis.Calendar.v3.Data.Event, Interval As Int32, Count As Int32, Until As DateTime, ByDay() As String)
        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDb.OleDbConnection 'SQL Verbindung ausserhalb von deklarieren
            Dim command As New OleDb.OleDbCommand
            Dim adapter As New OleDb.OleDbDataAdapter("", connection)
            Dim dataset As New DataSet

            Using connection
                connection = New OleDb.OleDbConnection(conString)

                connection.Open()

                command.Connection = connection

                command.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                adapter.SelectCommand = command
                adapter.Fill(dataset)

                connection.Close()
            End Using


            Dim command2 As New OleDb.OleDbCommand

            For Each row As DataRow In dataset.Tables(0).Rows
                ' command2 is not executed anywhere in this method; all writes go through the DAO
                ' recordset.
                command2.Connection = connection


                Dim dbe As New DAO.DBEngine
                Dim db As DAO.Database
                Dim rst As DAO.Recordset
                db = dbe.OpenDatabase(AccessDatenpfad, Nothing, False, Reflection.Missing.Value)
                ' The recordset is built from an SQL filter, so its current record is the first
                ' row with this KalID.
                rst = db.OpenRecordset("SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID)

                With rst

                    ' An empty recordset skips the edit, so nothing is written for that pass.
                    If Not rst.EOF Then


                        ' Edit copies the current record into the edit buffer. The field
                        ' assignments only reach the table through the Update at the end of this
                        ' block.
                        .Edit()

                        .Fields("RecurrenceType").Value = RecurrenceType


                        If evnt.Start.DateTime.HasValue Then
                            .Fields("PatternStartDate").Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                        Else
                            Dim tmpDate As Date = CDate(evnt.Start.Date)
                            .Fields("PatternStartDate").Value = tmpDate
                        End If

                        If Until = #12:00:00 AM# Then
                            If evnt.End.DateTime.HasValue Then
                                .Fields("PatternEndDate").Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                            Else

                                Dim EndDate As Date = CDate(evnt.End.Date)
                                EndDate = EndDate.AddDays(-1)
                                .Fields("PatternEndDate").Value = EndDate
                            End If
                        Else
                            .Fields("PatternEndDate").Value = Until
                        End If

                        If evnt.Start.DateTime.HasValue Then
                            .Fields("StartTime").Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                        Else
                            .Fields("StartTime").Value = New Date(1899, 12, 30, 6, 0, 0)
                        End If

                        If evnt.End.DateTime.HasValue Then
                            .Fields("EndTime").Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                        Else
                            .Fields("EndTime").Value = New Date(1899, 12, 30, 22, 0, 0)
                        End If


                        If Interval = 0 Then
                            .Fields("Interval").Value = 1
                        Else
                            .Fields("Interval").Value = Interval
                        End If

                        If evnt.Start.DateTime.HasValue And evnt.End.DateTime.HasValue Then
                            .Fields("Duration").Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes)
                        Else
                            .Fields("Duration").Value = 960
                        End If


                        If evnt.Start.DateTime.HasValue Then
                            .Fields("DayOfMonth").Value = evnt.Start.DateTime.Value.Day
                        Else
                            Dim tmpDate As Date = CDate(evnt.Start.Date)
                            .Fields("DayOfMonth").Value = tmpDate.Day
                        End If

                        Select Case RecurrenceType
                            Case Is = 3
                                .Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                                ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                                ' instance 5, and an entry without an ordinal 0.
                                .Fields("Instance").Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                            Case Else
                                .Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                                .Fields("Instance").Value = 0
                        End Select

                        If evnt.Start.DateTime.HasValue Then
                            .Fields("MonthOfYear").Value = evnt.Start.DateTime.Value.Month
                        Else
                            Dim tmpDate As Date = CDate(evnt.Start.Date)
                            .Fields("MonthOfYear").Value = tmpDate.Month
                        End If

                        If Count > 0 Or Until <> #12:00:00 AM# Then
                            .Fields("NoEndDate").Value = False
                        Else
                            .Fields("NoEndDate").Value = True
                        End If

                        .Fields("Occurrences").Value = Count

                        ' An event without a title gets an empty series text.
                        .Fields("Serientext").Value = If(evnt.Summary, "")

                        If Count > 0 Then
                            .Fields("EndOnOccurences").Value = True
                        Else
                            .Fields("EndOnOccurences").Value = False
                        End If

                        .Fields("EndOnDate").Value = (Count = 0 And [Until] <> Nothing)

                        Try
                            ' A failed Update is logged together with the stack trace, and the
                            ' loop then continues.
                            .Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)

                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

                        End Try
                    End If

                End With

            Next


            'updaten über datasets nicht möglich!!! sonst wird kontakttreffen kalID überschrieben

        Catch e As Exception
            WriteErrorLog(e.Message & "_" & e.StackTrace)

        End Try

    End Sub


    ''' <summary>
    ''' Links an employee to a calendar entry. It first checks for an existing KalID–MitarbeiterNr
    ''' pair and inserts one only when none is found, so a repeated call for the same pair adds no
    ''' duplicate.
    ''' </summary>
    Private Function Add_KalenderTermineMitarbeiter_Access(MitNr As Long, KalID As Long) As Boolean

        Try

            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDb.OleDbConnection(conString) 'SQL Verbindung ausserhalb von deklarieren
            Dim adapter As New OleDb.OleDbDataAdapter
            Dim dataset As New DataTable

            Using connection

                ' The parameters are added in the same order as the placeholders, KalID first,
                ' because OLE DB binds them by position.
                Using command As New OleDb.OleDbCommand("SELECT KalID, MitarbeiterNr FROM KalenderTermineMitarbeiter WHERE KalID = @KalID AND MitarbeiterNr = @MitarbeiterNr ", connection)
                    command.Parameters.AddWithValue("@KalID", KalID)
                    command.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                    Try
                        connection.Open()

                        adapter.SelectCommand = command
                        adapter.Fill(dataset)

                        connection.Close()
                    Catch ex As Exception
                        ' Closing after a failure lets the INSERT below reopen the same
                        ' connection.
                        If connection.State <> ConnectionState.Closed Then
                            connection.Close()
                        End If

                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                End Using

                Dim mySQL As String = ""

                '1. leere daten , datensatz hinzufügen
                '2. wenn daten bereits vorhanden, nicht zu speichern


                If dataset.Rows.Count = 0 Then  '' wenn der Kalender nicht schon gefunden wurde, also leere Liste, dann neuen Index anlegen
                    'neuen Index anlegen
                    mySQL = "INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) VALUES (@KalID, @MitarbeiterNr) "

                    ' The insert runs only when the lookup returned no rows. A failed lookup also
                    ' leaves the table empty, so in that case an insert is still attempted.
                    Using command As New OleDb.OleDbCommand(mySQL, connection)
                        command.Parameters.AddWithValue("@KalID", KalID)
                        command.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                        Try
                            connection.Open()
                            ' ExecuteScalar only executes the INSERT here; its return value is not
                            ' used.
                            command.ExecuteScalar()

                            connection.Close()
                        Catch ex As Exception
                            If connection.State <> ConnectionState.Closed Then
                                connection.Close()
                            End If

                            WriteErrorLog(ex.Message & " " & ex.StackTrace)
                        End Try
                    End Using

                Else
                    'datasets dürfen nicht gespeichert werden! kontakttreffen bekommt sonst andere kalID
                End If

            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Function


    ''' <summary>
    ''' Deletes the link rows for one employee and one calendar entry. It returns True when at least
    ''' one row was removed and False when none matched. After a logged exception it returns False,
    ''' the Boolean default.
    ''' </summary>
    Private Function DEL_KalenderTermineMitarbeiter_Access(MitNr As Long, KalID As Long) As Boolean

        Try


            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDb.OleDbConnection(conString) 'SQL Verbindung ausserhalb von deklarieren
            Dim adapter As New OleDb.OleDbDataAdapter
            Dim dataset As New DataTable

            ' Both ids are Long, so the concatenated WHERE clause contains only digits.
            Dim strSQLDel As String = "DELETE FROM kalenderterminemitarbeiter WHERE KalID = " & KalID & " AND MitarbeiterNr = " & MitNr

            Using connection

                connection = New OleDb.OleDbConnection(conString)
                connection.Open()


                Dim command As OleDb.OleDbCommand = New OleDb.OleDbCommand(strSQLDel, connection)

                ' ExecuteNonQuery returns the number of deleted rows, which decides the result.
                Dim affectedRows As Integer = command.ExecuteNonQuery()
                connection.Close()

                If affectedRows > 0 Then
                    Return True
                Else
                    Return False
                End If


            End Using


        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Maps a Google calendar e-mail address to the Nr of the matching Mitarb row. The result is 0
    ''' when no row matches, when Nr is null or not numeric, or when the query fails.
    ''' </summary>
    Private Function GetMitarbeiterNrFromEmail_Access(Email As String) As Long

        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            Dim connection As New OleDb.OleDbConnection 'SQL Verbindung ausserhalb von deklarieren
            Dim command As New OleDb.OleDbCommand
            Dim adapter As New OleDb.OleDbDataAdapter("", connection)
            Dim dataset As New DataSet

            Using connection
                connection = New OleDb.OleDbConnection(conString)

                connection.Open()

                command.Connection = connection

                command.CommandText = "SELECT Nr, GoogleCalEmail FROM Mitarb WHERE GoogleCalEmail = @GoogleCalEmail"
                ' A Nothing address becomes an empty string, so the parameter never carries null
                ' and matches rows whose GoogleCalEmail is empty.
                command.Parameters.AddWithValue("@GoogleCalEmail", If(Email, ""))
                adapter.SelectCommand = command
                adapter.Fill(dataset)

                connection.Close()
            End Using

            If dataset.Tables(0).Rows.Count > 0 Then
                ' Returns at the first row with a non-null Nr. If several rows share the address,
                ' whichever row the query returns first wins, because the SELECT has no ORDER BY.
                For Each row As DataRow In dataset.Tables(0).Rows
                    If Not IsDBNull(row("Nr")) Then
                        Dim tmpMitarbNr As Long = 0
                        ' TryParse leaves 0 when the text is not a valid Long, so a bad Nr also
                        ' gives 0.
                        Long.TryParse(row("Nr").ToString, tmpMitarbNr)
                        Return tmpMitarbNr

                    End If
                Next
            Else
                Return 0
            End If


        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            Return 0
        End Try

        ' Reached when rows were found but every Nr was null.
        Return 0

    End Function

#End Region

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer container is disposed only on an explicit dispose. The base form's Dispose
        ' runs in every case because it sits in the Finally block.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
