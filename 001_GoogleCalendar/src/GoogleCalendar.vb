' Synchronises appointments between a local address database, either Access or MySQL as chosen
' from an ini file, and Google Calendar. It can also run in a second mode that only obtains a
' user's OAuth refresh token and stores it. Load reads the settings, makes sure the matching data
' provider is installed, parses the command line and then starts Timer1 and BackgroundWorker1. The
' worker does all database and API work, while Timer1 copies the shared Msg text into the status
' label. Event creation, deletion and recurrence translation each go through backend-specific
' routines picked by the AccessDB and MySqlDB flags. Normal mode ends by writing dtOutput to XML
' and closing the form; in token mode, WatcherOnCreated moves the token into the database and ends
' the process.
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Globalization
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Services
Imports Newtonsoft.Json
Imports Microsoft.Win32

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Google Calendar client used by AddEvents and DeleteEvents; it must be set before either
    ''' runs, because both build their requests from it directly.
    ''' </summary>
    Dim service As CalendarService                                    ' CalendarService
    Dim OAUth2Credential As Google.Apis.Auth.OAuth2.UserCredential = Nothing
    ''' <summary>
    ''' Mode switch: True when any command-line argument follows the executable path; the run then
    ''' only signs in and stores the refresh token instead of syncing.
    ''' </summary>
    Dim justSaveRefreshToken As Boolean = False ' False ist für den normalen Anwendungsfall

    ''' <summary>
    ''' Load sets exactly one of the two backend flags: MySQL when it is enabled in the ini with an
    ''' address catalog, Access otherwise. Every database call in this class is chosen by testing
    ''' these flags.
    ''' </summary>
    Dim AccessDB As Boolean = False
    Dim MySqlDB As Boolean = False
    ''' <summary>
    ''' After Load this holds the full path of Adressen.mdb, while AccessData keeps the bare data
    ''' directory read from the ini.
    ''' </summary>
    Dim AccessDatenpfad As String = String.Empty                      ' Pfad der Access-Datenbank
    Dim AccessData As String = String.Empty
    Dim MySqlServer As String = String.Empty
    Dim MySqlPort As String = String.Empty
    Dim MySqlUser As String = String.Empty
    Dim MySqlPW As String = String.Empty
    Dim MySqlAdressen As String = String.Empty
    Dim RefreshToken As String = String.Empty
    ''' <summary>
    ''' Collects ID and employee-number pairs through AddRow_OutputTable. When the worker finishes
    ''' with at least one row, the table is written to GoogleSync_Output.xml in the temp directory.
    ''' </summary>
    Dim dtOutput As New DataTable("Calendar_DeletedItems")
    Dim scopes As IList(Of String) = New List(Of String) ' oder String()
    Dim MitNr As Integer
    Dim Cal_ID As String = String.Empty
    ''' <summary>
    ''' Status text written from the background thread and copied to lblProgressBar by Timer1, so
    ''' the worker never touches controls itself.
    ''' </summary>
    Dim Msg As String = String.Empty
    Dim MonthsToSync As Integer = 12
    ''' <summary>
    ''' Set by AddEvents when the token exchange fails for the current account.
    ''' </summary>
    Dim skipGoogleAccount As Boolean = False

    Private Property folder As Object

    Private components As System.ComponentModel.IContainer

    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ExitTimer As System.Windows.Forms.Timer
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents lblProgressBar As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Close must run on the UI thread. When this is called from another thread, it re-enters
    ''' itself through Invoke, and the second pass closes the form.
    ''' </summary>
    Private Sub CloseMe()

        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf CloseMe))
            Return
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Finishes token mode. It reads the token file stored under the application-data folder for
    ''' Cal_ID, saves its refresh_token for employee MitNr in the active database, deletes the file
    ''' and terminates the process. r stays False when not in token mode, when the file is missing
    ''' or when the save fails, and that leads to the failure message.
    ''' </summary>
    Private Sub WatcherOnCreated()

        Dim r As Boolean

        If justSaveRefreshToken = True Then

            Dim fInfo As New FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth\Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Cal_ID)

            If fInfo.Exists Then

                Dim r2 As TextReader = New StreamReader(fInfo.FullName)
                Dim reader As New JsonTextReader(r2)

                ' Only refresh_token is taken from the parsed response.
                Dim Token As Token = JsonConvert.DeserializeObject(Of Token)(r2.ReadToEnd)

                If AccessDB Then r = SetRefreshToken_Access(MitNr, Token.refresh_token)
                If MySqlDB Then r = SetRefreshToken_MySQL(MitNr, Token.refresh_token)

                r2.Close()
                ' Deleting the file after the save leaves the refresh token stored only in the
                ' database.
                fInfo.Delete()

            End If

        End If

        If (r = True) Then
            MsgBox("Ihr Google-Token wurde erfolgreich auf ihrem PC heruntergeladen und abgespeichert", vbInformation, "PN Google Sync")
        Else
            MsgBox("Ihr Google-Token konnte nicht erfolgreich auf ihrem PC heruntergeladen und abgespeichert werden", vbInformation, "PN Google Sync")
        End If

        ' Environment.Exit ends the whole process at once, including any background work that is
        ' still running.
        Environment.Exit(0)

    End Sub

    ''' <summary>
    ''' Without the ini file in the program directory the form simply closes. With it, the backend
    ''' is picked and a missing data provider is installed before any sync starts.
    ''' </summary>
    Private Sub GoogleCalendar_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            If (File.Exists(getHandwerkDirectory() & "\hw2000.ini")) Then

                ' Pfad und Dateinamen festlegen...
                Dim aHW As New ConfigFile((getHandwerkDirectory() & "\hw2000.ini"))
                AccessDatenpfad = aHW.ReadValue("System", "Datenpfad", "", 1024)
                AccessData = AccessDatenpfad
                ' The value "-1" in Aktiviert, together with a non-empty adressen catalog, selects
                ' MySQL.
                Dim MySqlServerTmp As String = aHW.ReadValue("SQLServer", "Aktiviert", "", 1024)
                MySqlServer = aHW.ReadValue("SQLServer", "Server", "", 1024)
                MySqlPort = aHW.ReadValue("SQLServer", "Port", "", 1024)
                MySqlUser = aHW.ReadValue("SQLServer", "User", "", 1024)
                MySqlPW = str_Entschluesseln(aHW.ReadValue("SQLServer", "PWD", "", 1024), "SQLServer_PWD")

                ' Falls back to the plain PASSWORD key when the decoded PWD entry is empty.
                If Len(MySqlPW) = 0 Then MySqlPW = aHW.ReadValue("SQLServer", "PASSWORD", "", 1024)

                MySqlAdressen = aHW.ReadValue("SQLServerKataloge", "adressen", "", 1024)

                aHW = Nothing

                If MySqlServerTmp = "-1" And MySqlAdressen <> "" Then

                    MySqlDB = True
                    ' IsInstalled matches by substring of the uninstall display name. If nothing
                    ' matches, the bundled installer is started from the program folder and the
                    ' form closes, so the user has to start the action again afterwards.
                    If (IsInstalled("MySQL Connector Net") = False) Then
                        MessageBox.Show("Es wird zuerst der Daten-Provider für MySQL installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                        Dim _dirMySqlProvider As New System.IO.DirectoryInfo(Application.StartupPath) ' \mysql-connector-net-6.8.3.msi
                        Process.Start(_dirMySqlProvider.FullName & "\mysql-connector-net-6.8.3.msi")
                        Me.Close()
                        ' Nothing more starts without the provider.
                        Exit Sub

                    End If

                Else

                    If AccessDatenpfad <> "" Then

                        AccessDB = True
                        ' The file name is appended without a separator, so the ini path has to
                        ' end with one.
                        AccessDatenpfad += "Adressen.mdb"

                        If (IsInstalled("Access Database Engine") = False) Then
                            MessageBox.Show("Es wird zuerst der Daten-Provider für Access installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                            Dim _dirAccessDBEngine As New System.IO.DirectoryInfo(Application.StartupPath) ' \AccessDatabaseEngine.exe
                            Process.Start(_dirAccessDBEngine.FullName & "\AccessDatabaseEngine.exe")
                            Me.Close()
                            ' Nothing more starts without the provider.
                            Exit Sub

                        End If

                    Else
                        ' Neither backend is configured, so the form closes.
                        Me.Close()


                    End If

                End If

                Try


                    CreateOutputTable()

                    ProgressBar1.Visible = True
                    ' Marquee style shows activity without a percentage.
                    ProgressBar1.Style = ProgressBarStyle.Marquee
                    ProgressBar1.MarqueeAnimationSpeed = 30
                    ' The scope is added before RunWorkerAsync so it is in place before any
                    ' background work runs.
                    scopes.Add(CalendarService.Scope.Calendar)
                    OAUth2Credential = Nothing
                    lblProgressBar.Text = "" ' Text von der Progress- Balken- Anzeige löschen....

                    ' Index 0 of GetCommandLineArgs is the executable path, so only later
                    ' arguments count. The first becomes MitNr, converted from String; a
                    ' non-numeric value throws into the Catch below, and the worker is then never
                    ' started. The second becomes Cal_ID, and either one switches to token mode.
                    ' Example: "app.exe 17 X" gives MitNr 17 and Cal_ID "X".
                    If (Environment.GetCommandLineArgs.Length > 0) Then
                        Dim iArgCount As Int32 = 0
                        For Each s As String In Environment.GetCommandLineArgs
                            Select Case iArgCount
                                Case 1
                                    justSaveRefreshToken = True
                                    MitNr = s
                                Case 2
                                    Cal_ID = s
                                    justSaveRefreshToken = True
                            End Select
                            iArgCount = iArgCount + 1
                        Next
                    End If

                    ' Timer1 refreshes the status label from Msg every 10 ms while the worker
                    ' runs.
                    Timer1.Enabled = True
                    Timer1.Interval = 10
                    Timer1.Start()

                    ' All database and API work runs on the worker thread, so Load returns
                    ' immediately.
                    BackgroundWorker1.RunWorkerAsync()


                Catch ex As Exception
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                End Try

            Else
                Me.Close()
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Creates one event in calendar Cal_ID. Both times carry the Europe/Berlin zone. A positive
    ''' KalID adds recurrence lines read from the database and, after the insert, records the link
    ''' between KalID and the new event Id. Rows of Table with a non-empty GoogleCalEmail become
    ''' attendees. Returns the event Id on success, Nothing after a token failure and "" after any
    ''' other error, so callers can tell the cases apart.
    ''' </summary>
    Private Function AddEvents(Summary As String, Location As String, Description As String, startTime As DateTime, endTime As DateTime, KalID As Integer, Optional Table As DataTable = Nothing) As String

        Dim result As String = Nothing

        Dim newEvent As New [Event]()
        newEvent.Summary = Summary
        newEvent.Location = Location
        newEvent.Description = Description

        Dim eventStart As New EventDateTime() With {.DateTime = startTime}
        Dim eventEnd As New EventDateTime() With {.DateTime = endTime}

        newEvent.Start = eventStart
        newEvent.Start.TimeZone = "Europe/Berlin"
        newEvent.End = eventEnd
        newEvent.End.TimeZone = "Europe/Berlin"

        If KalID > 0 Then
            Dim recurrenceList As List(Of String) = Nothing
            If MySqlDB Then recurrenceList = GetRecurrenceList_MySQL(KalID)
            If AccessDB Then recurrenceList = GetRecurrenceList_Access(KalID)
            ' Recurrence is set only when the database returned at least one line.
            If recurrenceList.Count > 0 Then newEvent.Recurrence = recurrenceList
        End If

        If Table IsNot Nothing Then
            If Table.Rows.Count > 0 Then
                Dim attendees As New List(Of EventAttendee)
                For Each row As DataRow In Table.Rows
                    If Not IsDBNull(row("GoogleCalEmail")) Then
                        If row("GoogleCalEmail").ToString() <> "" Then
                            attendees.Add(New EventAttendee() With {.Email = row("GoogleCalEmail").ToString()})
                            ' Attendees is assigned only once a usable address exists, so an event
                            ' without any keeps no attendee list.
                            newEvent.Attendees = attendees
                        End If
                    End If
                Next
            End If
        End If

        Try
            ' A short pause before each API call spaces out consecutive requests.
            Thread.Sleep(100)
            Dim eventsRes As New EventsResource(service)
            Dim createdEvent As [Event] = eventsRes.Insert(newEvent, Cal_ID).Execute()
            Msg = "Mitarbeiter: " & CStr(MitNr) & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin hinzugefügt"

            If KalID > 0 Then
                If MySqlDB Then PN2Google_WriteInstances_MySQL(KalID, createdEvent.Id)
                If AccessDB Then PN2Google_WriteInstances_Access(KalID, createdEvent.Id)
            End If

            result = createdEvent.Id

        Catch ex As TokenResponseException
            ' A token failure flags the account, and result stays Nothing rather than "".
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            result = ""
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Deletes event EventID from calendar GCalId; Cal_ID appears only in the status text. Returns
    ''' True on success. Any API error is logged as the event missing from the calendar, other
    ''' errors are logged with the ids, and both return False.
    ''' </summary>
    Private Function DeleteEvents(GCalId As String, EventID As String) As Boolean

        Dim result As Boolean
        Dim request As New EventsResource.DeleteRequest(service, GCalId, EventID)

        Try
            Thread.Sleep(100)
            request.Execute()
            Msg = "Mitarbeiter: " & CStr(MitNr) & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin gelöscht"
            result = True
        Catch ex As Google.GoogleApiException
            WriteErrorLog("Termin ist nicht im GoogleCalendar hinterlegt" & vbCrLf & ex.Message & "_" & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    EventID: " & EventID)
            result = False
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    EventID: " & EventID)
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reads INTERVAL, COUNT, UNTIL and BYDAY from the event's recurrence lines. It passes them,
    ''' with a frequency code, to the edit routine of the active backend: DAILY 0, WEEKLY 1, MONTHLY
    ''' 3 with BYDAY or 2 without, YEARLY 5. Absent parts stay 0, DateTime.MinValue or an empty
    ''' array, and only DAILY passes Nothing for the days. Any exception is only printed to the
    ''' debug output.
    ''' </summary>
    Private Sub Google2PN_EditRecurrence(KalID As Integer, evnt As [Event])

        Dim idx As Integer
        Dim interval As Integer
        Dim count As Integer
        Dim untilDate As DateTime
        Dim byDay As String() = New String() {}

        Try
            ' Recurrence_HasValue gives -1 when the key is absent; otherwise it gives an index
            ' that Recurrence_GetValue reads from.
            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "INTERVAL")
            If idx > -1 Then interval = CInt(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx))

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "COUNT")
            If idx > -1 Then count = CInt(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx))

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "UNTIL")
            ' Only the first eight characters are parsed as yyyyMMdd, which drops any time part.
            ' If parsing fails, untilDate is DateTime.MinValue.
            If idx > -1 Then DateTime.TryParseExact(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx).Substring(0, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, untilDate)

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "BYDAY")
            If idx > -1 Then
                Dim separators As String() = New String() {","}
                ' A value of "MO,WE,FR" yields three entries; empty pieces from stray commas are
                ' dropped.
                byDay = Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx).Split(separators, StringSplitOptions.RemoveEmptyEntries)
            End If

            ' Each frequency test is a separate If, each calling the routine of whichever backend
            ' flag is set.
            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=DAILY") > -1 Then
                If MySqlDB Then Edit_KalenderTermineSerie_MySQL(0, KalID, evnt, interval, count, untilDate, Nothing)
                If AccessDB Then Edit_KalenderTermineSerie_Access_DAO(0, KalID, evnt, interval, count, untilDate, Nothing)
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=WEEKLY") > -1 Then
                If MySqlDB Then Edit_KalenderTermineSerie_MySQL(1, KalID, evnt, interval, count, untilDate, byDay)
                If AccessDB Then Edit_KalenderTermineSerie_Access_DAO(1, KalID, evnt, interval, count, untilDate, byDay)
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=MONTHLY") > -1 Then
                ' MONTHLY is split on BYDAY: code 3 when weekday entries exist, code 2 otherwise.
                If byDay.Length > 0 Then
                    If MySqlDB Then Edit_KalenderTermineSerie_MySQL(3, KalID, evnt, interval, count, untilDate, byDay)
                    If AccessDB Then Edit_KalenderTermineSerie_Access_DAO(3, KalID, evnt, interval, count, untilDate, byDay)
                Else
                    If MySqlDB Then Edit_KalenderTermineSerie_MySQL(2, KalID, evnt, interval, count, untilDate, byDay)
                    If AccessDB Then Edit_KalenderTermineSerie_Access_DAO(2, KalID, evnt, interval, count, untilDate, byDay)
                End If
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=YEARLY") > -1 Then
                If MySqlDB Then Edit_KalenderTermineSerie_MySQL(5, KalID, evnt, interval, count, untilDate, byDay)
                If AccessDB Then Edit_KalenderTermineSerie_Access_DAO(5, KalID, evnt, interval, count, untilDate, byDay)
            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same parsing and frequency mapping as Google2PN_EditRecurrence, but hands the
    ''' values to the Add routines for KalID instead of the Edit ones.
    ''' </summary>
    Private Sub Google2PN_AddRecurrence(KalID As Integer, evnt As [Event])

        Dim idx As Integer
        Dim interval As Integer
        Dim count As Integer
        Dim untilDate As DateTime
        Dim byDay As String() = New String() {}

        Try
            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "INTERVAL")
            If idx > -1 Then interval = CInt(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx))

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "COUNT")
            If idx > -1 Then count = CInt(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx))

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "UNTIL")
            If idx > -1 Then DateTime.TryParseExact(Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx).Substring(0, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, untilDate)

            idx = Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "BYDAY")
            If idx > -1 Then
                Dim separators As String() = New String() {","}
                byDay = Recurrence_GetValue(CType(evnt.Recurrence, List(Of String)), idx).Split(separators, StringSplitOptions.RemoveEmptyEntries)
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=DAILY") > -1 Then
                If MySqlDB Then Add_KalenderTermineSerie_MySQL(0, KalID, evnt, interval, count, untilDate, Nothing)
                If AccessDB Then Add_KalenderTermineSerie_Access_DAO(0, KalID, evnt, interval, count, untilDate, Nothing)
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=WEEKLY") > -1 Then
                If MySqlDB Then Add_KalenderTermineSerie_MySQL(1, KalID, evnt, interval, count, untilDate, byDay)
                If AccessDB Then Add_KalenderTermineSerie_Access_DAO(1, KalID, evnt, interval, count, untilDate, byDay)
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=MONTHLY") > -1 Then
                If byDay.Length > 0 Then
                    If MySqlDB Then Add_KalenderTermineSerie_MySQL(3, KalID, evnt, interval, count, untilDate, byDay)
                    If AccessDB Then Add_KalenderTermineSerie_Access_DAO(3, KalID, evnt, interval, count, untilDate, byDay)
                Else
                    If MySqlDB Then Add_KalenderTermineSerie_MySQL(2, KalID, evnt, interval, count, untilDate, byDay)
                    If AccessDB Then Add_KalenderTermineSerie_Access_DAO(2, KalID, evnt, interval, count, untilDate, byDay)
                End If
            End If

            If Recurrence_HasValue(CType(evnt.Recurrence, List(Of String)), "RRULE:FREQ=YEARLY") > -1 Then
                If MySqlDB Then Add_KalenderTermineSerie_MySQL(5, KalID, evnt, interval, count, untilDate, byDay)
                If AccessDB Then Add_KalenderTermineSerie_Access_DAO(5, KalID, evnt, interval, count, untilDate, byDay)
            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' In normal mode only the GetRefreshToken routine of the active backend is called here. In
    ''' token mode a sign-in prompt goes into Msg and the worker waits for GetGredentials.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        If Not justSaveRefreshToken Then
            If AccessDB Then GetRefreshToken_Access()
            If MySqlDB Then GetRefreshToken_MySQL()
        Else
            Msg = "Bitte melden Sie sich bei Google an und akzeptieren Sie bitte anschließend den Zugriff des Programms auf ihr Google-Konto"
            ' Wait blocks this worker thread, not the UI, so the form and Timer1 stay responsive
            ' during sign-in.
            GetGredentials().Wait()
        End If

    End Sub

    ''' <summary>
    ''' In normal mode the run ends here with the optional XML output and Close. In token mode the
    ''' form stays open.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        If Not justSaveRefreshToken Then
            If dtOutput.Rows.Count > 0 Then dtOutput.WriteXml(getTempDirectory() & "\GoogleSync_Output.xml")
            Me.Close()
        End If

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        lblProgressBar.Text = Msg
        ' Recentres the label horizontally in the form on each tick.
        lblProgressBar.Left = CInt((Me.Width - lblProgressBar.Width) / 2)

    End Sub

    ''' <summary>
    ''' ID is an auto-incrementing integer and the primary key "Key1", so each ID may appear only
    ''' once; MitarbeiterNr holds the employee number.
    ''' </summary>
    Private Sub CreateOutputTable()

        Dim colID As New DataColumn("ID")
        colID.DataType = GetType(Integer)
        colID.AutoIncrement = True

        Dim colMitNr As New DataColumn("MitarbeiterNr")
        colMitNr.DataType = GetType(Integer)

        dtOutput.Columns.Add(colID)
        dtOutput.Columns.Add(colMitNr)
        dtOutput.Constraints.Add("Key1", colID, True)

    End Sub

    Private Sub AddRow_OutputTable(ID As Integer, MitNr As Integer)

        Try
            Dim row As DataRow = dtOutput.NewRow()
            ' Setting ID explicitly overrides the auto-increment. A duplicate ID violates Key1,
            ' and the Catch then shows and logs the error and the row is not added.
            row("ID") = ID
            row("MitarbeiterNr") = MitNr
            dtOutput.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Scans every subkey of the machine-wide Uninstall key and returns True on the first
    ''' DisplayName that contains ProgramName, ignoring case. An empty name returns False.
    ''' </summary>
    Private Function IsInstalled(ProgramName As String) As Boolean

        If ProgramName <> "" Then

            Dim uninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            Dim displayName As Object
            Dim rootKey As RegistryKey = Registry.LocalMachine
            Dim lookupKey As RegistryKey = Registry.LocalMachine

            For Each subKeyName As String In rootKey.OpenSubKey(uninstallKey).GetSubKeyNames()
                displayName = lookupKey.OpenSubKey(uninstallKey & "\" & subKeyName).GetValue("DisplayName")
                If displayName IsNot Nothing Then
                    If displayName.ToString().ToLower().Contains(ProgramName.ToLower()) Then Return True
                End If
            Next

        End If

        Return False

    End Function

    ''' <summary>
    ''' Appends a timestamped entry and a separator line to Error.txt in the program folder. Once
    ''' the file exceeds 2097152 bytes (2 MiB), it is renamed with "_" and the short date appended,
    ''' and a new file is started. Any failure while logging is swallowed, so Catch blocks can call
    ''' this without raising a new exception.
    ''' </summary>
    Public Sub WriteErrorLog(ErrorMessage As String)

        Try
            Dim logPath As String = Application.StartupPath & "\Error.txt"

            If logPath <> "" Then

                Dim logInfo As New FileInfo(logPath)
                Dim fs As FileStream
                Dim sw As StreamWriter

                If logInfo.Exists Then
                    If logInfo.Length > 2097152 Then
                        Dim archivePath As String = logPath & "_" & Now.ToShortDateString()
                        logInfo.MoveTo(archivePath)
                    End If
                End If

                fs = New FileStream(logPath, FileMode.OpenOrCreate, FileAccess.Write)
                sw = New StreamWriter(fs)
                ' OpenOrCreate starts at position 0, so seeking to the end is what makes this an
                ' append instead of an overwrite.
                sw.BaseStream.Seek(0, SeekOrigin.End)
                sw.WriteLine()
                sw.Write(Now)
                sw.Write(" " & ErrorMessage & vbCrLf & "---------------------------------------------------------------------------------------------------------------------------------")
                sw.Close()
                fs.Close()

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' True when any bit of i is set in Mask, returned as a boxed Boolean.
    ''' </summary>
    Private Function Flag(ByRef Mask As Integer, ByRef i As Integer) As Object
        Return (Mask And i) <> 0
    End Function

    ''' <summary>
    ''' Converts a weekday bit mask into a comma-separated BYDAY list: 1 SU, 2 MO, 4 TU, 8 WE, 16
    ''' TH, 32 FR, 64 SA. Bits are visited from 1 upward, so Sunday comes first: mask 35 (1+2+32)
    ''' gives "SU,MO,FR". Bits above 64 are ignored, and 0 gives "".
    ''' </summary>
    Private Function ConvertDayOfWeekMaskToByDAY(DayOfWeekMask As Integer) As String

        Dim byDay As String = String.Empty
        Dim i As Integer = 1

        Do Until i > 64
            If Flag(DayOfWeekMask, i) = True Then
                If byDay <> "" Then byDay += ","
                Select Case i
                    Case 2
                        byDay += "MO"
                    Case 4
                        byDay += "TU"
                    Case 8
                        byDay += "WE"
                    Case 16
                        byDay += "TH"
                    Case 32
                        byDay += "FR"
                    Case 64
                        byDay += "SA"
                    Case 1
                        byDay += "SU"
                End Select
            End If
            ' Doubling walks through 1, 2, 4 up to 64, and the loop stops at 128.
            i = i * 2
        Loop

        Return byDay

    End Function

End Class
