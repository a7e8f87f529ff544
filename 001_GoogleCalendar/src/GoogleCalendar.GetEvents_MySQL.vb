' Pulls the events of one Google calendar into the MySQL table kalendertermine and, where the
' database copy is newer, writes it back to Google. GetEvents_MySql lists events in a window that
' runs from a configurable number of days back to MonthsToSync months ahead. It keeps only events
' with a start time that the calendar owner organized, and looks each one up by its Google ID.
' Unknown events are inserted and cancelled ones are soft-cancelled. For known events, the Updated
' stamps decide whether Google overwrites the row, only the sync stamp changes, or the row is
' pushed to Google. The shared fields service, Msg, MonthsToSync and skipGoogleAccount carry the
' client, the status text, the window and a failure flag; series rules, instances, attendees and
' logging are left to helper methods of the class.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports MySql.Data.MySqlClient
Imports System.Threading

Partial Public Class GoogleCalendar
    Inherits Form

    ''' <summary>
    ''' Syncs one calendar (Cal_ID) for the employee MitarbNr. SyncTime is stamped into every row it
    ''' touches. StartTime only guards the push-to-Google branch. A single Try wraps the whole run,
    ''' so an uncaught error in one event's database work ends the loop for all the events after it.
    ''' </summary>
    Private Sub GetEvents_MySql(ByVal MitarbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As DateTime, ByVal StartTime As DateTime)
        Try
            ' Msg is shared status text; it is replaced at each step, so only the latest message
            ' is visible.
            Msg = Cal_ID & ": Warten auf die Rückmeldung von Google ..."
            Dim request As EventsResource.ListRequest = service.Events.List(Cal_ID)
            Dim intSyncTage As Long = 0

            ' The day count comes from the Stdrdwerte row whose feld is Google_KalenderSyncTage.
            ' If the value is missing or not a number, TryParse leaves 0 and the default below
            ' applies.
            Long.TryParse(GetValueFromTable_MySQL("Stdrdwerte", "Wert", "feld = 'Google_KalenderSyncTage'", MySqlAdressen), intSyncTage)

            ' A zero setting means three days back.
            If intSyncTage = 0 Then
                intSyncTage = -3
            End If

            ' Positive and negative settings both mean days in the past: a setting of 7 becomes
            ' -7, so TimeMin is now minus seven days, and a setting of -7 is used unchanged.
            If intSyncTage > 0 Then
                intSyncTage = -1 * intSyncTage
            End If

            ' ShowDeleted makes Google return cancelled events too, which the cancellation branch
            ' further down needs in order to retire matching rows.
            request.TimeMin = Date.Now.AddDays(intSyncTage)
            request.ShowDeleted = True
            ' A MonthsToSync of zero or below falls back to one month ahead.
            If MonthsToSync >= 1 Then
                request.TimeMax = Date.Now.AddMonths(MonthsToSync)
            Else
                request.TimeMax = Date.Now.AddMonths(1)
            End If

            ' The page size equals the full-page threshold tested below, so a page that comes back
            ' full triggers the narrower retry.
            request.MaxResults = 2500
            Dim intCount As Integer = 0

            ' Execute returns a single page of results; Items holds at most MaxResults events.
            Dim events As IList(Of [Event]) = request.Execute().Items

            ' A full page may mean events were cut off. The window is shrunk by one month and the
            ' whole method runs again. MonthsToSync is not local, so the smaller window stays in
            ' effect after this call returns. At one month the window can shrink no further, so
            ' that full page is synced as it is.
            If events.Count >= 2500 And MonthsToSync > 1 Then
                MonthsToSync -= 1
                request = Nothing
                GetEvents_MySql(MitarbNr, Cal_ID, SyncTime, StartTime)
            Else
                ' Each event is handled on its own; database work for an event uses a fresh
                ' connection, command and DataSet.
                For Each ev As [Event] In events
                    Dim startdate As DateTime?
                    ' The null-conditional yields Nothing when Start itself is missing, so such
                    ' events fall into the skip case as well.
                    startdate = ev.Start?.DateTime
                    ' Events with no start time, i.e. all-day events and cancelled instances that come
                    ' without start data, are skipped here.
                    If startdate.HasValue = False Then
                    Else
                        ' kzOK stays False when Organizer is Nothing. Events with no organizer are
                        ' therefore skipped just like events organized by another address, and
                        ' only events whose organizer email equals Cal_ID go on.
                        Dim kzOK As Boolean = False
                        If Not ev.Organizer Is Nothing Then
                            If ev.Organizer.Email <> Cal_ID Then
                                kzOK = False
                            Else
                                kzOK = True
                            End If
                        End If

                        If kzOK = False Then
                            Continue For
                        End If

                        Dim con As MySqlConnection = Nothing
                        Dim cmd As New MySqlCommand
                        Dim da As New MySqlDataAdapter
                        Dim ds As New DataSet

                        ' The connection string is rebuilt from the shared MySQL fields for every
                        ' event; MySqlAdressen names both the database here and the settings
                        ' source used above.
                        Dim sqlCon As String = "server=" & MySqlServer & ";uid=" & MySqlUser _
                                    & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen _
                                    & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

                        ' The counter is shown before it is incremented, so the status runs from 0
                        ' to Count - 1.
                        Msg = Cal_ID & ": Prüfe Termin in Google-Kalender " & intCount & " / " & events.Count
                        intCount += 1

                        Using con
                            ' The connection opened here stays assigned to con after the block and
                            ' is opened again for the insert and attendee queries below.
                            con = New MySqlConnection(sqlCon)
                            con.Open()
                            cmd.Connection = con
                            ' Every row carrying this Google ID is loaded. More than one matching
                            ' row is possible, and the update branch loops over all of them.
                            cmd.CommandText = "Select * From kalendertermine where GoogleUID = @GoogleUID"
                            da.SelectCommand = cmd
                            da.SelectCommand.Parameters.Add("@GoogleUID", MySqlDbType.VarChar, 250).Value = ev.Id
                            ' Fill leaves table 0 in ds even when no row matches, so the
                            ' Rows.Count test below works for unknown events.
                            da.Fill(ds)
                            con.Close()
                        End Using

                        'Adapter zum Aktualisieren der Daten in der DB initialisieren
                        Dim cb As New MySqlCommandBuilder(da)
                        ' The command builder derives the UPDATE used by da.Update at the end from
                        ' the SELECT above. OverwriteChanges keys that update on the row identity
                        ' only, so the row as edited here replaces whatever the table holds.
                        cb.ConflictOption = ConflictOption.OverwriteChanges
                        cb.RefreshSchema()

                        ' No row with this Google ID means a new event. A cancelled event that was
                        ' never stored is ignored rather than inserted.
                        If ds.Tables(0).Rows.Count = 0 Then
                            If ev.Status <> "cancelled" Then
                                'Neuen Eintragen in DB
                                Dim comm As New MySqlCommand
                                comm.Connection = con
                                ' LAST_INSERT_ID is appended so that ExecuteScalar below returns
                                ' the ID of the new row. That ID links recurrences, instances,
                                ' exceptions and attendees.
                                comm.CommandText = "INSERT INTO kalendertermine (LastUpdated, MitarbeiterNr, vonDatum, vonZeit, bisDatum, bisZeit, Suchbegriff, Beschreibung, GoogleUID, GoogleSyncTime, GoogleSyncMaster, GoogleEditURL, IsRecurring, ParentRecurringGUID) VALUES (@LastUpdated, @MitarbeiterNr, @vonDatum, @vonZeit, @bisDatum, @bisZeit, @Suchbegriff, @Beschreibung, @GoogleUID, @GoogleSyncTime, @GoogleSyncMaster, @GoogleEditURL, @IsRecurring, @ParentRecurringGUID); SELECT LAST_INSERT_ID();"
                                ' Google's Updated stamp is stored to whole seconds; the three-way
                                ' comparison in the update branch later reads it back as
                                ' LastUpdated.
                                comm.Parameters.AddWithValue("@LastUpdated", New DateTime(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second))
                                comm.Parameters.AddWithValue("@MitarbeiterNr", MitarbNr)

                                ' Date and time go into separate columns. The date column keeps
                                ' midnight of the day, and the time column keeps the time of day
                                ' on a fixed base date. A start at 14:30:05 stores that day at
                                ' 00:00 and the base date at 14:30:05.
                                If ev.Start.DateTime.HasValue Then
                                    comm.Parameters.AddWithValue("@vonDatum", New DateTime(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day))
                                    Dim vonzeit As New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                                    comm.Parameters.AddWithValue("@vonZeit", vonzeit)
                                Else
                                    ' For a date-only start the time column is set to 06:00.
                                    comm.Parameters.AddWithValue("@vonDatum", ev.Start.Date)
                                    Dim vonzeit As New DateTime
                                    vonzeit = New DateTime(1899, 12, 30, 6, 0, 0)
                                    comm.Parameters.AddWithValue("@vonZeit", vonzeit)
                                End If

                                If ev.End.DateTime.HasValue Then
                                    comm.Parameters.AddWithValue("@bisDatum", New DateTime(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day))
                                    Dim biszeit As New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                                    comm.Parameters.AddWithValue("@bisZeit", biszeit)
                                Else
                                    Dim bisdate As DateTime
                                    ' Google's date-only end is exclusive, so one day is
                                    ' subtracted to store the last day the event covers. An
                                    ' all-day event for a single day arrives with the next day as
                                    ' its end and is stored as ending on that same day at 22:00.
                                    bisdate = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                                    comm.Parameters.AddWithValue("@bisDatum", bisdate)
                                    Dim biszeit As New DateTime
                                    biszeit = New DateTime(1899, 12, 30, 22, 0, 0)
                                    comm.Parameters.AddWithValue("@bisZeit", biszeit)
                                End If

                                If Not ev.Summary Is Nothing Then
                                    ' Suchbegriff holds at most 50 characters. Mid is 1-based, so
                                    ' a 60-character summary keeps characters 1 to 50, and a null
                                    ' summary becomes an empty string.
                                    If ev.Summary.Length > 50 Then
                                        comm.Parameters.AddWithValue("@Suchbegriff", Mid(ev.Summary.ToString, 1, 50))
                                    Else
                                        comm.Parameters.AddWithValue("@Suchbegriff", ev.Summary.ToString)
                                    End If
                                Else
                                    comm.Parameters.AddWithValue("@Suchbegriff", "")
                                End If

                                If Not ev.Description Is Nothing Then
                                    comm.Parameters.AddWithValue("@Beschreibung", ev.Description.ToString)
                                Else
                                    comm.Parameters.AddWithValue("@Beschreibung", "")
                                End If

                                comm.Parameters.AddWithValue("@GoogleUID", ev.Id.ToString)
                                comm.Parameters.AddWithValue("@GoogleSyncTime", New DateTime(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second))
                                ' GoogleSyncMaster records which side supplied the row's state:
                                ' Google when copied from Google, Sync when both sides matched,
                                ' and PN when the row was pushed to Google.
                                comm.Parameters.AddWithValue("@GoogleSyncMaster", "Google")
                                comm.Parameters.AddWithValue("@GoogleEditURL", ev.HtmlLink.ToString)
                                ' Recurrence is set only on a series master event, so IsRecurring
                                ' marks the series row and not its individual occurrences.
                                If Not ev.Recurrence Is Nothing Then
                                    comm.Parameters.AddWithValue("@IsRecurring", True)
                                Else
                                    comm.Parameters.AddWithValue("@IsRecurring", False)
                                End If

                                Dim ParentGUID As String
                                ' An occurrence of a series carries the series' Google ID. The
                                ' parent's database GUID is looked up from it, and the series
                                ' row's LastUpdated is moved to this occurrence's Updated stamp.
                                If Not ev.RecurringEventId Is Nothing Then
                                    ParentGUID = GetKalGUID_FromGoogleUID_PN_MySQL(ev.RecurringEventId)
                                    comm.Parameters.AddWithValue("@ParentRecurringGUID", ParentGUID)
                                    SetLastUpdated_KalTermin_Serie_MySQL(ev.RecurringEventId, ev.Updated.Value)
                                Else
                                    comm.Parameters.AddWithValue("@ParentRecurringGUID", "")
                                End If
                                Try
                                    ' The connection was closed after the lookup, so it has to be
                                    ' reopened for the insert.
                                    con.Open()
                                    Dim newKalID As Integer = Convert.ToInt32(comm.ExecuteScalar())
                                    con.Close()

                                    If Not ev.Recurrence Is Nothing Then
                                        ' For a new series, the recurrence rules are stored under
                                        ' the new row ID first. Then the series' instances are
                                        ' fetched from three days back, a fixed window that does
                                        ' not depend on the configured day count, and handed to
                                        ' the instance writer along with the connection.
                                        Google2PN_AddRecurrence(newKalID, ev)

                                        Dim request2Inst As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, ev.Id)
                                        request2Inst.ShowDeleted = True
                                        request2Inst.MaxResults = 2500
                                        request2Inst.TimeMin = Date.Now.AddDays(-3)
                                        Dim eventsInst As Google.Apis.Calendar.v3.Data.Events = request2Inst.Execute
                                        Dim Instances As List(Of [Event]) = eventsInst.Items
                                        Google2PN_Add_Recurrence_Instances_MySQL(ev, Instances, newKalID, con)
                                    End If

                                    ' This runs for every inserted event, including events with no
                                    ' RecurringEventId, in which case Nothing is passed as the
                                    ' series ID.
                                    Check_RecurringEventID_InKalenderTermineExceptions_MySQL(ev.RecurringEventId, ev, newKalID)
                                    If Not ev.Attendees Is Nothing Then
                                        If ev.Attendees.Count > 0 Then
                                            ' Attendees other than the calendar owner are linked
                                            ' to the new row through their MitarbeiterNr, but only
                                            ' when their Organizer flag is absent. An attendee
                                            ' whose Organizer flag is present, whether true or
                                            ' false, is skipped.
                                            For Each attendee As EventAttendee In ev.Attendees
                                                If attendee.Email <> Cal_ID Then
                                                    If Not attendee.Organizer.HasValue Then
                                                        Dim AttID As Long = GetMitarbeiterNrFromEmail_MySQL(attendee.Email)
                                                        Add_KalenderTermineMitarbeiter_MySQL(AttID, newKalID)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Errors during the insert and its follow-up calls are logged
                                    ' with the event ID, and processing moves on to the next
                                    ' event.
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Event " & ev.Id.ToString())
                                End Try
                            End If
                        Else
                            ' listToGoogle gathers the row IDs of series masters seen in this
                            ' event's rows. They are handled only after da.Update has written the
                            ' row changes.
                            Dim listToGoogle As New List(Of Integer)
                            For Each r As DataRow In ds.Tables(0).Rows
                                ' A cancelled event is retired rather than deleted. The report
                                ' fields are cleared, both dates move back 100 years, and
                                ' GoogleUID is cleared so that later syncs no longer find the row.
                                ' The 1950 check stops a date that is already shifted from moving
                                ' further back.
                                If ev.Status = "cancelled" Then
                                    'Termin stornieren, falls storniert
                                    r.BeginEdit()
                                    r("Belegart") = DBNull.Value
                                    r("Meldedatum") = DBNull.Value
                                    r("Meldezeit") = DBNull.Value
                                    If CDate(r("vonDatum")) > CDate("01.01.1950") Then r("vonDatum") = DateAdd("yyyy", -100, CDate(r("vonDatum")))
                                    If CDate(r("bisDatum")) > CDate("01.01.1950") Then r("bisDatum") = DateAdd("yyyy", -100, CDate(r("bisDatum")))
                                    r("GoogleUID") = DBNull.Value
                                    r("GoogleSyncTime") = SyncTime
                                    r("GoogleSyncMaster") = "Google"
                                    r("GoogleEditUrl") = DBNull.Value
                                    r.EndEdit()

                                    ' A cancelled series master also loses its stored recurrence
                                    ' rules and exceptions, keyed by the row ID.
                                    If Not ev.Recurrence Is Nothing Then
                                        DeleteKalenderTerminSerie_MySQL(CInt(r("ID")))
                                        DeleteKalenderTerminSerieExceptions_MySQL(CInt(r("ID")))
                                    End If

                                    ' The same attendee filter used on insert decides which
                                    ' employee links are removed from the cancelled row.
                                    If Not ev.Attendees Is Nothing Then
                                        If ev.Attendees.Count > 0 Then
                                            For Each attendee As EventAttendee In ev.Attendees
                                                If attendee.Email <> Cal_ID Then
                                                    If Not attendee.Organizer.HasValue Then
                                                        Dim AttID As Long = GetMitarbeiterNrFromEmail_MySQL(attendee.Email)
                                                        Dim KalID As Long = 0
                                                        Long.TryParse(r("ID").ToString, KalID)
                                                        DEL_KalenderTermineMitarbeiter_MySQL(AttID, KalID)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If

                                    AddRow_OutputTable(r("ID"), r("MitarbeiterNr"))
                                Else
                                    ' Google's Updated stamp is compared with the row's
                                    ' LastUpdated. If Google is newer, Google overwrites the row;
                                    ' if they are equal, only the sync fields change; if the row
                                    ' is newer, it is sent to Google. When Updated is Nothing,
                                    ' both comparisons are not True, so the event falls into the
                                    ' send-to-Google branch.
                                    If ev.Updated > CDate(r("LastUpdated")) Then

                                        r.BeginEdit()
                                        ' The date, time, summary and description mapping matches
                                        ' the insert path, so a row updated from Google ends up
                                        ' with the same shape as a newly inserted one.
                                        r("LastUpdated") = New DateTime(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second)
                                        If ev.Start.DateTime.HasValue Then
                                            r("vonDatum") = New DateTime(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day)
                                            Dim vonzeit As New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                                            r("vonZeit") = vonzeit
                                        Else
                                            r("vonDatum") = ev.Start.Date
                                            Dim vonzeit As New DateTime
                                            vonzeit = New DateTime(1899, 12, 30, 6, 0, 0)
                                            r("vonZeit") = vonzeit
                                        End If

                                        If ev.End.DateTime.HasValue Then
                                            r("bisDatum") = New DateTime(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day)
                                            Dim biszeit As New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                                            r("bisZeit") = biszeit
                                        Else
                                            Dim bisdate As DateTime
                                            bisdate = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                                            r("bisDatum") = bisdate
                                            Dim biszeit As New DateTime
                                            biszeit = New DateTime(1899, 12, 30, 22, 0, 0)
                                            r("bisZeit") = biszeit
                                        End If

                                        If Not ev.Summary Is Nothing Then
                                            If ev.Summary.Length > 50 Then
                                                r("Suchbegriff") = Mid(ev.Summary.ToString, 1, 50)
                                            Else
                                                r("Suchbegriff") = ev.Summary.ToString
                                            End If
                                        Else
                                            r("Suchbegriff") = ""
                                        End If

                                        If Not ev.Description Is Nothing Then
                                            r("Beschreibung") = ev.Description.ToString
                                        Else
                                            r("Beschreibung") = ""
                                        End If

                                        r("GoogleSyncTime") = SyncTime
                                        r("GoogleSyncMaster") = "Google"
                                        ' GoogleUID is written again so that the row keeps the
                                        ' event's current ID.
                                        r("GoogleUID") = ev.Id
                                        r("GoogleEditUrl") = ev.HtmlLink.ToString

                                        If Not ev.RecurringEventId Is Nothing Then
                                            ' A series occurrence is flagged KzOutlookNotSync,
                                            ' linked to its parent GUID, and passed to the
                                            ' exception check together with the existing row ID.
                                            r("KzOutlookNotSync") = True
                                            Dim ParentGUID As String
                                            ParentGUID = GetKalGUID_FromGoogleUID_PN_MySQL(ev.RecurringEventId)
                                            r("ParentRecurringGUID") = ParentGUID
                                            SetLastUpdated_KalTermin_Serie_MySQL(ev.RecurringEventId, ev.Updated.Value)
                                            Check_RecurringEventID_InKalenderTermineExceptions_MySQL(ev.RecurringEventId, ev, r("ID"))
                                        End If

                                        r.EndEdit()

                                        ' For a series master, the row ID is queued for
                                        ' Google2PN_EditRecurrence after the save, and its
                                        ' instances from three days back are synced through the
                                        ' variant used for existing rows.
                                        If Not ev.Recurrence Is Nothing Then
                                            listToGoogle.Add(r("ID"))

                                            Dim request2Inst As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, ev.Id)
                                            request2Inst.ShowDeleted = True
                                            request2Inst.MaxResults = 2500
                                            request2Inst.TimeMin = Date.Now.AddDays(-3)
                                            Dim eventsInst As Google.Apis.Calendar.v3.Data.Events = request2Inst.Execute
                                            Dim Instances As List(Of [Event]) = eventsInst.Items
                                            Google2PN_Recurrence_Instances_MySQL(ev, Instances, r("ID"), con)
                                        End If
                                    ElseIf ev.Updated = CDate(r("LastUpdated")) Then
                                        'Google-SyncDate aktualisieren
                                        r.BeginEdit()
                                        r("GoogleSyncTime") = SyncTime
                                        ' When the stamps are equal, nothing but the sync time,
                                        ' the Sync marker and the edit link changes. The link is
                                        ' written only when it is missing or differs from
                                        ' Google's.
                                        r("GoogleSyncMaster") = "Sync"
                                        If IsDBNull(r("GoogleEditUrl")) Then
                                            r("GoogleEditUrl") = ev.HtmlLink.ToString
                                        Else
                                            If CStr(r("GoogleEditUrl")) <> ev.HtmlLink.ToString Then
                                                r("GoogleEditUrl") = ev.HtmlLink.ToString
                                            End If
                                        End If
                                        r.EndEdit()

                                        If Not ev.Recurrence Is Nothing Then
                                            listToGoogle.Add(r("ID"))

                                            Dim request2Inst As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, ev.Id)
                                            request2Inst.ShowDeleted = True
                                            request2Inst.MaxResults = 2500
                                            request2Inst.TimeMin = Date.Now.AddDays(-3)
                                            Dim eventsInst As Google.Apis.Calendar.v3.Data.Events = request2Inst.Execute
                                            Dim Instances As List(Of [Event]) = eventsInst.Items
                                            Google2PN_Recurrence_Instances_MySQL(ev, Instances, r("ID"), con)
                                        End If
                                    Else
                                        ' The full start and end are rebuilt from the split
                                        ' columns: the date comes from the date column and the
                                        ' time of day from the time column. Midnight of day D plus
                                        ' a time column of 09:15 gives D 09:15. vondate and
                                        ' vonZeit are reused for the end values.
                                        Dim vondate As DateTime = CDate(r("vonDatum"))
                                        Dim vonZeit As DateTime = CDate(r("vonZeit"))
                                        Dim vonKomplett As New DateTime(vondate.Year, vondate.Month, vondate.Day, vonZeit.Hour, vonZeit.Minute, vonZeit.Second)
                                        vondate = CDate(r("bisDatum"))
                                        vonZeit = CDate(r("bisZeit"))
                                        Dim bisKomplett As New DateTime(vondate.Year, vondate.Month, vondate.Day, vonZeit.Hour, vonZeit.Minute, vonZeit.Second)


                                        'Änderungen PN an Google weitergeben
                                        r.BeginEdit()
                                        r("GoogleSyncTime") = SyncTime
                                        ' The PN marker and sync time are saved through da.Update
                                        ' after the loop, whether or not the push to Google below
                                        ' succeeds.
                                        r("GoogleSyncMaster") = "PN"

                                        If IsDBNull(r("GoogleEditUrl")) Then
                                            r("GoogleEditUrl") = ev.HtmlLink.ToString
                                        Else
                                            If r("GoogleEditUrl").ToString <> ev.HtmlLink.ToString Then
                                                r("GoogleEditUrl") = ev.HtmlLink.ToString
                                            End If
                                        End If

                                        r.EndEdit()

                                        If StartTime > DateAdd("YYYY", -50, Now) Then 'Make sure that the start time is set correctly. If it is set (wrong) to a too old date it would run into an error...
                                            'Google Event updaten, wenn Termin (auch wiederkehrend) geändert wurde.
                                            Dim strLocation As String = ""

                                            'Get attendees, which are managed in the database for the appointment. Attendees, which might be only in Google, so not in DB, will not be updated!
                                            Dim comm3 As New MySqlCommand
                                            Dim da3 As New MySqlDataAdapter
                                            Dim ds3 As New DataSet

                                            comm3.Connection = con
                                            ' The employees linked to this row are loaded with
                                            ' their Google calendar addresses. Fill opens and
                                            ' closes the closed connection on its own.
                                            comm3.CommandText = "SELECT kalenderterminemitarbeiter.KalID, kalenderterminemitarbeiter.MitarbeiterNr, mitarb.GoogleCalEmail  FROM kalenderterminemitarbeiter INNER JOIN mitarb ON kalenderterminemitarbeiter.MitarbeiterNr = mitarb.Nr where KalID = " & CLng(r("ID"))
                                            da3.SelectCommand = comm3
                                            da3.Fill(ds3)


                                            ' The fetched event object is overwritten with the
                                            ' database values and then sent back whole through
                                            ' Update. Location is always sent as an empty string.
                                            ev.Summary = r("Suchbegriff").ToString
                                            ev.Description = r("Beschreibung").ToString
                                            ev.Location = strLocation

                                            ' The database holds wall-clock times, so start and
                                            ' end are sent with an explicit time zone instead of a
                                            ' UTC offset.
                                            Dim strt As New EventDateTime With {.DateTime = vonKomplett}
                                            Dim en As New EventDateTime With {.DateTime = bisKomplett}
                                            ev.Start = strt
                                            ev.End = en
                                            ev.Start.TimeZone = "Europe/Berlin"
                                            ev.End.TimeZone = "Europe/Berlin"

                                            ' ev.Attendees is replaced only when at least one
                                            ' linked employee has a non-empty Google address.
                                            ' Otherwise the attendee list that Google returned is
                                            ' sent back unchanged.
                                            If Not ds3.Tables(0) Is Nothing Then
                                                Dim att As New List(Of Google.Apis.Calendar.v3.Data.EventAttendee)
                                                For Each r3 As DataRow In ds3.Tables(0).Rows
                                                    If Not IsDBNull(r3!GoogleCalEmail) Then
                                                        If r3!GoogleCalEmail.ToString <> "" Then
                                                            Dim newAtt As New EventAttendee With {.Email = r3("GoogleCalEmail").ToString}
                                                            att.Add(newAtt)
                                                            ev.Attendees = att
                                                        End If
                                                    End If
                                                Next
                                            End If

                                            ' A series row sends its stored recurrence rules, but
                                            ' only when that list is non-empty; an empty list
                                            ' keeps Google's current rules.
                                            If r("IsRecurring") = True Then
                                                Dim EventRecurrence As List(Of String) = GetRecurrenceList_MySQL(CInt(r("ID")))
                                                If EventRecurrence.Count > 0 Then ev.Recurrence = EventRecurrence
                                            End If

                                            Try
                                                ' A 100 ms pause before each update spaces out the
                                                ' calls to the API.
                                                Thread.Sleep(100)
                                                Dim request2 As EventsResource.UpdateRequest = service.Events.Update(ev, Cal_ID, ev.Id)
                                                Dim eventnew As [Event] = request2.Execute
                                                If Not eventnew.Recurrence Is Nothing Then
                                                    ' When the updated event is a series, its instances
                                                    ' are written from the database row to Google.
                                                    PN2Google_WriteInstances_MySQL(r("ID"), eventnew.Id)
                                                End If
                                            Catch ex As Exception
                                                ' A failed update is logged with the event and
                                                ' calendar IDs, and the remaining rows still get
                                                ' processed.
                                                WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbNewLine & "EventID:" & ev.Id & vbNewLine & "CalID:" & Cal_ID)
                                            End Try
                                        End If
                                    End If
                                End If
                            Next

                            Dim strOldStack As String = String.Empty

                            Try
                                ' All edits made with BeginEdit/EndEdit in the loop above reach
                                ' MySQL here, in one Update call through the command builder's
                                ' generated UPDATE. If this throws, the queued series edits below
                                ' are skipped for this event.
                                da.Update(ds.Tables(0))
                                If listToGoogle.Count > 0 Then
                                    For i As Integer = 0 To listToGoogle.Count - 1 Step +1
                                        ' Each queued series row is passed to
                                        ' Google2PN_EditRecurrence together with the current
                                        ' event.
                                        Google2PN_EditRecurrence(listToGoogle(i), ev)
                                    Next
                                End If

                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace & "Update " & ev.Id.ToString & vbNewLine & strOldStack)
                            End Try
                        End If

                    End If
                Next
            End If
        Catch ex As Google.GoogleApiException
            ' A Google API error sets the shared skipGoogleAccount flag and shows the user a
            ' message before logging. In a narrowed retry, the flag is set inside the nested call,
            ' which then returns to the caller.
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben oder ob der Email-Account korrekt ist.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        Catch ex As Exception
            ' Any other error is only logged, and the events left on the page are not processed.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

End Class
