' Pulls one Google calendar's events for a date window and reconciles each against the Access
' table Kalendertermine, matched by GoogleUID. If the event is unknown and not cancelled, it is
' added to PN together with its series data and attendee links. If Google reports it cancelled,
' the matched rows are marked deleted. Otherwise Google's Updated stamp is compared with the row's
' LastUpdated to decide which side wins: PN is overwritten, both are marked in sync, or the row is
' pushed back to Google. The class fields service, MonthsToSync, Msg and skipGoogleAccount are
' read and written here, so calls for several calendars share them.
Imports System.Data.OleDb
Imports System.Threading
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' MitarbNr is the employee linked to newly added events. SyncTime is stamped into
    ''' GoogleSyncTime of every touched row. StartTime decides whether rows that PN wins are written
    ''' back to Google.
    ''' </summary>
    Private Sub GetEvents_Access(ByVal MitarbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date, ByVal StartTime As Date)

        Try

            ' Msg is the running status text, overwritten at each stage and per event.
            Msg = Cal_ID & ": Warten auf die Rückmeldung von Google ..."

            ' Only the first page of this list request is ever executed; no page token is
            ' followed.
            Dim request As EventsResource.ListRequest = service.Events.List(Cal_ID)
            Dim DaysPast As Long = 0

            ' The look-back in days comes from the Stdrdwerte setting Google_KalenderSyncTage in
            ' Daten.mdb. A missing or non-numeric value leaves DaysPast at 0.
            Long.TryParse(GetValueFromTable_Access("Stdrdwerte", "Wert",
                                               "feld = 'Google_KalenderSyncTage'", "Daten.mdb"), DaysPast)

            ' Zero falls back to three days back. A positive setting is negated so it always
            ' points into the past: a setting of 7 becomes -7, and -5 stays -5.
            If DaysPast = 0 Then
                DaysPast = -3
            End If

            If DaysPast > 0 Then
                DaysPast = -1 * DaysPast
            End If

            ' The window runs from DaysPast days before now to MonthsToSync months ahead. A
            ' MonthsToSync below 1 is treated as one month and is not changed.
            request.TimeMin = Date.Now.AddDays(DaysPast)
            If MonthsToSync >= 1 Then
                request.TimeMax = Date.Now.AddMonths(MonthsToSync)
            Else
                request.TimeMax = Date.Now.AddMonths(1)
            End If

            ' Deleted events are requested too, so cancelled events still reach the cancelled
            ' branch below and can mark their PN rows as deleted.
            request.ShowDeleted = True
            ' 2500 is the page size tested below. A result of exactly that size is taken as a sign
            ' that more events exist.
            request.MaxResults = 2500
            Dim i As Integer = 0
            ' Items of the first page only. Later steps rely on Count for the progress text and
            ' the overflow check.
            Dim Events As IList(Of [Event]) = request.Execute().Items

            ' On a full page the whole listing is repeated with one month less. MonthsToSync is
            ' not local, so the smaller value also holds for calendars synced later.
            ' At one month the window can shrink no further, so that full page is synced as it is.
            If Events.Count >= 2500 And MonthsToSync > 1 Then
                '' es gibt mehr als 2500 Termine im Google Kalender. Der Zeitraum ist vermutlich zu groß
                '' Wir wiederholen dieselbe Abfrage für einen Monat weniger        
                MonthsToSync = MonthsToSync - 1
                ' For example, with MonthsToSync at 4 and 2500 items, the call repeats with 3 and,
                ' if still full, with 2, down to 1.
                request = Nothing

                ' The recursive call rereads the look-back setting and does all the work. Exit Sub
                ' keeps this call from processing the oversized list as well.
                GetEvents_Access(MitarbNr, Cal_ID, SyncTime, StartTime)
                Exit Sub
            End If


            ' GoTo NextEvent acts as a continue for events that are filtered out.
            For Each calendarEvent As [Event] In Events

                ''ungültige Termine ohne Datum werden ignoriert
                If calendarEvent.Start?.DateTime Is Nothing Then
                    ' All-day events carry only Start.Date, so they are skipped here as well as
                    ' events without any start.
                    GoTo NextEvent
                End If


                ''erzeuge eine Onlyone-Datenbankverbindung in Access 
                Dim IsOrganizer As Boolean = False
                ' Events without an Organizer keep IsOrganizer False and are skipped.
                If Not IsNothing(calendarEvent.Organizer) Then
                    ' Only events organized by the calendar owner itself, whose organizer email
                    ' equals Cal_ID, are synced. Events to which this account was merely invited
                    ' are passed over.
                    If Not calendarEvent.Organizer.Email = Cal_ID Then
                        IsOrganizer = False
                    Else
                        IsOrganizer = True
                    End If

                End If

                If Not IsOrganizer Then
                    GoTo NextEvent
                End If

                ' A new connection, command, adapter and dataset are built for every event. The
                ' adapter keeps the connection for the later Update call.
                Dim conNew As System.Data.OleDb.OleDbConnection = Nothing

                Dim cmd_Termine As New OleDb.OleDbCommand,
                    da_Termine As New OleDb.OleDbDataAdapter,
                    ds_Termine As New DataSet

                ' AccessDatenpfad points to the PN database that holds Kalendertermine. This is a
                ' different file from Daten.mdb, which is read above for the settings.
                Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

                ' The counter is shown before it is incremented, so the first event reports 0 of
                ' Count.
                Msg = Cal_ID & ": Prüfe Termin in Google-Kalender " & i & " / " & Events.Count
                i += 1
                Using conNew

                    conNew = New OleDbConnection(conString)
                    ' The connection is opened only for the Fill. A DataAdapter reopens a closed
                    ' connection on its own when Update runs later.
                    conNew.Open()

                    cmd_Termine.Connection = conNew
                    cmd_Termine.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                    da_Termine.SelectCommand = cmd_Termine
                    ' OLE DB binds parameters by position, not by name, so the single parameter
                    ' fills the single placeholder.
                    da_Termine.SelectCommand.Parameters.Add("@GoogleUID", OleDb.OleDbType.VarChar, 250).Value = calendarEvent.Id.ToString
                    ' AddWithKey loads the table's primary key into the schema. The command
                    ' builder needs that key to generate UPDATE and DELETE statements for
                    ' da_Termine.
                    da_Termine.MissingSchemaAction = MissingSchemaAction.AddWithKey

                    ' This usually yields zero or one row, but every row with this GoogleUID is
                    ' handled by the loop below.
                    da_Termine.Fill(ds_Termine)
                    If conNew IsNot Nothing Then
                        conNew.Close()
                    End If
                End Using
                Dim cmdBuilder = New OleDbCommandBuilder(da_Termine)
                ' With OverwriteChanges, the generated UPDATE matches on the key only. A row
                ' changed meanwhile in PN is overwritten instead of raising a concurrency error.
                cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
                cmdBuilder.RefreshSchema()

                ' No row with this UID means the event is new to PN. Cancelled events are not
                ' created at all.
                If ds_Termine.Tables(0).Rows.Count = 0 Then
                    ''Es gibt die UID nicht in der Anwendung, also hinzufügen
                    ''Dieser Beitrag wird nicht angelegt, wenn er bereits als gelöscht angezeigt wird.

                    ''Termin wird nur in PN angelegt wenn er nicht storniert ist
                    If Not calendarEvent.Status.ToString = "cancelled" Then

                        ' The returned ID of the new Kalendertermine row is the key that the
                        ' series and attendee steps below attach to.
                        Dim EventID As Integer = GetEvents_AddEventToPN(calendarEvent, MitarbNr, SyncTime)

                        '' prüfen ob Recurrence vorliegt
                        Try
                            ' A Recurrence list marks a series master. Its rules are stored first,
                            ' then its instances are fetched and added under the same EventID.
                            If Not calendarEvent.Recurrence Is Nothing Then
                                ''calenderEvent ist Masterevent

                                Google2PN_AddRecurrence(EventID, calendarEvent)

                                ''AddNew Instances

                                Dim aRequest As EventsResource.InstancesRequest =
                                    service.Events.Instances(Cal_ID, calendarEvent.Id)

                                ' The instance window always starts three days back, regardless of
                                ' the Google_KalenderSyncTage setting, and only the first 2500
                                ' instances are read.
                                aRequest.ShowDeleted = True
                                aRequest.MaxResults = 2500
                                aRequest.TimeMin = Date.Now.AddDays(-3)

                                Dim serienInstanzen As List(Of [Event])
                                Dim aEvents As Events
                                aEvents = aRequest.Execute
                                serienInstanzen = aEvents.Items

                                ''AddNew Instance 
                                Google2PN_Add_Recurrence_Instances_Access_DAO(calendarEvent, serienInstanzen, EventID, conNew)
                            End If

                            ' This runs for every new event; RecurringEventId is Nothing unless
                            ' the event is an instance of a series.
                            Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(
                                calendarEvent.RecurringEventId, calendarEvent, EventID)

                            '' Prüfen ob Teilnehmer des Events vorhanden sind, die als Mitarbeiter in einem PN Kalender gesetzt sind
                            If Not calendarEvent.Attendees Is Nothing Then
                                ' Attendees other than the owner, and without an explicit
                                ' Organizer flag, are linked to the new row through the employee
                                ' number found for their email.
                                If calendarEvent.Attendees.Count > 0 Then
                                    ''einen Eventteilnehmer auslesen, der nicht mit Calendar_ID (Owner) übereinstimmt
                                    For Each EventAttendee As EventAttendee In calendarEvent.Attendees
                                        If Not EventAttendee.Email = Cal_ID Then
                                            ''prüfen ob organizer > dann OCMaster=true und damit Mitarbeiter überspringen
                                            If Not EventAttendee.Organizer.HasValue Then
                                                Dim EventAttendeeMitarbNr As Long = GetMitarbeiterNrFromEmail_Access(EventAttendee.Email)

                                                Add_KalenderTermineMitarbeiter_Access(EventAttendeeMitarbNr, EventID)

                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure in these follow-up steps is only logged. The event row
                            ' added by GetEvents_AddEventToPN stays in PN.
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Event " & calendarEvent.Id.ToString)
                        End Try

                    End If
                Else
                    ''zu löschende Einträge sind nach einem Google-Sync wirklich gelöscht
                    ''die Löschmarkierung in PN erfolgt normalerweise durch das PN2Google-Sync
                    ''wird im PN2Google-Sync (Exchange) eine Terminserie gelöscht, so kann das Löschdatum im Masterobjekt 
                    ''älter sein als das Löschdatum die Exceptions
                    Dim ID_Array_Termine_EditRecurrence_Instances As New List(Of Integer)

                    ' Google's cancelled status wins outright. Otherwise Updated against
                    ' LastUpdated picks the direction: newer in Google updates PN, equal marks
                    ' both as synced, and anything else pushes PN to Google. A missing Updated
                    ' makes both comparisons false and so lands in the last case.
                    For Each row As DataRow In ds_Termine.Tables(0).Rows
                        ''
                        '' Status = cancelled --> Google löscht den Termin
                        ''Updated = geändert am...(auch bei Komentar) kann auch größer sein als LastUpdated
                        ''LastUpdated: Mastobjekte werden nur bei einer Serienänderung aktualisiert
                        ''Der Instanzen werden in Google einzeln geändert:Lasen sich nur einzeln in PN aktualisieren
                        If calendarEvent.Status.ToString = "cancelled" Then

                            ' Row edits here are only held in the DataSet. They reach the database
                            ' in the single da_Termine.Update after the loop.
                            row.BeginEdit()

                            ' Clearing the booking type and report fields, and the dates below,
                            ' marks the row as deleted in PN without removing it.
                            row.Item("Belegart") = DBNull.Value
                            row.Item("Meldedatum") = DBNull.Value
                            row.Item("Meldezeit") = DBNull.Value

                            ''#8 Datenbereiningung
                            ''Google-Datum Terminserie ist immer Datum = Null
                            ''AddNew-EinzelTermin 
                            ''Date1 = Date2 >> 0
                            ''edit Nachbearbeitung Gelöschter Termine in der Terminserie im Google-Kalender werden im Power Note Termin Serie zu Einzelterminen umgewandelt
                            ''>> Das VBA-Script löschte immer die angelegten Gelöschten Termine (Exceptions) aus der Datenbank.


                            If CDate(row.Item("vonDatum")) > CDate("01.01.1950") Then _
                             row.Item("vonDatum") = DateAdd("yyyy", -100, CDate(row.Item("vonDatum")))

                            ' Dates after the 1950 threshold are moved back 100 years, so year Y
                            ' becomes Y-100. Dates at or before the threshold are left alone, so a
                            ' row is not shifted twice.
                            If CDate(row.Item("bisDatum")) > CDate("01.01.1950") Then _
                                 row.Item("bisDatum") = DateAdd("yyyy", -100, CDate(row.Item("bisDatum")))


                            ' Clearing GoogleUID means this row no longer matches the select
                            ' above, so later syncs treat it as unknown to Google.
                            row.Item("GoogleUID") = DBNull.Value
                            row.Item("GoogleSyncTime") = SyncTime
                            row.Item("GoogleSyncMaster") = "Google"
                            row.Item("GoogleEditUrl") = DBNull.Value
                            row.EndEdit()

                            ''DONE: gelöschte Serientermine müssen aus den Exceptiontables gelöscht werden
                            If Not calendarEvent.Recurrence Is Nothing Then
                                '' 1. KalenderTermin-Serie und alle Ausnahmen in beiden Tables löschen
                                DeleteKalenderTerminSerie_Access(CInt(row.Item("ID")))
                                '' 2. alle Ausnahmen löschen
                                DeleteKalenderTerminSerieExceptions_Access(CInt(row.Item("ID")))

                            End If


                            '' Prüfen ob verknüpfte Mitarbeiter aus den Teilnehmerdataen in Google vorhanden sind_Löschen für gelöschte Termine
                            If Not calendarEvent.Attendees Is Nothing Then
                                ' The same attendee filter as for new events, here removing each
                                ' attendee's employee link from the row. A non-numeric ID yields
                                ' 0.
                                If calendarEvent.Attendees.Count > 0 Then
                                    ''einen Eventteilnehmer auslesen, der nicht mit Calendar_ID (Owner) übereinstimmt

                                    For Each EventAttendee As EventAttendee In calendarEvent.Attendees
                                        If Not EventAttendee.Email = Cal_ID Then
                                            ''prüfen ob organizer > dann OCMaster=true und damit Mitarbeiter überspringen
                                            If Not EventAttendee.Organizer.HasValue Then
                                                Dim EventAttendeeMitarbNr As Long = GetMitarbeiterNrFromEmail_Access(EventAttendee.Email)
                                                Dim EventID As Long = 0
                                                Long.TryParse(row.Item("ID").ToString, EventID)
                                                DEL_KalenderTermineMitarbeiter_Access(EventAttendeeMitarbNr, EventID)
                                            End If
                                        End If
                                    Next

                                End If
                            End If


                            ''DONE: Ausgabe in Outputtable
                            AddRow_OutputTable(
                                CInt(row.Item("ID")),
                                CInt(row.Item("MitarbeiterNr")))

                        ElseIf calendarEvent.Updated > CDate(row.Item("LastUpdated")) Then
                            ''e) Beide Kalender haben keine Änderung, nur der Kommentar wurde 
                            ''Google Eintrag ist neuer als der in PN, also Termin in PN aktualisieren

                            ''DONE: Editieren des Eintrags

                            row.BeginEdit()
                            ' The stored stamp is truncated to whole seconds; milliseconds of
                            ' Updated are dropped.
                            row.Item("LastUpdated") = New Date(calendarEvent.Updated.Value.Year,
                                calendarEvent.Updated.Value.Month, calendarEvent.Updated.Value.Day,
                                calendarEvent.Updated.Value.Hour, calendarEvent.Updated.Value.Minute,
                                calendarEvent.Updated.Value.Second)

                            Dim GoogleDateTime As Date

                            ''#2 Vergleichen auf Datumsunterschied, wenn Google DateTime - nur Änderung wenn benötigt
                            If Not IsNothing(calendarEvent.Start.DateTime) Then

                                ' Timed events are split into a date part and a time part. The
                                ' time is placed on the Access base date, the form in which Access
                                ' stores time-only values.
                                GoogleDateTime = calendarEvent.Start.DateTime
                                row.Item("vonDatum") = New Date(GoogleDateTime.Year,
                                       GoogleDateTime.Month, GoogleDateTime.Day)
                                row.Item("vonZeit") = New Date(1899, 12, 30, GoogleDateTime.Hour, GoogleDateTime.Minute, GoogleDateTime.Second)
                            Else
                                ' An all-day start gets the fixed time 06:00.
                                row.Item("vonDatum") = calendarEvent.Start.Date
                                row.Item("vonZeit") = New Date(1899, 12, 30, 6, 0, 0)
                            End If


                            If Not IsNothing(calendarEvent.End.DateTime) Then
                                GoogleDateTime = calendarEvent.End.DateTime
                                row.Item("bisDatum") = New Date(GoogleDateTime.Year,
                                           GoogleDateTime.Month, GoogleDateTime.Day)
                                row.Item("bisZeit") = New Date(1899, 12, 30, GoogleDateTime.Hour, GoogleDateTime.Minute, GoogleDateTime.Second)
                            Else
                                ' Google's all-day end date is exclusive. A one-day event on day D
                                ' ends on D+1, so bisDatum becomes D, with the fixed time 22:00.
                                Dim DatumBisMinusEintag As Date = DateAdd(DateInterval.Day, -1, CType(calendarEvent.End.Date, Date))
                                row.Item("bisDatum") = DatumBisMinusEintag
                                row.Item("bisZeit") = New Date(1899, 12, 30, 22, 0, 0)
                            End If

                            ' Suchbegriff holds at most 50 characters: an 80-character summary
                            ' keeps its first 50, and a missing summary becomes an empty string.
                            If Not IsNothing(calendarEvent.Summary) Then

                                If calendarEvent.Summary.Length > 50 Then

                                    row.Item("Suchbegriff") = Mid(calendarEvent.Summary, 1, 50)
                                Else
                                    row.Item("Suchbegriff") = calendarEvent.Summary.ToString
                                End If
                            Else
                                row.Item("Suchbegriff") = ""
                            End If

                            If Not IsNothing(calendarEvent.Description) Then
                                row.Item("Beschreibung") = calendarEvent.Description.ToString
                            Else
                                row.Item("Beschreibung") = ""
                            End If

                            ' GoogleSyncMaster records which side won this sync: Google here, Sync
                            ' for equal stamps, PN for the push branch.
                            row.Item("GoogleSyncTime") = SyncTime
                            row.Item("GoogleSyncMaster") = "Google"

                            ''Zusatzfiled um bei Google-Sync ein Update auszugeben
                            row.Item("GoogleUID") = calendarEvent.Id.ToString
                            ''Zusatzfiled um bei Google-Sync ein Update auszugeben
                            row.Item("GoogleEditUrl") = calendarEvent.HtmlLink.ToString


                            ''GUID von Event als Exception auf die KalGUID des Masterobjekts kopieren
                            If Not calendarEvent.RecurringEventId Is Nothing Then

                                ' Instances of a series are flagged KzOutlookNotSync and tied to
                                ' their master. The master's KalGUID is looked up by the series ID
                                ' and copied into ParentRecurringGUID.
                                row.Item("KzOutlookNotSync") = True

                                Dim MasterKalGUID As String = GetKalGUID_FromGoogleUID_PN_Access(calendarEvent.RecurringEventId)
                                row.Item("ParentRecurringGUID") = MasterKalGUID
                                ' The master's LastUpdated is advanced to this instance's stamp,
                                ' and the instance is registered as an exception of the series.
                                SetLastUpdated_KalTermin_Serie_Access_DAO(calendarEvent.RecurringEventId, calendarEvent.Updated.Value)

                                '' ID aus der KalenderRecurrence anhand des Recurrence-Ids aufsuchen und als Exception in KalenderTermineException eintragen
                                Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(calendarEvent.RecurringEventId, calendarEvent, CInt(row.Item("ID")))

                            End If
                            ' The row is closed before the series handling, which works on the
                            ' instances through separate helpers.
                            row.EndEdit()
                            ''DONE: Wenn es sich um einen Wiederholungstermin als SERIE handelt, dann kann ein LastUpdated nur durch 
                            '' eine Serienänderung als ganzes vorkommen. Das bedeutet, nur die Serienänderung muss hergestellt werden. 
                            ''  - der zugehörige ANhang bleibt unberührt!
                            ''  - Deshalb ist hier sehr gut eine automatische Datenbereinigung möglich !
                            If Not calendarEvent.Recurrence Is Nothing Then
                                ''hinzufügen damit enddate hochgeschrieben wird
                                ID_Array_Termine_EditRecurrence_Instances.Add(CInt(row.Item("ID")))


                                ' For a changed master, its ID is queued for
                                ' Google2PN_EditRecurrence after the commit. Its instances from
                                ' three days back are fetched and matched against the row's Guid.
                                Dim aRequest As EventsResource.InstancesRequest =
                                   service.Events.Instances(Cal_ID, calendarEvent.Id)

                                aRequest.ShowDeleted = True
                                aRequest.MaxResults = 2500
                                aRequest.TimeMin = Date.Now.AddDays(-3)

                                Dim serienInstanzen As List(Of [Event])
                                Dim aEvents As Events = aRequest.Execute()
                                serienInstanzen = aEvents.Items

                                ''EditInstance(s)
                                Dim GUID = row.Item("Guid").ToString
                                GUID.Replace("{", "")
                                GUID.Replace("}", "")
                                GUID.Replace(" ", "")
                                Google2PN_Recurrence_Instances_Access_DAO(calendarEvent, serienInstanzen, GUID)

                            End If

                        ElseIf calendarEvent.Updated = CDate(row.Item("LastUpdated")) Then
                            '' c) Beide Kalender hatten noch gleichen Stand

                            row.BeginEdit()
                            row.Item("GoogleSyncTime") = SyncTime
                            row.Item("GoogleSyncMaster") = "Sync"
                            ' The edit link is refreshed when it is empty or differs from Google's
                            ' current HtmlLink. Otherwise the row keeps its value.
                            If IsDBNull(row.Item("GoogleEditUrl")) Then
                                row.Item("GoogleEditUrl") = calendarEvent.HtmlLink.ToString
                            ElseIf Not CStr(row.Item("GoogleEditUrl")) = calendarEvent.HtmlLink.ToString Then
                                row.Item("GoogleEditUrl") = calendarEvent.HtmlLink.ToString
                            End If

                            row.EndEdit()

                            ' Unchanged series masters are still queued, and their instances are
                            ' re-read, exactly as in the newer-in-Google branch.
                            If Not calendarEvent.Recurrence Is Nothing Then
                                ''hinzufügen damit enddate hochgeschrieben wird
                                ID_Array_Termine_EditRecurrence_Instances.Add(CInt(row.Item("ID")))


                                Dim aRequest As EventsResource.InstancesRequest =
                                   service.Events.Instances(Cal_ID, calendarEvent.Id)

                                aRequest.ShowDeleted = True
                                aRequest.MaxResults = 2500
                                aRequest.TimeMin = Date.Now.AddDays(-3)

                                Dim serienInstanzen As List(Of [Event])
                                Dim aEvents As Events = aRequest.Execute()
                                serienInstanzen = aEvents.Items

                                ''EditInstance(s)
                                Dim GUID = row.Item("GUID").ToString
                                GUID.Replace("{", "")
                                GUID.Replace("}", "")
                                GUID.Replace(" ", "")
                                Google2PN_Recurrence_Instances_Access_DAO(calendarEvent, serienInstanzen, GUID)

                            End If

                        Else

                            '' PN Eintrag - Startzeitpunkt ermitteln
                            Dim dt As Date = row.Item("vonDatum")
                            ' The PN start and end are rebuilt from the separate date and time
                            ' columns into full DateTime values for Google.
                            Dim tm As Date = row.Item("vonZeit")
                            Dim Start As New Date(dt.Year, dt.Month, dt.Day, tm.Hour, tm.Minute, tm.Second)

                            '' PN Eintrag - Endzeitpunkt ermitteln
                            dt = row.Item("bisDatum")
                            tm = row.Item("bisZeit")
                            Dim Ende As New Date(dt.Year, dt.Month, dt.Day, tm.Hour, tm.Minute, tm.Second)

                            ' Marks PN as the winner before any write to Google is tried, so the
                            ' row is stamped even if the Google update fails.
                            row.BeginEdit()
                            row.Item("GoogleSyncTime") = SyncTime
                            row.Item("GoogleSyncMaster") = "PN"
                            If IsDBNull(row.Item("GoogleEditUrl")) Then
                                row.Item("GoogleEditUrl") = calendarEvent.HtmlLink.ToString
                            ElseIf Not CStr(row.Item("GoogleEditUrl")) = calendarEvent.HtmlLink.ToString Then
                                row.Item("GoogleEditUrl") = calendarEvent.HtmlLink.ToString
                            End If

                            row.EndEdit()

                            ''Datenbankübeschreibung nur Editieren wenn Sync-Date größer als das aktuelle Datum minus 50Jahre (wird aktualisierdianamsch angezeigt)
                            If StartTime > DateAdd("YYYY", -50, Now()) Then
                                '' prüfen ob KalenderTermineMitarbeiter sich geändert hat

                                Dim Ort As String = ""

                                ' This block runs only when StartTime lies within the last 50
                                ' years. Only then is the PN row written back to Google.
                                Dim cmd As New OleDbCommand,
                                      da As New OleDbDataAdapter,
                                      ds As New DataSet

                                cmd.Connection = conNew
                                ' Reads the employees linked to this row together with their
                                ' Google calendar emails, to be sent as attendees.
                                cmd.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr where KalID = @KalID"
                                cmd.Parameters.Add("@KalID", OleDbType.Integer).Value = CLng(row.Item("ID"))
                                da.SelectCommand = cmd
                                da.Fill(ds)


                                calendarEvent.Summary = row.Item("Suchbegriff").ToString
                                calendarEvent.Description = row.Item("Beschreibung").ToString
                                ' Location is sent as an empty string, replacing any location
                                ' stored in Google.
                                calendarEvent.Location = Ort
                                calendarEvent.Start = New EventDateTime() With {.DateTime = Start}
                                calendarEvent.End = New EventDateTime() With {.DateTime = Ende}
                                ' Both ends are sent as local times in the Europe/Berlin zone.
                                calendarEvent.Start.TimeZone = "Europe/Berlin"
                                calendarEvent.End.TimeZone = "Europe/Berlin"

                                ''prüfen ob Mitarbeiter invitiert sind
                                If Not ds.Tables(0) Is Nothing Then
                                    For Each dra As DataRow In ds.Tables(0).Rows
                                        ' Linked employees with a null or empty GoogleCalEmail are
                                        ' not sent as attendees.
                                        If Not IsDBNull(dra.Item("GoogleCalEmail")) Then
                                            If Not dra.Item("GoogleCalEmail").ToString = "" Then
                                                Dim MitarbeiterBearbeiternEmail As New List(Of EventAttendee)
                                                MitarbeiterBearbeiternEmail.Add(
                                                    New EventAttendee() With {.Email = dra.Item("GoogleCalEmail").ToString})
                                                calendarEvent.Attendees = MitarbeiterBearbeiternEmail
                                            End If
                                        End If
                                    Next
                                End If


                                ' For rows marked as recurring, the stored recurrence rules
                                ' replace the event's list, but only when at least one rule is
                                ' found.
                                If row.Item("IsRecurring") = True Then
                                    Dim Recurrence As List(Of String)
                                    Recurrence = GetRecurrenceList_Access(CInt(row.Item("ID")))
                                    If Recurrence.Count > 0 Then
                                        calendarEvent.Recurrence = Recurrence
                                    End If
                                End If

                                Try
                                    ' A pause of 100 ms comes before each Update request, spacing
                                    ' out successive writes to the API.
                                    Thread.Sleep(100)
                                    Dim updatedEvent As [Event] =
                                        service.Events.Update(calendarEvent, Cal_ID, calendarEvent.Id).Execute()

                                    If Not updatedEvent.Recurrence Is Nothing Then

                                        ' When Google returns a series, its instances are written
                                        ' back using the PN row ID and the event ID.
                                        PN2Google_WriteInstances_Access(CInt(row.Item("ID")), updatedEvent.Id)

                                    End If

                                Catch ex As Exception
                                    ' A failed push is logged per event; the loop goes on with the
                                    ' next row.
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & calendarEvent.Id.ToString() & vbCrLf & "Suchbegriff: " & calendarEvent.Summary.ToString())
                                End Try

                            End If

                        End If
                    Next


                    ' One Update writes all row edits of this event through the generated
                    ' commands.
                    Try
                        ''Jetzt Termin in Commit
                        da_Termine.Update(ds_Termine.Tables(0))
                        If ID_Array_Termine_EditRecurrence_Instances.Count > 0 Then
                            ''erster Termin in Instance-Edit
                            For Step_No = 0 To ID_Array_Termine_EditRecurrence_Instances.Count - 1
                                ' Queued series IDs are processed only after the commit, each with
                                ' this same calendarEvent.
                                Google2PN_EditRecurrence(
                                    ID_Array_Termine_EditRecurrence_Instances.Item(Step_No), calendarEvent)
                            Next
                        End If

                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbCrLf & "Google_UID : " & calendarEvent.Id.ToString() & vbCrLf & "Suchbegriff: " & calendarEvent.Summary.ToString())
                    End Try

                End If
' Target of the skips above; continues with the next event.
NextEvent:
            Next

            ' Reached only when the whole event list was processed without an escaping exception.
            Msg = Cal_ID & ": Bitte warten ..."
        Catch gae As Google.GoogleApiException
            ' skipGoogleAccount tells the caller to skip this account after an API or login error.
            ' The message names Cal_ID so the user can check the token or the email.
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben oder ob der Email-Account korrekt ist.")
            WriteErrorLog(gae.Message & "_" & gae.StackTrace)
            Exit Sub

        Catch rae As Google.Apis.Auth.OAuth2.Responses.TokenResponseException
            ' A token refresh failure is treated like an API error: the account is skipped and the
            ' user is told to check the token.
            skipGoogleAccount = True
            MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")
            WriteErrorLog(rae.Message & "_" & rae.StackTrace)
            Exit Sub

        Catch ex As Exception
            Dim ExMessage As String

            ExMessage = ex.Message

            ' The 404 text only triggers a debug print. Every other exception takes the same path,
            ' and all of them are logged.
            If ExMessage = "Google.Apis.Requests.RequestError  Not Found [404]  Errors [   Message[Not Found] Location[ - ] Reason[notFound] Domain[global]  ]  " Then
                Debug.Print("ex")
            End If
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

End Class
