Imports System.IO
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Google.Apis.Util
Imports System.Threading
Imports Google.Apis.Util.Store
Imports MySql.Data.MySqlClient
Imports Google.Apis.Requests
Imports Google.Apis.Auth.OAuth2.Flows
Imports System.Globalization

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the INTERVAL, COUNT, UNTIL and BYDAY parts of the event's RRULE line, then picks a
    ''' series type from FREQ and hands everything to the MySQL writer, the Access writer, or both
    ''' when both flags are set. As traced: DAILY gives 0, WEEKLY gives 1, MONTHLY gives 3 with
    ''' BYDAY or 2 without, YEARLY gives 5. For "RRULE:FREQ=WEEKLY;INTERVAL=2;BYDAY=MO,WE" it calls
    ''' type 1 with Interval 2, Count 0, no until date, and BYDAY {"MO","WE"}.
    ''' </summary>
    Private Sub Google2PN_AddRecurrence(ByVal KalID As Integer, ByVal evnt As Google.Apis.Calendar.v3.Data.Event)
        Dim BYDAY() As String = {}
        Dim Interval As Integer
        Dim Count As Integer
        Dim idx As Integer
        Dim dtUntil As DateTime
        Try
            ' Parts that are absent leave Interval and Count at 0 and dtUntil at
            ' DateTime.MinValue. The string results are converted to Integer implicitly, so a
            ' value that is not numeric throws and ends in the Catch below.
            idx = Recurrence_HasValue(evnt.Recurrence, "INTERVAL")
            If idx > -1 Then Interval = Recurrence_GetValue(evnt.Recurrence, idx)
            idx = Recurrence_HasValue(evnt.Recurrence, "COUNT")
            If idx > -1 Then Count = Recurrence_GetValue(evnt.Recurrence, idx)
            idx = Recurrence_HasValue(evnt.Recurrence, "UNTIL")
            ' Only the first eight characters, the date part of an UNTIL value, are parsed, so any
            ' time and "Z" after them are dropped. A failed parse leaves dtUntil at
            ' DateTime.MinValue.
            If idx > -1 Then DateTime.TryParseExact(Recurrence_GetValue(evnt.Recurrence, idx).Substring(0, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, dtUntil)
            idx = Recurrence_HasValue(evnt.Recurrence, "BYDAY")
            If idx > -1 Then BYDAY = Recurrence_GetValue(evnt.Recurrence, idx).Split({","}, StringSplitOptions.RemoveEmptyEntries)

            ' The FREQ tests include the "RRULE:" prefix because Recurrence_HasValue compares
            ' against the first ';' part, which still carries that prefix. A rule whose FREQ is
            ' not the first part therefore matches none of these blocks, and nothing is written.
            ' Only one block can match, because the first part holds a single FREQ.
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=DAILY") > -1 Then
                If MySqlDB = True Then Add_KalenderTermineSerie_MySQL(0, KalID, evnt, Interval, Count, dtUntil, Nothing)
                If AccessDB = True Then Add_KalenderTermineSerie_Access_DAO(0, KalID, evnt, Interval, Count, dtUntil, Nothing)
            End If
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=WEEKLY") > -1 Then
                If MySqlDB = True Then Add_KalenderTermineSerie_MySQL(1, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                If AccessDB = True Then Add_KalenderTermineSerie_Access_DAO(1, KalID, evnt, Interval, Count, dtUntil, BYDAY)
            End If
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=MONTHLY") > -1 Then
                ' Monthly rules with BYDAY (for example "2TU") go as type 3, and date-based
                ' monthly rules go as type 2. BYDAY keeps any instance prefixes here;
                ' ConvertByDayToDayOfWeekMask with WithInstance can strip them.
                If BYDAY.Length > 0 Then
                    If MySqlDB = True Then Add_KalenderTermineSerie_MySQL(3, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                    If AccessDB = True Then Add_KalenderTermineSerie_Access_DAO(3, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                Else
                    If MySqlDB = True Then Add_KalenderTermineSerie_MySQL(2, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                    If AccessDB = True Then Add_KalenderTermineSerie_Access_DAO(2, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                End If
            End If
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=YEARLY") > -1 Then
                If MySqlDB = True Then Add_KalenderTermineSerie_MySQL(5, KalID, evnt, Interval, Count, dtUntil, BYDAY)
                If AccessDB = True Then Add_KalenderTermineSerie_Access_DAO(5, KalID, evnt, Interval, Count, dtUntil, BYDAY)
            End If
        Catch ex As Exception
            ' Any error is only printed to the debug output, so no series is stored for this event
            ' and the caller is not told.
            Debug.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. In sync mode it loads every stored refresh token and synchronises
    ''' each account. In token mode it only runs the interactive sign-in. Wait blocks this thread
    ''' until the credential task ends. Msg is a plain field that Timer1_Tick copies to the label,
    ''' because the worker must not touch controls.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        If justSaveRefreshToken = False Then
            If AccessDB = True Then GetRefreshToken_Access()
            If MySqlDB = True Then GetRefreshToken_MySQL()
        Else
            Msg = "Bitte melden Sie sich bei Google an und akzeptieren Sie bitte anschließend den Zugriff des Programms auf ihr Google-Konto"
            GetGredentials().Wait()
        End If
    End Sub

    ''' <summary>
    ''' Raised on the UI thread once DoWork returns. Only sync mode writes the collected rows and
    ''' closes the form, so in token mode the form stays open. If getTempDirectory failed and
    ''' returned "", the path becomes "\GoogleSync_Output.xml" at the root of the current drive.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If justSaveRefreshToken = False Then
            If dtOutput.Rows.Count > 0 Then
                dtOutput.WriteXml(getTempDirectory() + "\GoogleSync_Output.xml")
            End If
            Me.Close()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Polling Msg here is the only way worker progress reaches the screen. The label is
        ' recentred because its width changes with the text.
        lblProgressBar.Text = Msg
        lblProgressBar.Left = (Me.Width - lblProgressBar.Width) / 2
    End Sub

    ''' <summary>
    ''' Must run before AddRow_OutputTable, which writes to the "ID" and "MitarbeiterNr" columns. ID
    ''' is the primary key, so a second row with the same ID throws ConstraintException, which
    ''' AddRow_OutputTable shows and logs.
    ''' </summary>
    Private Sub CreateOutputTable()
        Dim ID As New DataColumn("ID")
        ID.DataType = GetType(Integer)
        ID.AutoIncrement = True
        Dim MitNr As New DataColumn("MitarbeiterNr")
        MitNr.DataType = GetType(Integer)

        dtOutput.Columns.Add(ID)
        dtOutput.Columns.Add(MitNr)

        ' Make the ID column the primary key column.
        dtOutput.Constraints.Add("Key1", ID, True)
    End Sub

    ''' <summary>
    ''' The caller supplies ID explicitly, and that value overrides AutoIncrement.
    ''' </summary>
    Private Sub AddRow_OutputTable(ByVal ID As Integer, ByVal MitNr As Integer)
        Try
            Dim row As DataRow
            row = dtOutput.NewRow
            row.Item("ID") = ID
            row.Item("MitarbeiterNr") = MitNr
            dtOutput.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Scans every subkey of the machine-wide Uninstall key and returns True on the first
    ''' DisplayName that contains ProgramName, ignoring case. "Office" would match any product whose
    ''' display name contains that word. An empty name returns False without reading the registry.
    ''' </summary>
    Private Function IsInstalled(ByVal ProgramName As String) As Boolean
        Dim value
        If ProgramName <> "" Then
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim keyStr As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            regKey = Microsoft.Win32.Registry.LocalMachine
            Dim regKey2 As Microsoft.Win32.RegistryKey
            regKey2 = Microsoft.Win32.Registry.LocalMachine
            For Each Key As String In regKey.OpenSubKey(keyStr).GetSubKeyNames
                ' Subkeys without a DisplayName return Nothing and are skipped.
                value = regKey2.OpenSubKey(keyStr & "\" & Key).GetValue("DisplayName")
                If Not value Is Nothing Then
                    If value.ToString.ToLower.Contains(ProgramName.ToLower) = True Then
                        Return True
                    End If
                End If
            Next Key
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends a timestamped entry and a separator line to Error.txt in the startup folder. Every
    ''' exception is swallowed, so logging can never raise an error in the code that reports one.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal ErrorMessage As String)
        Try
            Dim LogFilePath As String = Application.StartupPath + "\Error.txt"
            If LogFilePath <> "" Then
                'Datei kann nicht größer als 2 MB werden
                Dim oDatei As New FileInfo(LogFilePath)
                If oDatei.Exists Then
                    ' 2097152 bytes is 2 × 1024 × 1024, the 2 MB limit. Above it the file is
                    ' renamed with the short date appended, and a new Error.txt is started below.
                    If oDatei.Length > 2097152 Then
                        Dim sArchivFile As String = LogFilePath & "_" & Now.ToShortDateString
                        oDatei.MoveTo(sArchivFile)
                    End If
                End If
                Dim logStream As New FileStream(LogFilePath, FileMode.OpenOrCreate, FileAccess.Write)
                Dim log As New StreamWriter(logStream)
                ' OpenOrCreate does not truncate and starts writing at position 0, so this seek is
                ' what makes the write append instead of overwriting earlier entries.
                log.BaseStream.Seek(0, SeekOrigin.[End])
                log.WriteLine()
                log.Write(Now)
                log.Write(" " & ErrorMessage & vbNewLine & "---------------------------------------------------------------------------------------------------------------------------------")
                log.Close()
                logStream.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when Mask and i share any set bit. Both are passed ByRef, and the result is an untyped
    ''' Object that callers compare with True.
    ''' </summary>
    Private Function Flag(ByRef Mask As Integer, ByRef i As Integer)
        Return ((Mask And i) <> 0)
    End Function

    ''' <summary>
    ''' Bit values run from 1 = SU, 2 = MO up to 64 = SA, and the loop tests 1, 2, 4 … 64 in that
    ''' order, so Sunday is listed first. Mask 42 (2 + 8 + 32) gives "MO,WE,FR". Mask 0 gives an
    ''' empty string, and bits above 64 are ignored.
    ''' </summary>
    Private Function ConvertDayOfWeekMaskToByDAY(ByVal DayOfWeekMask As Integer) As String
        Dim Result As String
        Result = String.Empty
        Dim i As Integer = 1
        Do While i <= 64
            If Flag(DayOfWeekMask, i) = True Then
                If Result <> "" Then Result = Result + ","
                Select Case i
                    Case 2
                        Result = Result + "MO"
                    Case 4
                        Result = Result + "TU"
                    Case 8
                        Result = Result + "WE"
                    Case 16
                        Result = Result + "TH"
                    Case 32
                        Result = Result + "FR"
                    Case 64
                        Result = Result + "SA"
                    Case 1
                        Result = Result + "SU"
                End Select
            End If
            i = i * 2
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' This is the inverse of ConvertDayOfWeekMaskToByDAY and uses the same bit values. Matching is
    ''' exact and case-sensitive, so unknown entries add nothing, and Nothing or an empty array
    ''' gives 0. Repeated days are added again: {"MO","MO"} gives 4, the value for TU.
    ''' </summary>
    Private Function ConvertByDayToDayOfWeekMask(ByVal ByDay() As String, Optional ByVal WithInstance As Boolean = False) As Integer
        Dim Result As Integer = 0
        Dim DayOfWeek As String = String.Empty
        If ByDay Is Nothing = False Then
            For i = 0 To ByDay.Length - 1
                ' Wenn Eintrag 1MO oder 1WE .... dann werden die Zahlen entfernt
                If WithInstance = True Then
                    ' Removing every digit and "-" turns "-1FR" into "FR" (32) and "2TU" into "TU"
                    ' (4). Without WithInstance, such entries match no case and add 0.
                    DayOfWeek = ByDay(i).ToString
                    DayOfWeek = DayOfWeek.Replace("1", "")
                    DayOfWeek = DayOfWeek.Replace("2", "")
                    DayOfWeek = DayOfWeek.Replace("3", "")
                    DayOfWeek = DayOfWeek.Replace("4", "")
                    DayOfWeek = DayOfWeek.Replace("5", "")
                    DayOfWeek = DayOfWeek.Replace("6", "")
                    DayOfWeek = DayOfWeek.Replace("7", "")
                    DayOfWeek = DayOfWeek.Replace("8", "")
                    DayOfWeek = DayOfWeek.Replace("9", "")
                    DayOfWeek = DayOfWeek.Replace("0", "")
                    DayOfWeek = DayOfWeek.Replace("-", "")
                Else
                    DayOfWeek = ByDay(i).ToString
                End If
                Select Case DayOfWeek
                    Case "MO"
                        Result = Result + 2
                    Case "TU"
                        Result = Result + 4
                    Case "WE"
                        Result = Result + 8
                    Case "TH"
                        Result = Result + 16
                    Case "FR"
                        Result = Result + 32
                    Case "SA"
                        Result = Result + 64
                    Case "SU"
                        Result = Result + 1
                End Select
            Next
        End If
        Return Result
    End Function

    Private Function Recurrence_HasValue(ByVal Arr As List(Of String), ByVal Key As String) As Integer
        Try
            ' Takes the first line beginning with "RRULE", splits it on ';', and returns the index
            ' of the first part that starts with Key. For "RRULE:FREQ=WEEKLY;COUNT=5" the key
            ' "COUNT" gives 1. The match is by prefix only.
            Dim Values() As String = Arr.Find(Function(line) line.StartsWith("RRULE")).ToString.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To Values.Length - 1
                If Values(i).ToString.StartsWith(Key) = True Then
                    Return i
                End If
            Next i
        Catch ex As Exception
            ' A missing RRULE line makes Find return Nothing, and the ToString call then throws.
            ' That error, or a Nothing list, ends here and yields -1, which callers read as "not
            ' present".
            Debug.Print(ex.Message)
        End Try
        Return -1
    End Function

    Private Function Recurrence_GetValue(ByVal Arr As List(Of String), ByVal index As Integer) As String
        ' The index must come from Recurrence_HasValue on the same list, because this split
        ' repeats that one and nothing here catches errors. Everything after the first '=' is
        ' returned. A part without '=' gives IndexOf -1, so the whole part is returned.
        Dim Values() As String = Arr.Find(Function(line) line.StartsWith("RRULE")).ToString.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
        Return Values(index).ToString.Substring(Values(index).ToString.IndexOf("=") + 1)
    End Function

    ''' <summary>
    ''' Goes two levels above the startup folder and adds "\Temp". A startup folder X\A\B gives
    ''' X\Temp. The folder is not created here. A missing parent throws and gives "".
    ''' </summary>
    Private Function getTempDirectory() As String
        Dim TempDir As String
        Try
            Dim oAppDir As New DirectoryInfo(Application.StartupPath)
            Dim oHandwerkDir As New DirectoryInfo(oAppDir.Parent.FullName)
            Dim oHandwerkerQDir As New DirectoryInfo(oHandwerkDir.Parent.FullName)
            TempDir = oHandwerkerQDir.ToString & "\Temp"
        Catch ex As Exception
            TempDir = ""
        End Try
        Return TempDir
    End Function

    ''' <summary>
    ''' Returns the parent of the startup folder, or "" if there is none.
    ''' </summary>
    Private Function getHandwerkDirectory() As String
        Dim HandwerkerQDir As String
        Try
            Dim oAppDir As New DirectoryInfo(Application.StartupPath)
            Dim oHandwerkDir As New DirectoryInfo(oAppDir.Parent.FullName)
            HandwerkerQDir = oHandwerkDir.ToString
        Catch ex As Exception
            HandwerkerQDir = ""
        End Try
        Return HandwerkerQDir
    End Function

    Private Sub ExitTimer_Tick(sender As Object, e As EventArgs) Handles ExitTimer.Tick
        ' The timer is stopped first so that another tick cannot call Close again while the form
        ' is closing.
        ExitTimer.Stop()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Stores the refresh token for one employee, but only if a mitarb row with that Nr exists. It
    ''' returns True once the UPDATE succeeds. When no row is found, no Return is reached, and the
    ''' function yields the Boolean default, False.
    ''' </summary>
    Private Function SetRefreshToken_MySQL(ByVal MitNr As Integer, ByVal _RefreshToken As String) As Boolean
        Dim MySQL_Conn As MySqlConnection = Nothing
        Dim MySQL_Command As MySqlCommand
        Dim MySQL_DataAdapter As MySqlDataAdapter
        Dim MySQL_DataSet As DataSet
        Dim MysqlConString As String

        Try
            MySQL_DataSet = New DataSet
            ' The connection string is built from the form's MySQL fields. Both queries below use
            ' parameters, so the token text is not spliced into the SQL.
            MysqlConString = "server=" + MySqlServer + ";uid=" + MySqlUser + ";pwd=" + MySqlPW + ";database=" + MySqlAdressen + ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            MySQL_Conn = New MySqlConnection(MysqlConString)
            MySQL_Conn.Open()
            MySQL_Command = New MySqlCommand()
            MySQL_DataAdapter = New MySqlDataAdapter()
            MySQL_Command.Connection = MySQL_Conn
            MySQL_Command.CommandText = "Select Nr,GoogleCalReToken From mitarb where Nr = @MitNr"
            MySQL_DataAdapter.SelectCommand = MySQL_Command
            MySQL_DataAdapter.SelectCommand.Parameters.Add("@MitNr", MySqlDbType.Int32).Value = MitNr
            MySQL_DataAdapter.Fill(MySQL_DataSet)

            ' Wenn MitNr gefunden wurde kann der Token eingetragen werden
            If MySQL_DataSet.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                Dim myCmd As New MySqlCommand
                myCmd.Connection = MySQL_Conn
                myCmd.CommandText = "UPDATE mitarb SET GoogleCalReToken = @GoogleCalReToken WHERE Nr = @MitNr"
                myCmd.Parameters.AddWithValue("@GoogleCalReToken", _RefreshToken)
                myCmd.Parameters.AddWithValue("@MitNr", MitNr)

                Try
                    myCmd.ExecuteNonQuery()
                    MySQL_Conn.Close()
                    Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    Return True
                Catch ex As Exception
                    MySQL_Conn.Close()
                    MessageBox.Show(ex.Message & vbNewLine & ex.StackTrace)
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    Return False
                End Try
            End If
        Catch ee As Exception
            MsgBox(ee.Message & vbNewLine & ee.StackTrace)
            WriteErrorLog(ee.Message & "_" & ee.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every employee with a non-empty GoogleCalReToken. For each one it fills the shared
    ''' fields RefreshToken, Cal_ID and MitNr that GetGredentials and the sync methods read, then
    ''' runs the sync steps in the order shown. They are skipped when no credential was obtained.
    ''' The last three steps are also skipped when skipGoogleAccount is set.
    ''' </summary>
    Private Sub GetRefreshToken_MySQL()
        Dim MySQL_Conn As MySqlConnection = Nothing
        Dim MySQL_Command As MySqlCommand
        Dim MySQL_DataAdapter As MySqlDataAdapter
        Dim MySQL_DataSet As DataSet
        Dim MysqlConString As String

        Try
            MySQL_DataSet = New DataSet
            MysqlConString = "server=" + MySqlServer + ";uid=" + MySqlUser + ";pwd=" + MySqlPW + ";database=" + MySqlAdressen + ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            MySQL_Conn = New MySqlConnection(MysqlConString)
            MySQL_Conn.Open()
            MySQL_Command = New MySqlCommand()
            MySQL_DataAdapter = New MySqlDataAdapter()
            MySQL_Command.Connection = MySQL_Conn
            MySQL_Command.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            MySQL_DataAdapter.SelectCommand = MySQL_Command
            MySQL_DataAdapter.Fill(MySQL_DataSet)
            If MySQL_DataSet.Tables(0).Rows.Count > 0 Then
                For Each dR As DataRow In MySQL_DataSet.Tables(0).Rows
                    RefreshToken = dR("GoogleCalReToken").ToString
                    Cal_ID = dR("GoogleCalEmail").ToString
                    MitNr = dR("Nr")
                    scopes.Add(CalendarService.Scope.Calendar)
                    ' The credential is cleared so that a failed sign-in for this employee cannot
                    ' reuse the previous employee's credential in the check below.
                    OAUth2Credential = Nothing
                    GetGredentials().Wait()                     'Refreshtoken wird intern abgerufen und aktualisiert
                    If OAUth2Credential Is Nothing = False Then
                        Dim curDate As DateTime = Now
                        ' DaysBefore is one day before curDate, and both are passed to
                        ' GetEvents_MySql.
                        Dim DaysBefore As DateTime = Now.AddDays(-1)
                        Msg = "Mitarbeiter: " + MitNr.ToString + " mit dem Konto: " + Cal_ID + " wird synchronisiert"
                        GetEvents_MySql(MitNr, Cal_ID, curDate, DaysBefore)             'Events ins PN-Calendar auslesen
                        If skipGoogleAccount = False Then AddEventFromPN_Calendar_MySql(MitNr, Cal_ID, curDate)         'Events zur Sicherheit auch im PN-Calendar speichern
                        If skipGoogleAccount = False Then DeleteEventFromPN_Calendar_MySql(MitNr, Cal_ID, curDate)      'Events im PN-Calendar löschen, die es in Google nicht mehr gibt
                        If skipGoogleAccount = False Then DeleteLonleyPN_Calendar_MySQL(MitNr, Cal_ID, curDate)
                    End If
                Next
            End If
            MySQL_Conn.Close()
        Catch ee As Exception
            MsgBox(ee.Message & vbNewLine & ee.StackTrace)
            WriteErrorLog(ee.Message & "_" & ee.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds "SELECT Field FROM Table WHERE Filter" by plain concatenation, so callers must pass
    ''' valid SQL fragments with their own quoting. It returns the first row's value as a string, or
    ''' "" when there are no rows or any error occurs. Errors are logged, not shown.
    ''' </summary>
    Private Function GetValueFromTable_MySQL(ByVal Table As String, ByVal Field As String, ByVal Filter As String, ByVal MySQL_DB As String) As String
        Dim RValue As String
        Dim MySQL_Conn_String As String
        Dim myConnection As MySqlConnection
        Dim mySQL_Field As String
        Try
            MySQL_Conn_String = "server=" + MySqlServer + ";user=" + MySqlUser + ";pwd=" + MySqlPW + ";database=" + MySQL_DB + ";"
            myConnection = New MySqlConnection(MySQL_Conn_String)
            Dim myDataTable As New DataTable()
            Dim Select_Str = "SELECT " + Field + " FROM " + Table + " WHERE " + Filter
            Using myConnection
                Using myCommand As New MySqlCommand(Select_Str, myConnection)
                    Try
                        myConnection.Open()
                        Dim mySQL_DA As New MySqlDataAdapter(myCommand)
                        mySQL_DA.Fill(myDataTable)
                        mySQL_DA.Dispose()
                        myConnection.Close()
                        myConnection.Dispose()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message + " " + ex.StackTrace)
                        Return ""
                    End Try
                End Using
            End Using
            If myDataTable.Rows.Count > 0 Then
                For Each dr As DataRow In myDataTable.Rows
                    ' Backticks are stripped from the field so the quoted column name in the query
                    ' matches the DataTable column: "`Name`" becomes "Name". Field must therefore
                    ' name a single column.
                    mySQL_Field = Field.Replace("`", "")
                    RValue = dr(mySQL_Field).ToString
                    ' Only the first row is read. The loop returns on its first pass.
                    Return RValue
                Next
            Else
                Return ""
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message + " " + ex.StackTrace)
            Return ""
        End Try
    End Function

End Class
