Imports System.Text

''' <summary>Jobs 3 to 8: single appointments both ways, and the rules they rest on.</summary>
Public Class SyncTests

    Private Const Alice As String = "alice@example.com"

    ''' <summary>
    ''' Employee 7 holds a refresh token; employee 8 has only an address and serves as an attendee
    ''' in the tests below.
    ''' </summary>
    Private Shared Function NewHost() As Host
        Dim host As New Host()
        host.AddEmployee(7, Alice, "1//token7")
        host.AddEmployee(8, "bob@example.com")
        Return host
    End Function

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job3_new_timed_event_of_the_account_becomes_an_appointment(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' The summary is 55 characters long; the row is expected to keep the first 50, that is
            ' 45 x followed by abcde.
            Dim ev1 = Host.GoogleEvent("ev1", Alice, t.AddHours(10), t.AddHours(11.5), New String("x"c, 45) & "abcdefghij", Date.Now)
            ' The organizer entry is the account itself, so only employee 8 is expected among the
            ' linked employees.
            ev1("attendees") = JArray.Parse("[{""email"":""alice@example.com"",""organizer"":true},{""email"":""bob@example.com""}]")
            ' An all-day event, whose start and end carry only a date, and an event organised by
            ' another address are both expected to be left out, leaving a single row.
            Dim allDay = Host.GoogleEvent("ev2", Alice, t, t, "Ganztags", Date.Now)
            allDay("start") = New JObject From {{"date", t.ToString("yyyy-MM-dd")}}
            allDay("end") = New JObject From {{"date", t.AddDays(1).ToString("yyyy-MM-dd")}}
            host.Calendar(Alice) = New JArray(ev1, allDay, Host.GoogleEvent("ev3", "carol@example.com", t.AddHours(12), t.AddHours(13), "Fremd", Date.Now))

            host.Run(part)

            Dim rows = host.Rows("SELECT * FROM kalendertermine")
            Assert.Equal(1, rows.Count)
            Dim r = rows(0)
            Assert.Equal("ev1", CStr(r("GoogleUID")))
            Assert.Equal(New String("x"c, 45) & "abcde", CStr(r("Suchbegriff")))
            Assert.Equal(7, CInt(r("MitarbeiterNr")))
            ' Start 10:00 and end 11:30 fall on the same day, so both date columns hold t while
            ' the time columns are compared through Host.TimeOnDay.
            Assert.Equal(t, CDate(r("vonDatum")))
            Assert.Equal(Host.TimeOnDay(t.AddHours(10)), CDate(r("vonZeit")))
            Assert.Equal(t, CDate(r("bisDatum")))
            Assert.Equal(Host.TimeOnDay(t.AddHours(11.5)), CDate(r("bisZeit")))
            Assert.Equal("Google", CStr(r("GoogleSyncMaster")))
            Assert.Equal("https://www.google.com/calendar/event?eid=ev1", CStr(r("GoogleEditURL")))
            ' Links are read per KalID; employee 7 already owns the row through MitarbeiterNr and
            ' is expected not to be linked again.
            Dim links = host.Rows("SELECT MitarbeiterNr FROM kalenderterminemitarbeiter WHERE KalID = @p0", r("ID"))
            Assert.Equal({8}, links.Cast(Of DataRow).Select(Function(l) CInt(l(0))))
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job4_event_changed_in_google_overwrites_and_cancelled_event_moves_back_100_years(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' Both rows carry a Google id and Date.Now.AddDays(-2), older than the Date.Now given
            ' to the Google copies, so Google's side is expected to win.
            Dim changed = host.AddAppointment(7, t.AddHours(8), t.AddHours(9), "Alt", "ev4", Date.Now.AddDays(-2))
            Dim cancelled = host.AddAppointment(7, t.AddHours(10), t.AddHours(11), "Storno", "ev5", Date.Now.AddDays(-2))
            Dim gone = Host.GoogleEvent("ev5", Alice, t.AddHours(10), t.AddHours(11), "Storno", Date.Now)
            ' A cancelled status is expected to move the linked row's dates back 100 years and
            ' clear its GoogleUID rather than delete the row.
            gone("status") = "cancelled"
            host.Calendar(Alice) = New JArray(Host.GoogleEvent("ev4", Alice, t.AddHours(13), t.AddHours(15), "Neu in Google", Date.Now), gone)

            host.Run(part)

            Dim r = host.Rows("SELECT * FROM kalendertermine WHERE ID = @p0", changed)(0)
            Assert.Equal("Neu in Google", CStr(r("Suchbegriff")))
            Assert.Equal(Host.TimeOnDay(t.AddHours(13)), CDate(r("vonZeit")))
            Assert.Equal(Host.TimeOnDay(t.AddHours(15)), CDate(r("bisZeit")))
            Assert.Equal("Google", CStr(r("GoogleSyncMaster")))
            r = host.Rows("SELECT * FROM kalendertermine WHERE ID = @p0", cancelled)(0)
            Assert.Equal(t.AddYears(-100), CDate(r("vonDatum")))
            Assert.Equal(t.AddYears(-100), CDate(r("bisDatum")))
            Assert.True(IsDBNull(r("GoogleUID")))
            Dim output As New DataSet
            ' The run also writes GoogleSync_Output.xml to the temp folder; read without a schema
            ' its values are text, hence the string comparisons, and its first row names the
            ' cancelled appointment and its employee.
            output.ReadXml(Path.Combine(host.TempFolder, "GoogleSync_Output.xml"))
            Assert.Equal(cancelled.ToString(), CStr(output.Tables(0).Rows(0)("ID")))
            Assert.Equal("7", CStr(output.Tables(0).Rows(0)("MitarbeiterNr")))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job5_appointment_changed_after_google_is_sent_to_google(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' Here the row's Date.Now is newer than the event's Date.Now.AddDays(-2), so the
            ' appointment is expected to overwrite Google.
            Dim id = host.AddAppointment(7, t.AddHours(14), t.AddHours(15.25), "Neu aus PN", "ev6", Date.Now)
            host.AddEmployee(9, "carol@example.com")
            ' Employees 8 and 9 are linked, so both addresses should become attendees; the list is
            ' sorted before comparing so their order does not matter.
            host.Execute("INSERT INTO kalenderterminemitarbeiter (KalID, MitarbeiterNr) VALUES (@p0, 8), (@p0, 9)", id)
            host.Calendar(Alice) = New JArray(Host.GoogleEvent("ev6", Alice, t.AddHours(10), t.AddHours(11), "Alt", Date.Now.AddDays(-2)))

            host.Run(part)

            Dim ev = host.Calendar(Alice)(0)
            Assert.Equal("Neu aus PN", ev("summary").ToString())
            ' 15.25 hours is 15:15; times are expected as local time without an offset, with the
            ' zone named separately in timeZone.
            Assert.Equal(t.AddHours(14).ToString("yyyy-MM-dd'T'HH:mm:ss"), ev("start")("dateTime").ToString())
            Assert.Equal(t.AddHours(15.25).ToString("yyyy-MM-dd'T'HH:mm:ss"), ev("end")("dateTime").ToString())
            Assert.Equal("Europe/Berlin", ev("start")("timeZone").ToString())
            Assert.Equal({"bob@example.com", "carol@example.com"}, ev("attendees").Select(Function(a) a("email").ToString()).OrderBy(Function(e) e))
            ' After a push to Google the row keeps PN as GoogleSyncMaster.
            Assert.Equal("PN", CStr(host.Execute("SELECT GoogleSyncMaster FROM kalendertermine")))
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job6_new_appointment_is_inserted_in_google_with_its_employees(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' No Google id is given, so the row counts as new.
            Dim id = host.AddAppointment(7, t.AddHours(9), t.AddHours(10), "Beratung")
            host.Execute("INSERT INTO kalenderterminemitarbeiter (KalID, MitarbeiterNr) VALUES (@p0, 8)", id)
            Dim task = host.AddAppointment(7, t.AddHours(11), t.AddHours(12), "Aufgabe")
            ' KzAufgabe = 1 marks the second row as a task, which is expected to stay out of
            ' Google, leaving exactly one event.
            host.Execute("UPDATE kalendertermine SET KzAufgabe = 1 WHERE ID = @p0", task)

            host.Run(part)

            Dim events = host.Calendar(Alice)
            Assert.Equal(1, events.Count)
            Assert.Equal("Beratung", events(0)("summary").ToString())
            Assert.Equal(t.AddHours(9).ToString("yyyy-MM-dd'T'HH:mm:ss"), events(0)("start")("dateTime").ToString())
            Assert.Equal("bob@example.com", events(0)("attendees")(0)("email").ToString())
            Dim r = host.Rows("SELECT * FROM kalendertermine WHERE ID = @p0", id)(0)
            ' The id Google assigns is written back to GoogleUID and GoogleSyncTime is set.
            Assert.Equal(events(0)("id").ToString(), CStr(r("GoogleUID")))
            Assert.Equal("PN", CStr(r("GoogleSyncMaster")))
            Assert.False(IsDBNull(r("GoogleSyncTime")))
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job7_appointment_deleted_in_PN_is_deleted_in_google_and_unlinked(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' Dates 100 years back are the same deletion mark Job 4 produces; the program is
            ' expected to cancel the linked event and clear GoogleUID.
            Dim id = host.AddAppointment(7, t.AddYears(-100).AddHours(9), t.AddYears(-100).AddHours(10), "Gelöscht", "ev7", Date.Now)
            host.Calendar(Alice) = New JArray(Host.GoogleEvent("ev7", Alice, t.AddHours(9), t.AddHours(10), "Gelöscht", Date.Now.AddDays(-2)))

            host.Run(part)

            Assert.Equal("cancelled", host.Calendar(Alice)(0)("status").ToString())
            Assert.True(IsDBNull(host.Execute("SELECT GoogleUID FROM kalendertermine WHERE ID = @p0", id)))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job8_linked_appointment_not_seen_in_google_is_unlinked(part As Integer)
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' The account's calendar is never filled in this test, so the id gone cannot be found;
            ' the row is expected to lose its GoogleUID and keep PN as master.
            Dim id = host.AddAppointment(7, t.AddHours(9), t.AddHours(10), "Verwaist", "gone", Date.Now.AddDays(-2), Date.Now.AddDays(-2))

            host.Run(part)

            Dim r = host.Rows("SELECT * FROM kalendertermine WHERE ID = @p0", id)(0)
            Assert.True(IsDBNull(r("GoogleUID")))
            Assert.Equal("PN", CStr(r("GoogleSyncMaster")))
        End Using
    End Sub

    <Fact>
    Public Sub Account_whose_events_are_all_organised_by_others_changes_nothing()
        Using host = NewHost()
            Dim t = host.Tomorrow
            ' The only event is organised by another address, so nothing is imported and the
            ' calendar must come back unchanged, compared as JSON text.
            Dim calendar As New JArray(Host.GoogleEvent("ev9", "carol@example.com", t.AddHours(9), t.AddHours(10), "Fremd", Date.Now))
            host.Calendar(Alice) = calendar

            host.Run(1)

            Assert.Equal(0L, CLng(host.Execute("SELECT COUNT(*) FROM kalendertermine")))
            Assert.Equal(calendar.ToString(), host.Calendar(Alice).ToString())
            Assert.Equal("", host.ErrorLog(1))
        End Using
    End Sub

    ''' <summary>Google_KalenderSyncTage: days back from today that new appointments are sent; missing means 3.</summary>
    <Theory, InlineData("5", "-2,-4"), InlineData("-5", "-2,-4"), InlineData(Nothing, "-2")>
    Public Sub Sync_window_setting_chooses_the_appointments_sent_to_google(setting As String, expected As String)
        Using host = NewHost()
            If setting IsNot Nothing Then host.Execute("INSERT INTO stdrdwerte (feld, Wert) VALUES ('Google_KalenderSyncTage', @p0)", setting)
            ' Appointments lie 2, 4 and 6 days back: a setting of 5 admits -2 and -4, -5 is
            ' expected to act the same, and the default of 3 admits only -2.
            For Each days As Integer In {-2, -4, -6}
                host.AddAppointment(7, Date.Today.AddDays(days).AddHours(9), Date.Today.AddDays(days).AddHours(10), days.ToString())
            Next

            host.Run(1)

            ' Summaries are the day offsets, joined in the calendar's order.
            Assert.Equal(expected, String.Join(",", host.Calendar(Alice).Select(Function(e) e("summary").ToString())))
        End Using
    End Sub

    ''' <summary>PWD is decrypted by modAF; when that gives nothing, PASSWORD is used.</summary>
    <Theory, InlineData("pn", "", True), InlineData("", "pn", True), InlineData("falsch", "pn", False)>
    Public Sub Encrypted_ini_password_is_used_before_the_plain_one(pwd As String, password As String, synced As Boolean)
        ' Three cases: a correct encrypted PWD alone syncs, an empty PWD falls back to PASSWORD,
        ' and a wrong encrypted PWD is expected to be used ahead of a correct PASSWORD, so nothing
        ' syncs.
        Using host = NewHost()
            Dim key = "SQLServer_PWD"
            ' Each character of pwd is XORed with the key character at the same index modulo the
            ' key's 13 characters, then its UTF-8 bytes are Base64-encoded; an empty pwd writes an
            ' empty PWD.
            Dim xored = New String(pwd.Select(Function(c, i) ChrW(AscW(c) Xor AscW(key(i Mod key.Length)))).ToArray())
            host.WriteIni("PWD=" & If(pwd = "", "", Convert.ToBase64String(Encoding.UTF8.GetBytes(xored))) & vbLf & "PASSWORD=" & password)
            host.Calendar(Alice) = New JArray(Host.GoogleEvent("ev1", Alice, host.Tomorrow.AddHours(9), host.Tomorrow.AddHours(10), "Termin", Date.Now))

            ' A refused sign-in to MySQL shows a message and waits; the rows tell the result.
            Dim program = host.Start(1)
            ' The process tree is killed after 15 seconds so a waiting message cannot block the
            ' test.
            If Not program.WaitForExit(15000) Then program.Kill(True)

            ' One imported row shows the sign-in to MySQL succeeded; zero shows it was refused.
            Assert.Equal(If(synced, 1L, 0L), CLng(host.Execute("SELECT COUNT(*) FROM kalendertermine")))
        End Using
    End Sub

End Class
