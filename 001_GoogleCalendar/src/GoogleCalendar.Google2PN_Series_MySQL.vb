' Stores the recurrence rules of Google Calendar series in the MySQL table KalenderTermineSerie,
' links employees to appointments, finds employees by calendar e-mail, and keeps OAuth refresh
' tokens in an Access database. The MySQL helpers build a connection string from the shared
' server, user, password and database fields and fill a DataSet or DataTable. They then write back
' through a data adapter with a command builder or through a direct command.
' GetRefreshToken_Access drives synchronisation: for each employee with a stored token it sets the
' shared fields RefreshToken, Cal_ID and MitNr, gets credentials, then runs import, export and
' deletion steps in a fixed order.
Imports Google.Apis.Auth.OAuth2
Imports System.Threading
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Util.Store
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class GoogleCalendar
    Inherits Form


#Region "Zugriff auf die Datenbank"
    ''' <summary>
    ''' Inserts one series row for the local appointment KalID, built from the Google event and the
    ''' parsed recurrence parts. Interval and Count are 0 when the rule has none, and Until is the
    ''' Date default (Nothing) when it has no UNTIL. Errors are only printed to debug output, so the
    ''' caller gets no sign of failure.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_MySQL(RecurrenceType As Integer, KalID As Integer, evnt As [Event], Interval As Integer, Count As Integer, [Until] As Date, ByDay() As String)
        Try
            'Verbindung aufbauen
            Dim MySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConn As New MySqlConnection
            Dim MySqlCMD As New MySqlCommand
            Dim MySqlAD As New MySqlDataAdapter
            Dim DS As New DataSet

            'Datenbank öffnen und ggf. Auswählen der Daten
            Using MySqlConn
                MySqlConn = New MySqlConnection(MySQLConnectionString)
                MySqlConn.Open()
                MySqlCMD.Connection = MySqlConn
                ' The filter on KalID = -1 gives the adapter the table's column schema, so a new
                ' row of the right shape can be created and the command builder can derive the
                ' INSERT from this select.
                MySqlCMD.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = -1"

                MySqlAD.SelectCommand = MySqlCMD
                MySqlAD.Fill(DS)
                MySqlConn.Close()
            End Using

            ' The connection is already closed here; the data adapter opens and closes it itself
            ' during Update. RefreshSchema makes the builder regenerate its commands from the
            ' select.
            Dim MyCommandBuilder As New MySqlCommandBuilder(MySqlAD)
            MyCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            MyCommandBuilder.RefreshSchema()
            Dim NewRow As DataRow = DS.Tables(0).NewRow
            NewRow.BeginEdit()

            NewRow("KalID") = KalID
            NewRow("RecurrenceType") = RecurrenceType
            If evnt.Start.DateTime.HasValue = True Then
                ' Only the time of day matters, so it is placed on a fixed base date; a start at
                ' 14:30:00 keeps just 14:30:00.
                NewRow("StartTime") = New DateTime(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
            Else
                ' All-day events carry no DateTime, so a default day from 06:00 to 22:00 is
                ' stored, matching the 960-minute duration set further down.
                NewRow("StartTime") = New DateTime(1899, 12, 30, 6, 0, 0)
            End If


            If evnt.End.DateTime.HasValue = True Then
                NewRow("EndTime") = New DateTime(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
            Else
                NewRow("EndTime") = New DateTime(1899, 12, 30, 22, 0, 0)
            End If

            ' An Interval of 0 means the rule gave no INTERVAL, which in a recurrence rule means
            ' every period, hence 1.
            If Interval = 0 Then
                NewRow("Interval") = 1
            Else
                NewRow("Interval") = Interval
            End If

            If evnt.Start.DateTime.HasValue = True And evnt.End.DateTime.HasValue = True Then
                ' Duration in minutes from the first occurrence, e.g. 09:00 to 10:30 gives 90. An
                ' event with only one of the two times set falls to the else branch.
                NewRow("Duration") = (evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes
            Else
                ' 960 minutes is 16 hours, the span between the 06:00 and 22:00 defaults above.
                NewRow("Duration") = 960
            End If
            If evnt.Start.DateTime.HasValue = True Then
                NewRow("DayOfMonth") = evnt.Start.DateTime.Value.Day
            Else
                ' For all-day events the date exists only as the event's date text, which the
                ' assignment converts to a Date.
                Dim tmp As Date = evnt.Start.Date
                NewRow("DayOfMonth") = tmp.Day
            End If
            Select Case RecurrenceType
                Case 3
                    'Monatlich (jeden ersten Montag im Monat etc.)
                    NewRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, True)
                    ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                    ' instance 5, and an entry without an ordinal 0.
                    NewRow("Instance") = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                Case Else
                    ' Every other recurrence type stores the weekdays without ordinal handling and
                    ' no instance number.
                    NewRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, False)
                    NewRow("Instance") = 0
            End Select

            If evnt.Start.DateTime.HasValue = True Then
                NewRow("MonthOfYear") = evnt.Start.DateTime.Value.Month
            Else
                Dim tmp As Date = evnt.Start.Date
                NewRow("MonthOfYear") = tmp.Month
            End If

            ' Comparing a Date with Nothing tests for the default value, so this means a COUNT or
            ' an UNTIL was given.
            If Count > 0 Or [Until] <> Nothing Then
                NewRow("NoEndDate") = False
            Else
                NewRow("NoEndDate") = True
            End If
            ' Occurrences is written even when it is 0, i.e. when no COUNT exists.
            NewRow("Occurrences") = Count
            ' Without UNTIL, the end date of the pattern falls back to the first occurrence's end
            ' date, reduced to the date part.
            If [Until] = Nothing Then
                If evnt.End.DateTime.HasValue = True Then
                    NewRow("PatternEndDate") = New DateTime(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                Else
                    Dim tmp As Date = evnt.End.Date
                    tmp = tmp.AddDays(-1) 'Ganztägige Termin gehen immer von 00:00 bis 23:59:59 des Folgetags
                    NewRow("PatternEndDate") = tmp
                End If
            Else
                ' An UNTIL value is stored unchanged, including any time part it carries.
                NewRow("PatternEndDate") = [Until]
            End If

            If evnt.Start.DateTime.HasValue = True Then
                NewRow("PatternStartDate") = New DateTime(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
            Else
                Dim tmp As Date = evnt.Start.Date
                NewRow("PatternStartDate") = tmp
            End If

            ' An event without a title gets an empty series text.
            NewRow("Serientext") = If(evnt.Summary, "")
            ' Together with NoEndDate above, for a non-negative Count exactly one end mode is
            ' True: Count > 0 gives EndOnOccurences even if UNTIL is also set, Count 0 with UNTIL
            ' gives EndOnDate, and neither gives NoEndDate.
            If Count > 0 Then
                NewRow("EndOnOccurences") = True
            Else
                NewRow("EndOnOccurences") = False
            End If
            NewRow("EndOnDate") = (Count = 0 And [Until] <> Nothing)
            NewRow.EndEdit()
            ' The row only becomes part of the table, and thus a candidate for INSERT, once it is
            ' added here.
            DS.Tables(0).Rows.Add(NewRow)
            Try
                MySqlAD.Update(DS.Tables(0))
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the series rows of KalID with the same mapping as Add_KalenderTermineSerie_MySQL,
    ''' except that KalID itself is left untouched. If no series row exists for KalID, the loop does
    ''' nothing and nothing is inserted.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_MySQL(RecurrenceType As Integer, KalID As Integer, evnt As [Event], Interval As Integer, Count As Integer, [Until] As Date, ByDay() As String)
        Try
            'Verbindung aufbauen
            Dim MySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConn As New MySqlConnection
            Dim MySqlCMD As New MySqlCommand
            Dim MySqlAD As New MySqlDataAdapter
            Dim DS As New DataSet

            'Datenbank öffnen und Daten auswählen
            Using MySqlConn
                MySqlConn = New MySqlConnection(MySQLConnectionString)
                MySqlConn.Open()
                MySqlCMD.Connection = MySqlConn
                ' KalID is an Integer, so its text form is placed straight into the query.
                MySqlCMD.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID

                MySqlAD.SelectCommand = MySqlCMD
                MySqlAD.Fill(DS)
                MySqlConn.Close()
            End Using

            Dim MyCommandBuilder As New MySqlCommandBuilder(MySqlAD)
            ' With OverwriteChanges the generated UPDATE matches rows by key alone, so values
            ' changed by someone else since the fill are overwritten.
            MyCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            MyCommandBuilder.RefreshSchema()

            ' Every row found for KalID receives identical values; several rows are not merged or
            ' reduced.
            For Each NewRow As DataRow In DS.Tables(0).Rows
                NewRow.BeginEdit()
                NewRow("RecurrenceType") = RecurrenceType
                If evnt.Start.DateTime.HasValue = True Then
                    NewRow("StartTime") = New DateTime(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                Else
                    NewRow("StartTime") = New DateTime(1899, 12, 30, 6, 0, 0)
                End If


                If evnt.End.DateTime.HasValue = True Then
                    NewRow("EndTime") = New DateTime(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                Else
                    NewRow("EndTime") = New DateTime(1899, 12, 30, 22, 0, 0)
                End If

                If Interval = 0 Then
                    NewRow("Interval") = 1
                Else
                    NewRow("Interval") = Interval
                End If

                If evnt.Start.DateTime.HasValue = True And evnt.End.DateTime.HasValue = True Then
                    NewRow("Duration") = (evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes
                Else
                    NewRow("Duration") = 960
                End If

                If evnt.Start.DateTime.HasValue = True Then
                    NewRow("DayOfMonth") = evnt.Start.DateTime.Value.Day
                Else
                    Dim tmp As Date = evnt.Start.Date
                    NewRow("DayOfMonth") = tmp.Day
                End If
                Select Case RecurrenceType
                    Case 3
                        'Monatlich (jeden ersten Montag im Monat etc.)
                        NewRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, True)
                        ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                        ' instance 5, and an entry without an ordinal 0.
                        NewRow("Instance") = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                    Case Else
                        NewRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, False)
                        NewRow("Instance") = 0
                End Select

                If evnt.Start.DateTime.HasValue = True Then
                    NewRow("MonthOfYear") = evnt.Start.DateTime.Value.Month
                Else
                    Dim tmp As Date = evnt.Start.Date
                    NewRow("MonthOfYear") = tmp.Month
                End If

                If Count > 0 Or [Until] <> Nothing Then
                    NewRow("NoEndDate") = False
                Else
                    NewRow("NoEndDate") = True
                End If
                NewRow("Occurrences") = Count
                If [Until] = Nothing Then
                    If evnt.End.DateTime.HasValue = True Then
                        NewRow("PatternEndDate") = New DateTime(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                    Else
                        Dim tmp As Date = evnt.End.Date
                        tmp = tmp.AddDays(-1) 'Ganztägige Termin gehen immer von 00:00 bis 23:59:59 des Folgetags
                        NewRow("PatternEndDate") = tmp
                    End If
                Else
                    NewRow("PatternEndDate") = [Until]
                End If

                If evnt.Start.DateTime.HasValue = True Then
                    NewRow("PatternStartDate") = New DateTime(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                Else
                    Dim tmp As Date = evnt.Start.Date
                    NewRow("PatternStartDate") = tmp
                End If

                ' An event without a title gets an empty series text.
                NewRow("Serientext") = If(evnt.Summary, "")
                If Count > 0 Then
                    NewRow("EndOnOccurences") = True
                Else
                    NewRow("EndOnOccurences") = False
                End If
                NewRow("EndOnDate") = (Count = 0 And [Until] <> Nothing)
                NewRow.EndEdit()
            Next
            Try
                ' One UPDATE is sent for each modified row.
                MySqlAD.Update(DS.Tables(0))
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the Google instance of a recurring event whose start and end equal the given times and
    ''' returns its Id. The series is identified through the GoogleUID stored for the local
    ''' appointment with this GUID. Returns an empty string when nothing matches or on any error.
    ''' </summary>
    Private Function GetChildGoogleUID_FromKalID_PN_MySQL(GUID As String, StartDateTime As Date, EndDateTime As Date) As String
        Try
            'Verbindung aufbauen
            Dim MySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConn As New MySqlConnection
            Dim MySqlCMD As New MySqlCommand
            Dim MySqlAD As New MySqlDataAdapter
            Dim DS As New DataSet
            Dim GoogleUID As String = String.Empty
            Dim strChildUID As String = String.Empty
            'Datenbank öffnen und ggf. Auswählen der Daten
            Using MySqlConn
                MySqlConn = New MySqlConnection(MySQLConnectionString)
                MySqlConn.Open()
                MySqlCMD.Connection = MySqlConn
                MySqlCMD.CommandText = "SELECT * FROM KalenderTermine WHERE GUID = @GUID"
                MySqlCMD.Parameters.AddWithValue("@GUID", GUID)

                MySqlAD.SelectCommand = MySqlCMD
                MySqlAD.Fill(DS)
                MySqlConn.Close()
            End Using
            ' If several rows share the GUID, the last one's GoogleUID wins; with none, GoogleUID
            ' stays empty, the instances request then fails, and the catch returns an empty
            ' string.
            If DS.Tables(0).Rows.Count <> 0 Then
                For Each drKalID As DataRow In DS.Tables(0).Rows
                    GoogleUID = drKalID("GoogleUID")
                Next
            End If

            'Aufruf des Kalenders

            Dim EvReq As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, GoogleUID)
            ' Deleted instances are included so an occurrence removed in Google can still be
            ' matched.
            EvReq.ShowDeleted = True
            ' Only the first result page is read, so at most 2500 instances are compared.
            EvReq.MaxResults = 2500
            ' Instances that ended before three days ago are not requested, so older occurrences
            ' never match.
            EvReq.TimeMin = Now.AddDays(-3)

            Dim evts As Google.Apis.Calendar.v3.Data.Events = EvReq.Execute()


            Dim lst As List(Of [Event]) = evts.Items
            'Mit diesem Befehl erscheint kein veränderter Termin mehr bei einer wiederkehrenden Serie
            For Each evnt As [Event] In lst
                'Hier vergleichen, ob ein Termin an diesem Tag entspricht...

                If evnt.Start.DateTime = StartDateTime And evnt.End.DateTime = EndDateTime Then
                    ' Reached only when both nullable comparisons yield True; an all-day instance
                    ' without DateTime compares to Nothing, which the If treats as False. A later
                    ' match overwrites an earlier one.
                    strChildUID = evnt.Id
                End If
            Next
            Return strChildUID
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Links employee MitNr to appointment KalID in KalenderTermineMitarbeiter, inserting the pair
    ''' only when the select finds no such link, so repeated calls do not create duplicates.
    ''' </summary>
    Private Function Add_KalenderTermineMitarbeiter_MySQL(MitNr As Long, KalID As Long) As Boolean
        Try
            Dim mySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            Dim mySQLConn As New MySqlConnection(mySQLConnectionString)
            Dim mySQLADP As New MySqlDataAdapter
            Dim mySQLDT As New DataTable
            Using mySQLConn
                Using mySQLCMD As New MySqlCommand("SELECT KalID, MitarbeiterNr FROM KalenderTermineMitarbeiter WHERE KalID = @KalID AND MitarbeiterNr = @MitarbeiterNr ", mySQLConn)
                    mySQLCMD.Parameters.AddWithValue("@KalID", KalID)
                    mySQLCMD.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                    Try
                        mySQLConn.Open()
                        mySQLADP.SelectCommand = mySQLCMD
                        mySQLADP.Fill(mySQLDT)
                        mySQLConn.Close()
                    Catch ex As Exception
                        ' A failed select is logged, and the empty table below then leads to an
                        ' insert attempt anyway.
                        If mySQLConn.State <> ConnectionState.Closed Then mySQLConn.Close()
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                End Using
                Dim strMySQLSQL As String = ""
                If mySQLDT.Rows.Count = 0 Then

                    strMySQLSQL = "INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) VALUES (@KalID, @MitarbeiterNr) "

                    Using mySQLCMD As New MySqlCommand(strMySQLSQL, mySQLConn)
                        mySQLCMD.Parameters.AddWithValue("@KalID", KalID)
                        mySQLCMD.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                        Try
                            mySQLConn.Open()
                            ' The INSERT is run through ExecuteScalar; its result is not used.
                            mySQLCMD.ExecuteScalar()
                            mySQLConn.Close()
                        Catch ex As Exception
                            If mySQLConn.State <> ConnectionState.Closed Then mySQLConn.Close()
                            WriteErrorLog(ex.Message & " " & ex.StackTrace)
                        End Try
                    End Using
                Else

                End If

            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Removes the link between MitNr and KalID and returns True when at least one row was deleted.
    ''' After an exception the function falls through and returns the default False.
    ''' </summary>
    Private Function DEL_KalenderTermineMitarbeiter_MySQL(MitNr As Long, KalID As Long) As Boolean
        Try
            Dim mySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            Dim mySQLConn As New MySqlConnection(mySQLConnectionString)
            Dim mySQLADP As New MySqlDataAdapter
            Dim mySQLDT As New DataTable
            ' Both values are Long, so their numeric text is written into the statement.
            Dim mySQLSQL As String = "DELETE FROM kalenderterminemitarbeiter WHERE KalID = " & KalID & " AND MitarbeiterNr = " & MitNr
            Using mySQLConn
                mySQLConn = New MySqlConnection(mySQLConnectionString)
                mySQLConn.Open()
                Dim cmd As MySqlCommand = New MySqlCommand(mySQLSQL, mySQLConn)
                Dim i As Integer = cmd.ExecuteNonQuery()
                mySQLConn.Close()
                If i > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the employee number whose GoogleCalEmail equals Email. Yields 0 when no row matches,
    ''' when every matching Nr is null, when the number cannot be parsed, or on any error.
    ''' </summary>
    Private Function GetMitarbeiterNrFromEmail_MySQL(Email As String) As Long
        Try
            'Verbindung aufbauen
            Dim MySQLConnectionString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConn As New MySqlConnection
            Dim MySqlCMD As New MySqlCommand
            Dim MySqlAD As New MySqlDataAdapter
            Dim DS As New DataSet

            'Datenbank öffnen und ggf. Auswählen der Daten
            Using MySqlConn
                MySqlConn = New MySqlConnection(MySQLConnectionString)
                MySqlConn.Open()
                MySqlCMD.Connection = MySqlConn
                MySqlCMD.CommandText = "SELECT Nr, GoogleCalEmail FROM Mitarb WHERE GoogleCalEmail = @Email"
                MySqlCMD.Parameters.AddWithValue("@Email", Email)

                MySqlAD.SelectCommand = MySqlCMD
                MySqlAD.Fill(DS)
                MySqlConn.Close()
            End Using

            If DS.Tables(0).Rows.Count > 0 Then
                ' The first row with a non-null Nr decides; later rows are not looked at.
                For Each dr As DataRow In DS.Tables(0).Rows
                    If IsDBNull(dr("Nr")) = False Then
                        Dim MitarbeiterNr As Long = 0
                        Long.TryParse(dr("Nr").ToString, MitarbeiterNr)
                        Return MitarbeiterNr
                    End If
                Next
            Else
                Return 0 'Kein Mitarbeiter gefunden
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return 0
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Writes a refresh token into the Access employee table for employee MitNr. An error during
    ''' the update is shown and logged but the function still returns True. Only failures outside
    ''' the update, such as opening the database, return False.
    ''' </summary>
    Private Function SetRefreshToken_Access(MitNr As Integer, _RefreshToken As String) As Boolean
        Dim ACCESSCONN As OleDbConnection = Nothing
        Try
            Dim ACCESSDS As New DataSet
            Dim ACCESSConnectionString As String

            ACCESSConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            ACCESSCONN = New OleDbConnection(ACCESSConnectionString)
            ACCESSCONN.Open()
            Dim oleDBSelectCMD As New OleDbCommand
            Dim oleDBADP As New OleDbDataAdapter
            oleDBSelectCMD.Connection = ACCESSCONN
            oleDBSelectCMD.CommandText = "Select Nr, GoogleCalReToken From Mitarb where Nr = " & MitNr
            oleDBADP.SelectCommand = oleDBSelectCMD
            ' Loading the primary key with the data lets OleDbCommandBuilder generate the UPDATE
            ' used below.
            oleDBADP.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oleDBADP.Fill(ACCESSDS)
            If ACCESSDS.Tables(0).Rows.Count > 0 Then
                ' Msg is a shared status text that reports progress while the token is saved.
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                For Each ACCESSDR As DataRow In ACCESSDS.Tables(0).Rows
                    ACCESSDR.BeginEdit()
                    ACCESSDR("GoogleCalReToken") = _RefreshToken
                    ACCESSDR.EndEdit()
                    Dim ACCESSCMDBLD As New OleDbCommandBuilder(oleDBADP)
                    Try
                        ' Update writes all changed rows of the table, not only the current one.
                        oleDBADP.Update(ACCESSDS.Tables(0))
                        Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    Catch ex As Exception
                        MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If
            ACCESSCONN.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the synchronisation for every employee in the Access table with a non-empty refresh
    ''' token. Per employee it loads the token, calendar e-mail and number into shared fields,
    ''' blocks until credentials are obtained, and syncs only if credentials arrived.
    ''' </summary>
    Private Sub GetRefreshToken_Access()
        Dim ACCESSCONN As OleDbConnection = Nothing
        Try
            Dim ACCESSDS As New DataSet
            Dim ACCESSConnectionString As String

            ACCESSConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            ACCESSCONN = New OleDbConnection(ACCESSConnectionString)
            ACCESSCONN.Open()
            Dim oleDBSelectCMD As New OleDbCommand
            Dim oleDBADP As New OleDbDataAdapter
            oleDBSelectCMD.Connection = ACCESSCONN
            oleDBSelectCMD.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            oleDBADP.SelectCommand = oleDBSelectCMD
            oleDBADP.Fill(ACCESSDS)
            If ACCESSDS.Tables(0).Rows.Count > 0 Then
                For Each ACCESSDR As DataRow In ACCESSDS.Tables(0).Rows
                    ' These shared fields carry the current employee into GetGredentials and the
                    ' sync methods, so they must be set before those calls.
                    RefreshToken = ACCESSDR("GoogleCalReToken").ToString
                    Cal_ID = ACCESSDR("GoogleCalEmail").ToString
                    MitNr = ACCESSDR("Nr")
                    scopes.Add(CalendarService.Scope.Calendar)
                    ' Reset so that a failed credential fetch leaves Nothing and the employee is
                    ' skipped, instead of reusing the previous employee's credentials.
                    OAUth2Credential = Nothing
                    ' Wait blocks until the asynchronous credential request finishes, so the check
                    ' below sees its result.
                    GetGredentials().Wait()
                    If OAUth2Credential Is Nothing = False Then 'Wenn Berechtigungen vorliegen, fortfahren (noch nicht ganz sicher)
                        'Prüfen ob Termine aus Google übernommen werden müssen -  Die Zeiten sind vorerst vollkommen willkürlich gewählt. 
                        Dim CalenderLastSyncTimestamp As Date = Now
                        ' Import runs with the current time as sync stamp and a deletion stamp one
                        ' day back.
                        Dim CalenderLastDelTimestamp As Date = Now.AddDays(-1)
                        Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        ' Import from Google runs first, before any local appointments are sent to
                        ' the account.
                        GetEvents_Access(MitNr, Cal_ID, CalenderLastSyncTimestamp, CalenderLastDelTimestamp)
                        'Termine ins Google-Konto übertragen
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_Access(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                        ' skipGoogleAccount is read again before each of the three steps, so a
                        ' change to it during an earlier step takes effect immediately.
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_Access(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_Access(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                    End If
                Next
            End If
            ' The Access connection stays open during the whole loop and is closed only after
            ' every employee has been processed.
            ACCESSCONN.Close()
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

End Class
