' Synchronizes an employee's appointments, stored in an Access or MySQL address database, with a
' Google Calendar through the Google Calendar API, behind a small progress form. On load it reads
' the database settings from hw2000.ini, chooses Access or MySQL, and checks that the matching
' data provider is installed. It then reads the employee number and calendar id from the command
' line and starts a timer and the background worker. The helpers insert and delete Google events,
' and they map Google recurrence rules onto local appointment series. The helpers rely on shared
' state that load sets first: the AccessDB and MySqlDB flags, Cal_ID and MitNr.
Imports System.Globalization
Imports System.IO

Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports Google.Apis.Auth.OAuth2


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Calendar API client that AddEvents and DeleteEvents send their requests through, so it must
    ''' be set before either of them is called.
    ''' </summary>
    Private service As CalendarService

    Dim OAUth2Credential As UserCredential = Nothing

    ''' <summary>
    ''' Set to True when a first or second command-line argument is present; WatcherOnCreated reads
    ''' and stores the token file only in this mode.
    ''' </summary>
    Dim justSaveRefreshToken As Boolean = False

    ''' <summary>
    ''' Load sets at most one of AccessDB and MySqlDB, because the MySQL and Access branches are
    ''' exclusive. Every database helper tests both flags in turn.
    ''' </summary>
    Dim AccessDB As Boolean = False
    Dim MySqlDB As Boolean = False
    ''' <summary>
    ''' Holds the data path from hw2000.ini; in Access mode load appends Adressen.mdb to it, while
    ''' AccessData keeps the bare folder path.
    ''' </summary>
    Dim AccessDatenpfad As String = String.Empty
    Dim AccessData As String = String.Empty
    Dim MySqlServer As String = String.Empty
    Dim MySqlPort As String = String.Empty
    Dim MySqlUser As String = String.Empty
    Dim MySqlPW As String = String.Empty
    Dim MySqlAdressen As String = String.Empty
    Dim RefreshToken As String = String.Empty

    Dim dtOutput As New DataTable("Calendar_DeletedItems")

    ''' <summary>
    ''' Load adds CalendarService.Scope.Calendar here, which requests read and write access to the
    ''' user's calendars.
    ''' </summary>
    Dim scopes As IList(Of String) = New List(Of String)

    ''' <summary>
    ''' Employee number from the first command-line argument; it is used in status messages and as
    ''' the key when the refresh token is saved.
    ''' </summary>
    Dim MitNr As Integer
    ''' <summary>
    ''' Google calendar id from the second argument; it is the target calendar for inserts and the
    ''' suffix of the token file name.
    ''' </summary>
    Dim Cal_ID As String = String.Empty
    ''' <summary>
    ''' Status text, overwritten after each successful insert or delete.
    ''' </summary>
    Dim Msg As String = String.Empty
    ''' <summary>
    ''' MonthsToSync defaults to 12: the sync reads Google events up to that many months ahead.
    ''' </summary>
    Dim MonthsToSync As Int32 = 12
    ''' <summary>
    ''' Set to True when AddEvents gets a TokenResponseException, which marks that the current
    ''' Google account could not authenticate.
    ''' </summary>
    Dim skipGoogleAccount As Boolean = False

    Private Property folder As Object

    Public Sub New()
        InitializeComponent()
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GoogleCalendar))
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ExitTimer = New System.Windows.Forms.Timer(Me.components)
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        Me.lblProgressBar = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ExitTimer
        '
        Me.ExitTimer.Interval = 5000
        '
        'FileSystemWatcher1
        '
        Me.FileSystemWatcher1.EnableRaisingEvents = True
        Me.FileSystemWatcher1.SynchronizingObject = Me
        '
        'lblProgressBar
        '
        Me.lblProgressBar.Location = New System.Drawing.Point(12, 54)
        Me.lblProgressBar.Name = "lblProgressBar"
        Me.lblProgressBar.Size = New System.Drawing.Size(496, 34)
        Me.lblProgressBar.TabIndex = 5
        Me.lblProgressBar.Text = "Label1"
        Me.lblProgressBar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 12)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(496, 39)
        Me.ProgressBar1.TabIndex = 4
        '
        'GoogleCalendar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(524, 95)
        Me.Controls.Add(Me.lblProgressBar)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GoogleCalendar"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PN Kalender <-> Google Kalender"
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ExitTimer As System.Windows.Forms.Timer
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents lblProgressBar As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar

    ''' <summary>
    ''' When called from a non-UI thread, such as the background worker, it re-enters itself through
    ''' Invoke, because a form may only be closed on the thread that owns it.
    ''' </summary>
    Private Sub CloseMe()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf CloseMe))
            Exit Sub
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' In token-only mode, it reads the token file that the Google auth library's file data store
    ''' keeps under AppData for the key Cal_ID. It saves refresh_token to the employee record and
    ''' deletes the file. It then shows a result message and always ends the process.
    ''' </summary>
    Private Sub WatcherOnCreated()
        ' TokenOK stays False if the program is not in token-only mode, if the file is missing, or
        ' if neither database flag is set, so the failure message is shown.
        Dim TokenOK As Boolean

        If justSaveRefreshToken = True Then
            Dim TokenFile As New System.IO.FileInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth\Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Cal_ID)
            If TokenFile.Exists Then
                Dim myFile As TextReader = New StreamReader(TokenFile.FullName)
                Dim myJsonFile As JsonTextReader = New JsonTextReader(myFile)
                ' The whole file text is deserialized into Token, and only its refresh_token is
                ' used.
                Dim myToken = JsonConvert.DeserializeObject(Of Token)(myFile.ReadToEnd)

                If AccessDB = True Then
                    TokenOK = SetRefreshToken_Access(MitNr, myToken.refresh_token)
                End If
                If MySqlDB = True Then
                    TokenOK = SetRefreshToken_MySQL(MitNr, myToken.refresh_token)
                End If

                ' The reader must be closed before Delete, because Windows refuses to delete a
                ' file that is still open.
                myFile.Close()

                TokenFile.Delete()
            End If
        End If

        If TokenOK = True Then
            MsgBox("Ihr Google-Token wurde erfolgreich auf ihrem PC heruntergeladen und abgespeichert", MsgBoxStyle.Information, "PN Google Sync")
        Else
            MsgBox("Ihr Google-Token konnte nicht erfolgreich auf ihrem PC heruntergeladen und abgespeichert werden", MsgBoxStyle.Information, "PN Google Sync")
        End If
        ' Exit ends the process with code 0 immediately, whether or not the token was saved.
        Environment.Exit(0)
    End Sub

    Private Sub GoogleCalendar_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Dim ArgNr As Integer
        Dim DB_Type As String

        Try
            ' Without hw2000.ini the form closes and no sync starts.
            If File.Exists(getHandwerkDirectory() & "\hw2000.ini") = True Then

                Dim cf As ConfigFile = New ConfigFile(getHandwerkDirectory() & "\hw2000.ini")
                AccessDatenpfad = cf.ReadValue("System", "Datenpfad", "", 1024)
                AccessData = AccessDatenpfad

                DB_Type = cf.ReadValue("SQLServer", "Aktiviert", "", 1024)
                MySqlServer = cf.ReadValue("SQLServer", "Server", "", 1024)
                MySqlPort = cf.ReadValue("SQLServer", "Port", "", 1024)
                MySqlUser = cf.ReadValue("SQLServer", "User", "", 1024)
                MySqlPW = cf.ReadValue("SQLServer", "PASSWORD", "", 1024)
                MySqlAdressen = cf.ReadValue("SQLServerKataloge", "adressen", "", 1024)

                cf = Nothing

                ' A value of "-1" under SQLServer/Aktiviert, together with a non-empty adressen
                ' catalogue, selects MySQL; otherwise Access is used when a data path is set.
                If DB_Type = "-1" And MySqlAdressen <> "" Then
                    MySqlDB = True
                    If IsInstalled("MySQL Connector Net") = False Then
                        MessageBox.Show("Es wird zuerst der Daten-Provider für MySQL installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                        Dim DirectoryInfo As New System.IO.DirectoryInfo(Application.StartupPath)
                        Process.Start(DirectoryInfo.FullName & "\mysql-connector-net-6.8.3.msi")
                        Me.Close()
                        ' Nothing more starts without the provider.
                        Exit Sub
                    End If
                ElseIf AccessDatenpfad <> "" Then
                    AccessDB = True
                    ' The path is joined without adding a separator, so the setting must end with
                    ' a backslash: "C:\Daten\" gives "C:\Daten\Adressen.mdb".
                    AccessDatenpfad = AccessDatenpfad & "Adressen.mdb"

                    If IsInstalled("Access Database Engine") = False Then
                        MessageBox.Show("Es wird zuerst der Daten-Provider für Access installiert. Nach der Installation führen Sie die Aktion erneut durch.")
                        Dim DirectoryInfo As New System.IO.DirectoryInfo(Application.StartupPath)
                        Process.Start(DirectoryInfo.FullName & "\AccessDatabaseEngine.exe")
                        Me.Close()
                        ' Nothing more starts without the provider.
                        Exit Sub
                    End If
                Else
                    Me.Close()
                End If

                Try

                    CreateOutputTable()

                    ProgressBar1.Visible = True
                    ProgressBar1.Style = ProgressBarStyle.Marquee
                    ProgressBar1.MarqueeAnimationSpeed = 30

                    scopes.Add(CalendarService.Scope.Calendar)

                    OAUth2Credential = Nothing

                    lblProgressBar.Text = ""

                    ' Index 0 of GetCommandLineArgs is the executable path, so ArgNr 0 matches no
                    ' case. For "app.exe 17 cal-id", MitNr becomes 17 and Cal_ID becomes "cal-id";
                    ' any further arguments are ignored. A non-numeric first argument makes CInt
                    ' throw, which is logged, and the timer and worker are then not started.
                    If Environment.GetCommandLineArgs().Length > 0 Then

                        For Each Arg As String In Environment.GetCommandLineArgs()

                            Select Case ArgNr
                                Case 1
                                    justSaveRefreshToken = True
                                    MitNr = CInt(Arg)

                                Case 2
                                    Cal_ID = Arg
                                    justSaveRefreshToken = True

                            End Select
                            ArgNr += 1
                        Next

                    End If

                    Timer1.Enabled = True
                    Timer1.Interval = 10
                    Timer1.Start()

                    ' RunWorkerAsync throws if the worker is already busy; load starts it only
                    ' once, after all the settings above are in place.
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
    ''' Builds a Google event from the given fields and inserts it into Cal_ID. It returns the new
    ''' event id, or "" if the insert fails.
    ''' </summary>
    Private Function AddEvents(ByVal Summary As String, ByVal Location As String, ByVal Description As String, ByVal startTime As Date, ByVal endTime As Date, ByVal KalID As Int32, Optional ByVal Table As DataTable = Nothing) As String

        Dim NewEvent As New [Event]()

        NewEvent.Summary = Summary
        NewEvent.Location = Location
        NewEvent.Description = Description

        Dim start = New EventDateTime()
        start.DateTime = startTime
        Dim [end] = New EventDateTime()

        [end].DateTime = endTime
        NewEvent.Start = start
        ' Both ends carry the Europe/Berlin time zone, so Google reads the start and end times in
        ' that zone.
        NewEvent.Start.TimeZone = "Europe/Berlin"
        NewEvent.End = [end]
        NewEvent.End.TimeZone = "Europe/Berlin"

        ' A positive KalID refers to a local appointment whose recurrence lines are copied over.
        ' One database flag must be set here, or rec stays Nothing and rec.Count throws, outside
        ' the Try below.
        If KalID > 0 Then
            Dim rec As List(Of String) = Nothing

            If MySqlDB = True Then
                rec = GetRecurrenceList_MySQL(KalID)
            End If
            If AccessDB = True Then
                rec = GetRecurrenceList_Access(KalID)
            End If

            If rec.Count > 0 Then

                NewEvent.Recurrence = rec

            End If
        End If

        ' Attendees come from the GoogleCalEmail column, skipping null or empty values; the list
        ' is attached only when it is non-empty.
        If Table Is Nothing = False Then
            If Table.Rows.Count > 0 Then
                Dim Row As DataRow
                Dim Attendees As New List(Of Google.Apis.Calendar.v3.Data.EventAttendee)

                For Each Row In Table.Rows
                    If IsDBNull(Row("GoogleCalEmail")) = False Then
                        If Row("GoogleCalEmail").ToString <> "" Then

                            Attendees.Add(New Google.Apis.Calendar.v3.Data.EventAttendee With {.Email = Row("GoogleCalEmail").ToString})

                        End If
                    End If
                Next

                If Attendees.Count > 0 Then
                    NewEvent.Attendees = Attendees
                End If

            End If
        End If

        Try
            ' The 100 ms pause before each API call spaces out requests; for example, 50 inserts
            ' add at least 5 seconds.
            System.Threading.Thread.Sleep(100)

            Dim events As EventsResource = New EventsResource(service)
            Dim created As [Event] = events.Insert(NewEvent, Cal_ID).Execute()

            Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin hinzugefügt"

            ' The new Google id is written back for the local appointment, so later runs can match
            ' the two.
            If KalID > 0 Then

                If MySqlDB = True Then
                    PN2Google_WriteInstances_MySQL(KalID, created.Id)
                End If
                If AccessDB = True Then
                    PN2Google_WriteInstances_Access(KalID, created.Id)
                End If
            End If

            Return created.Id

        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            ' A TokenResponseException means the stored refresh token was rejected; the account is
            ' flagged, the user is told, and the function falls through to return "".
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Deletes one event from the calendar given by GCalId, rather than Cal_ID. It returns True on
    ''' success and False on any failure. A GoogleApiException, such as for an event that no longer
    ''' exists, is logged with both ids.
    ''' </summary>
    Private Function DeleteEvents(ByVal GCalId As String, ByVal EventID As String) As Boolean

        Dim events As EventsResource.DeleteRequest = New EventsResource.DeleteRequest(service, GCalId, EventID)

        Try
            System.Threading.Thread.Sleep(100)
            events.Execute()

            Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " - Es wird ein Google - Termin gelöscht"
            Return True
        Catch gEX As Google.GoogleApiException
            WriteErrorLog("Termin ist nicht im GoogleCalendar hinterlegt" & vbCrLf & gEX.Message & "_" & gEX.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    EventID: " & EventID)

            Return False

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "GCal_ID :" & GCalId & "    EventID: " & EventID)
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Copies a Google recurrence onto local series KalID. Recurrence_HasValue gives a position, or
    ''' -1 when the key is missing, and Recurrence_GetValue reads the value there. The frequency
    ''' selects the series type: DAILY is 0, WEEKLY is 1, MONTHLY with BYDAY is 3, MONTHLY without
    ''' BYDAY is 2, and YEARLY is 5.
    ''' </summary>
    Private Sub Google2PN_EditRecurrence(ByVal KalID As Int32, ByVal evnt As Google.Apis.Calendar.v3.Data.Event)

        Dim DayStr() As String = {}
        Dim Count As Integer
        Dim Interval As Integer
        Dim untilDate As Date

        Try
            Dim sPos As Integer = Recurrence_HasValue(evnt.Recurrence, "INTERVAL")
            If sPos > -1 Then
                ' Interval and Count stay 0 when their keys are missing.
                Interval = CInt(Recurrence_GetValue(evnt.Recurrence, sPos))
            End If

            sPos = Recurrence_HasValue(evnt.Recurrence, "COUNT")
            If sPos > -1 Then
                Count = CInt(Recurrence_GetValue(evnt.Recurrence, sPos))
            End If

            sPos = Recurrence_HasValue(evnt.Recurrence, "UNTIL")
            If sPos > -1 Then
                ' Only the first 8 characters are parsed, so a value like yyyyMMddTHHmmssZ keeps
                ' just the date. If parsing fails or UNTIL is absent, untilDate is
                ' Date.MinValue.
                Date.TryParseExact(Recurrence_GetValue(evnt.Recurrence, sPos).Substring(0, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, untilDate)
            End If

            sPos = Recurrence_HasValue(evnt.Recurrence, "BYDAY")
            If sPos > -1 Then
                ' For example, "MO,WE,FR" gives {"MO","WE","FR"}; empty entries are dropped.
                DayStr = Recurrence_GetValue(evnt.Recurrence, sPos).Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            End If

            ' The frequency tests are separate Ifs rather than an ElseIf chain, so each matching
            ' frequency string triggers its own update.
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=DAILY") > -1 Then

                If MySqlDB = True Then
                    Edit_KalenderTermineSerie_MySQL(0, KalID, evnt, Interval, Count, untilDate, Nothing)
                End If
                If AccessDB = True Then
                    Edit_KalenderTermineSerie_Access_DAO(0, KalID, evnt, Interval, Count, untilDate, Nothing)
                End If
            End If

            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=WEEKLY") > -1 Then

                If MySqlDB = True Then
                    Edit_KalenderTermineSerie_MySQL(1, KalID, evnt, Interval, Count, untilDate, DayStr)
                End If
                If AccessDB = True Then
                    Edit_KalenderTermineSerie_Access_DAO(1, KalID, evnt, Interval, Count, untilDate, DayStr)
                End If
            End If

            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=MONTHLY") > -1 Then

                ' For example, FREQ=MONTHLY;BYDAY=2TU gives DayStr {"2TU"}, so type 3 is chosen;
                ' without BYDAY, type 2 is chosen.
                If DayStr.Length > 0 Then
                    '( Monatlich / Monatstag )
                    If MySqlDB = True Then
                        Edit_KalenderTermineSerie_MySQL(3, KalID, evnt, Interval, Count, untilDate, DayStr)
                    End If
                    If AccessDB = True Then
                        Edit_KalenderTermineSerie_Access_DAO(3, KalID, evnt, Interval, Count, untilDate, DayStr)
                    End If

                Else
                    '( Monatlich / Stelle des Monats )
                    If MySqlDB = True Then
                        Edit_KalenderTermineSerie_MySQL(2, KalID, evnt, Interval, Count, untilDate, DayStr)
                    End If
                    If AccessDB = True Then
                        Edit_KalenderTermineSerie_Access_DAO(2, KalID, evnt, Interval, Count, untilDate, DayStr)
                    End If

                End If
            End If

            ' The yearly update receives DayStr as well, which is empty unless BYDAY was present.
            If Recurrence_HasValue(evnt.Recurrence, "RRULE:FREQ=YEARLY") > -1 Then
                If MySqlDB = True Then
                    Edit_KalenderTermineSerie_MySQL(5, KalID, evnt, Interval, Count, untilDate, DayStr)
                End If
                If AccessDB = True Then
                    Edit_KalenderTermineSerie_Access_DAO(5, KalID, evnt, Interval, Count, untilDate, DayStr)
                End If
            End If

        Catch ex As Exception
            ' Errors go only to debug output, so a non-numeric INTERVAL stops the method before
            ' any series is edited and writes no log entry.
            Debug.Print(ex.Message)

        End Try

    End Sub


End Class
