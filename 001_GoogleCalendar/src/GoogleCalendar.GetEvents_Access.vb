Imports System.Data.OleDb
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

#Region "Kalendersync Access-Datenbank"
    'Ruft alle Kalendertermine des Google-Kalenders im eingestellten Zeitraum ab und gleicht sie mit den Kalenderterminen der Access-Datenbank ab
    Private Sub GetEvents_Access(ByVal MitarbNr As Long, ByVal Cal_ID As String, ByVal SyncTime As Date, ByVal StartTime As Date)

        ' Runs once per Google calendar. Each event is matched to a local row by GoogleUID and is
        ' then added, marked deleted, taken over from Google or sent back to Google, depending on
        ' which side changed last.
        Try
            Msg = Cal_ID & ": Warten auf die Rückmeldung von Google ..."
            'basierend auf    http://code.google.com/intl/de-DE/apis/calendar/data/2.0/developers_guide_protocol.html

            ' Define request parameters.
            Dim request As EventsResource.ListRequest = service.Events.List(Cal_ID)

            Dim Tage As Long = 0
            ' Google_KalenderSyncTage gives how many days back the window starts. A missing,
            ' unreadable or 0 value means 3 days. The sign is ignored, so 7 and -7 both start the
            ' window 7 days ago.
            Long.TryParse(GetValueFromTable_Access("Stdrdwerte", "Wert", "feld = 'Google_KalenderSyncTage'", "Daten.mdb"), Tage)
            If Tage = 0 Then
                'Standard nehmen
                Tage = -3
            End If
            If Tage > 0 Then
                Tage = -1 * Tage
            End If
            request.TimeMin = DateTime.Now.AddDays(Tage)

            'Die Zeitspanne stellen wir nun Monatsweise im Formular ein
            If MonthsToSync >= 1 Then
                ' The window ends MonthsToSync months ahead, or one month ahead when that value is
                ' below 1.
                request.TimeMax = DateTime.Now.AddMonths(MonthsToSync)
            Else
                request.TimeMax = DateTime.Now.AddMonths(1)
            End If
            ' Deleted events are included so that a cancellation in Google can be carried into the
            ' local row.
            request.ShowDeleted = True

            request.MaxResults = 2500

            'Termine aus Google-Kalender holen
            Dim i = 0 'Zähler
            Dim Termine As IList(Of Google.Apis.Calendar.v3.Data.Event) = request.Execute.Items 'Alle Termine aus Google holen

            ' The list call reads a single page of at most 2500 events. A full page means events
            ' may be cut off, so the window is shortened by one month and the whole method starts
            ' over. MonthsToSync is a field, so the shorter window also applies to later calls.
            ' At one month the window can shrink no further, so that full page is synced as it is.
            If Termine.Count >= 2500 And MonthsToSync > 1 Then
                MonthsToSync -= 1
                request = Nothing
                GetEvents_Access(MitarbNr, Cal_ID, SyncTime, StartTime)
                Exit Sub
            End If

            For Each Item In Termine

                ' Events whose start has no DateTime value, which Google uses for all-day events,
                ' are not synced.
                If Item.Start?.DateTime Is Nothing Then
                    'mit folgendem haben wir bei Serientermin festgestellt, dass Satr bzw. Enddatumwert nicht lasdbar war. Google-Startdatum sollte immer vorhanden sein
                Else

                    Dim boolOrganizer As Boolean = False
                    ' An event without organizer data also stays False and is skipped. Only events
                    ' organized by the calendar's own address are synced.
                    If Item.Organizer IsNot Nothing Then
                        If Item.Organizer.Email <> Cal_ID Then
                            'Nur Termine anzeigen, deren Organizer ich bin
                            boolOrganizer = False
                        Else
                            boolOrganizer = True
                        End If
                    End If
                    If boolOrganizer = False Then
                        Continue For
                    End If

                    'Prüfen, ob der Termin bereits in Probenplaner eingetragen ist
                    Dim MyConnection As OleDbConnection = Nothing
                    Dim aCommand As New OleDbCommand
                    Dim MyDataAdapter As New OleDbDataAdapter
                    Dim myDataSet As New DataSet
                    Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

                    'Manchmal kam diese Fehlermeldung im Zusammenhang mit dem Alltime-Update beim Öffnen der Verbindung: System.Data.OleDb.OleDbException: Das Schlüsselfeld 'ID' kann keine Nullwerte enthalten.

                    Msg = Cal_ID & ": Prüfe Termin in Google-Kalender " & i & " / " & Termine.Count
                    i += 1
                    Using MyConnection
                        MyConnection = New OleDbConnection(ConnectionString)
                        MyConnection.Open()

                        'Check, ob Termin bereits als Aufzeichnung in Probenplaner besteht:

                        aCommand.Connection = MyConnection
                        ' OLE DB matches parameters by position, not by name; the single parameter
                        ' added below fills the one placeholder.
                        aCommand.CommandText = "Select * From Kalendertermine where GoogleUID = @GoogleUID"
                        MyDataAdapter.SelectCommand = aCommand
                        'Variabelen deklarieren (bezüglich Fill)
                        'With... Dim MyDataAdapter beim ersten Durchgang ohne Primärschlüssel,
                        'deshalb Missing Exception. Deshalb MissingSchemaAction.AddWithKey, 
                        'damit Primärschlüssel übergeben wird.
                        '----------------
                        MyDataAdapter.SelectCommand.Parameters.Add("@GoogleUID", OleDbType.VarChar, 250).Value = Item.Id.ToString
                        MyDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey


                        'Füllen der Tabelle 
                        MyDataAdapter.Fill(myDataSet)
                        ' The Using statement captured MyConnection while it was still Nothing, so
                        ' this Close is what closes the connection opened above.
                        If MyConnection IsNot Nothing Then
                            MyConnection.Close()
                        End If
                    End Using
                    ' Built after the connection is closed. The commands it makes are used by
                    ' MyDataAdapter.Update at the end, which opens the connection again by itself.
                    Dim MyCommandBuilder As New OleDbCommandBuilder(MyDataAdapter) 'Building the CommandBuilder gives the DataAdapter the ability to create the appropriate command objects for table updates based on the Select command.
                    ' Update and delete commands then match on the primary key only, so values
                    ' changed in the database meanwhile are overwritten.
                    MyCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
                    MyCommandBuilder.RefreshSchema()

                    ' No local row exists. A new Google event is added, while a cancelled one is
                    ' ignored because there is nothing to delete.
                    If myDataSet.Tables(0).Rows.Count = 0 Then
                        'Noch nicht vorhanden. Kommt Termin aus PN?

                        If Item.Status.ToString = "cancelled" Then

                            'Wenn Termin gleichzeitig in Outlook gelöscht wird
                            'Passiert bei Changenotifications in Push-Modus

                        Else
                            'neuer Termin, neue Aufzeichnung
                            Dim kID As Integer = GetEvents_AddEventToPN(Item, MitarbNr, SyncTime)
                            'Serientermine sichern
                            Try
                                ' Recurrence rules are stored first, then the instances Google
                                ' expands from the series, so the exceptions to the series are
                                ' saved under the new kID.
                                If Item.Recurrence IsNot Nothing Then
                                    Google2PN_AddRecurrence(kID, Item)

                                    'Serienterminausnahmen sichern
                                    Dim Max_Results_Groß As Boolean = False
                                    Dim neuereq As EventsResource.InstancesRequest
                                    neuereq = service.Events.Instances(Cal_ID, Item.Id)
                                    neuereq.ShowDeleted = True
                                    neuereq.MaxResults = 2500
                                    ' Instances are read from three days back, independent of the
                                    ' Google_KalenderSyncTage setting used for the main list.
                                    neuereq.TimeMin = DateTime.Now.AddDays(-3)
                                    Dim response As Events
                                    Do
                                        Try
                                            response = neuereq.Execute
                                            Exit Do
                                        Catch Exception As Exception
                                            ' The first failure retries once with MaxResults 400.
                                            ' A second failure leaves the whole method, so the
                                            ' remaining events of this run are not processed.
                                            If Max_Results_Groß = False Then
                                                neuereq.MaxResults = 400
                                                Max_Results_Groß = True
                                            Else
                                                Exit Sub
                                            End If
                                        End Try
                                    Loop

                                    Dim serienInstanzen = CType(response.Items, List(Of [Event]))

                                    Google2PN_Add_Recurrence_Instances_Access_DAO(Item, serienInstanzen, kID, MyConnection)

                                End If

                                'Serienterminausnahmen sichern von einer Serie, die es hier nicht gibt, aber ihre Ausnahmen. Dies lässt PN einen Serientermin automatisch anlegen.
                                Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(Item.RecurringEventId, Item, kID)
                            Catch ex As Exception
                                ' A failure here is only logged; attendees are still linked to the
                                ' new row.
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Event " & Item.Id.ToString)
                            End Try

                            'neue Ressource mit eintragen
                            Dim attendee As Google.Apis.Calendar.v3.Data.EventAttendee

                            If Item.Attendees IsNot Nothing Then
                                If Item.Attendees.Count > 0 Then
                                    For Each attendee In Item.Attendees
                                        ' The calendar owner is not linked as an employee. Other
                                        ' attendees are, but only those whose Organizer flag is
                                        ' not set at all. The employee number is looked up from
                                        ' the attendee email.
                                        If attendee.Email <> Cal_ID Then
                                            'Prüfen, ob Attendee ein GruppenKalender ist
                                            'Als mittelfristige Lösung: Attendees die Kalender sind, nicht übernehmen!
                                            'Das ist deshalb wichtig, weil man sonst immer im Kalender auf "change notifications" klickt und somit eine Synchronisierung startet

                                            If Not attendee.Organizer.HasValue Then
                                                'Attendee ist, not organized by the owner of this calendar

                                                Dim MitarbeiterNr As Long = GetMitarbeiterNrFromEmail_Access(attendee.Email)
                                                Add_KalenderTermineMitarbeiter_Access(MitarbeiterNr, kID)
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        End If

                    Else
                        'Termin ist bereits vorhanden. Was ist nun zu tun>

                        'Direkt am Anfang prüfen, ob Event aus Outlook gelöscht wurde. Dann löschen

                        'merken, ob eine Liste aller Serientermine, die bearbeitet werden, damit ich die Instances bearbeiten kann
                        Dim Serien As New List(Of Integer)

                        Dim oRow As DataRow

                        For Each oRow In myDataSet.Tables(0).Rows
                            If Item.Status.ToString = "cancelled" Then
                                'Google-Termin ist aus Outlook gelöscht worden. In PN auch löschen
                                oRow.BeginEdit()
                                oRow("Belegart") = DBNull.Value 'Löschen
                                oRow("Meldedatum") = DBNull.Value
                                oRow("Meldezeit") = DBNull.Value
                                ' A cancelled event keeps its row but is moved 100 years back, far
                                ' outside the synced range. Dates up to 1950 are left as they are.
                                If CDate(oRow("vonDatum")) > CDate("01.01.1950") Then
                                    oRow("vonDatum") = DateAdd("yyyy", -100, CDate(oRow("vonDatum")))
                                End If
                                If CDate(oRow("bisDatum")) > CDate("01.01.1950") Then
                                    oRow("bisDatum") = DateAdd("yyyy", -100, CDate(oRow("bisDatum")))
                                End If
                                ' With GoogleUID cleared, the row no longer matches the lookup at
                                ' the top of the loop. A later run that sees the same cancelled
                                ' event finds no row and ignores it.
                                oRow("GoogleUID") = DBNull.Value
                                oRow("GoogleSyncTime") = SyncTime
                                oRow("GoogleSyncMaster") = "Google"
                                oRow("GoogleEditUrl") = DBNull.Value
                                oRow.EndEdit()

                                If Item.Recurrence IsNot Nothing Then
                                    'Serienserie löschen
                                    DeleteKalenderTerminSerie_Access(CInt(oRow("ID")))
                                    DeleteKalenderTerminSerieExceptions_Access(CInt(oRow("ID")))
                                End If

                                'Ressourcen austragen
                                If Item.Attendees IsNot Nothing Then
                                    If Item.Attendees.Count > 0 Then
                                        For Each attendee In Item.Attendees
                                            If attendee.Email <> Cal_ID Then
                                                'Prüfen, ob Attendee ein GruppenKalender ist
                                                'Als mittelfristige Lösung: Attendees die Kalender sind, nicht übernehmen!
                                                'Das ist deshalb wichtig, weil man sonst immer im Kalender auf "change notifications" klickt und somit eine Synchronisierung startet

                                                If Not attendee.Organizer.HasValue Then
                                                    'Attendee ist, not organized by the owner of this calendar

                                                    Dim MitarbeiterNr As Long = GetMitarbeiterNrFromEmail_Access(attendee.Email)
                                                    Dim KalID As Long = 0
                                                    ' If ID does not parse, KalID stays 0.
                                                    Long.TryParse(oRow("ID").ToString, KalID)
                                                    DEL_KalenderTermineMitarbeiter_Access(MitarbeiterNr, KalID)
                                                End If
                                            End If
                                        Next

                                    End If
                                End If

                                AddRow_OutputTable(oRow("ID"), oRow("MitarbeiterNr"))

                            Else

                                'Wenn Termin in PN nicht geändert wurde, in Google aber seit SyncTime, dann Update von PN
                                If Item.Updated > oRow("LastUpdated") Then
                                    ' Google's copy was changed after the LastUpdated stored
                                    ' locally, so Google wins. Times, texts and links are copied
                                    ' into the row, and GoogleSyncMaster becomes "Google". The
                                    ' equal branch below only refreshes sync marks, and any other
                                    ' case sends the local row to Google.
                                    oRow.BeginEdit()
                                    oRow("LastUpdated") = New Date(CDate(Item.Updated).Year, CDate(Item.Updated).Month, CDate(Item.Updated).Day, CDate(Item.Updated).Hour, CDate(Item.Updated).Minute, CDate(Item.Updated).Second)

                                    If Item.Start.DateTime IsNot Nothing Then
                                        oRow("vonDatum") = New Date(CDate(Item.Start.DateTime).Year, CDate(Item.Start.DateTime).Month, CDate(Item.Start.DateTime).Day)
                                        ' Access keeps a time of day as a value on its day zero,
                                        ' 1899-12-30. Only the time part of this value matters.
                                        Dim uhrzeit As DateTime = New DateTime(1899, 12, 30, CDate(Item.Start.DateTime).Hour, CDate(Item.Start.DateTime).Minute, CDate(Item.Start.DateTime).Second)
                                        oRow("vonZeit") = uhrzeit
                                    Else
                                        'Bei einem ganztägigen Termin ist das Datum der vonZeit-Wert: item.start.date
                                        oRow("vonDatum") = CDate(Item.Start.Date)
                                        ' An all-day start has no time of day, so 06:00 is stored
                                        ' as vonZeit.
                                        Dim uhrzeit As DateTime = New DateTime(1899, 12, 30, 6, 0, 0)
                                        oRow("vonZeit") = uhrzeit

                                    End If

                                    'bisDatum eintragen
                                    If Item.End.DateTime IsNot Nothing Then
                                        oRow("bisDatum") = New Date(CDate(Item.End.DateTime).Year, CDate(Item.End.DateTime).Month, CDate(Item.End.DateTime).Day)
                                        Dim uhrzeit As DateTime = New DateTime(1899, 12, 30, CDate(Item.End.DateTime).Hour, CDate(Item.End.DateTime).Minute, CDate(Item.End.DateTime).Second)
                                        oRow("bisZeit") = uhrzeit
                                    Else
                                        ' Google gives the end of an all-day event as the day
                                        ' after its last day, so one day is subtracted. An all-day
                                        ' event on a single day D arrives with end D+1 and is
                                        ' stored with bisDatum D and bisZeit 22:00.
                                        Dim uhrzeit As DateTime = DateAdd(DateInterval.Day, -1, CDate(Item.End.Date)) 'Tag um Eins verkürzen
                                        oRow("bisDatum") = uhrzeit
                                        Dim uhrzeit2 As DateTime = New DateTime(1899, 12, 30, 22, 0, 0)
                                        oRow("bisZeit") = uhrzeit2

                                    End If
                                    If Item.Summary IsNot Nothing Then
                                        ' Suchbegriff holds at most 50 characters; a longer
                                        ' summary is cut to its first 50.
                                        If Item.Summary.Length > 50 Then
                                            oRow("Suchbegriff") = Mid(Item.Summary, 1, 50)
                                        Else
                                            oRow("Suchbegriff") = Item.Summary.ToString
                                        End If
                                    Else
                                        oRow("Suchbegriff") = ""
                                    End If
                                    If Item.Description IsNot Nothing Then
                                        oRow("Beschreibung") = Item.Description.ToString
                                    Else
                                        oRow("Beschreibung") = ""
                                    End If
                                    '------------------------

                                    oRow("GoogleSyncTime") = SyncTime
                                    oRow("GoogleSyncMaster") = "Google"
                                    oRow("GoogleUID") = Item.Id.ToString
                                    oRow("GoogleEditUrl") = Item.HtmlLink.ToString
                                    ' An event with RecurringEventId is one occurrence of a
                                    ' series. It is flagged KzOutlookNotSync and linked to the
                                    ' local GUID of its parent series.
                                    If Item.RecurringEventId IsNot Nothing Then
                                        oRow("KzOutlookNotSync") = True
                                        Dim kalGuid As String = GetKalGUID_FromGoogleUID_PN_Access(Item.RecurringEventId)
                                        oRow("ParentRecurringGUID") = kalGuid
                                        SetLastUpdated_KalTermin_Serie_Access_DAO(Item.RecurringEventId, Item.Updated.Value)
                                        'Serienterminausnahmen sichern
                                        'Wenn dieser Update-Termin eine Serienterminausnahme-Datensatz ist:
                                        Check_RecurringEventID_InKalenderTermineExceptions_Access_DAO(Item.RecurringEventId, Item, oRow("ID"))

                                    End If
                                    oRow.EndEdit()

                                    If Item.Recurrence IsNot Nothing Then
                                        ' Series IDs are collected so their rules can be updated
                                        ' from Google after the row edits are saved.
                                        Serien.Add(oRow("ID"))

                                        'Instances hinzufügen
                                        'Man könnte a) alles löschen und neu schreiben (einfach)
                                        'Oder: b) Vorhandene Items auflisten. Welche bleiben und werden aktualisiert. Welche nicht mehr vorhanden, werden gelöscht. Es werden nur die Serien initiert, deren Item selbst einen Änderungsberang hat. Die anderen dürften dann auch unveränderte Instances haben. Instances mit Updated = cancelled und Status = cancelled sind gelöscht, den Serientermin löschen.

                                        '**Alle Instances holen
                                        'manchmal ist die Anfrage zu groß. Ist wohl bei allen Items, deshalb prüfen und gegebenfalls auf 400 setzen.
                                        Dim Max_Results_Groß As Boolean = False

                                        Dim neuereq As EventsResource.InstancesRequest
                                        neuereq = service.Events.Instances(Cal_ID, Item.Id)
                                        neuereq.ShowDeleted = True
                                        neuereq.MaxResults = 2500
                                        neuereq.TimeMin = DateTime.Now.AddDays(-3)
                                        Dim response As Events
                                        Do
                                            Try
                                                response = neuereq.Execute
                                                Exit Do
                                            Catch Exception As Exception
                                                ' The first failure retries once with MaxResults
                                                ' 400. A second failure leaves the whole method
                                                ' before the Update below, so the row edits made for
                                                ' this event are not saved.
                                                If Max_Results_Groß = False Then
                                                    neuereq.MaxResults = 400
                                                    Max_Results_Groß = True
                                                Else
                                                    Exit Sub
                                                End If
                                            End Try
                                        Loop

                                        Dim serienInstanzen = CType(response.Items, List(Of [Event]))
                                        'Custom indexes, such as recurringEventId_originalStartTime constitute additional unique constraints, and thus have tighter quotas. For developers this means that if an exception occurs, it's highly worth to check on this cause.
                                        'https://developers.google.com/google-apps/calendar/v3/errors

                                        Dim serienGuid As String = oRow("Guid").ToString
                                        ' Braces and spaces are removed from the local GUID before
                                        ' the instance lookup, so "{1A2B-3C}" becomes "1A2B-3C".
                                        serienGuid = serienGuid.Replace("{", "")
                                        serienGuid = serienGuid.Replace("}", "")
                                        serienGuid = serienGuid.Replace(" ", "")
                                        Google2PN_Recurrence_Instances_Access_DAO(Item, serienInstanzen, serienGuid)
                                    End If
                                ElseIf Item.Updated = oRow("LastUpdated") Then
                                    'Wenn die Google-Time in PN aufgezeichnet wurde als das Google-Updated-Datum
                                    oRow.BeginEdit()
                                    oRow("GoogleSyncTime") = SyncTime
                                    ' "Sync" marks a row whose Google and local versions were
                                    ' equal in this run.
                                    oRow("GoogleSyncMaster") = "Sync"
                                    If IsDBNull(oRow("GoogleEditUrl")) Then
                                        oRow("GoogleEditUrl") = Item.HtmlLink.ToString
                                    Else
                                        If CStr(oRow("GoogleEditUrl")) <> Item.HtmlLink.ToString Then
                                            oRow("GoogleEditUrl") = Item.HtmlLink.ToString
                                        End If
                                    End If
                                    oRow.EndEdit()

                                    If Item.Recurrence IsNot Nothing Then
                                        ' The series itself is unchanged, but single occurrences
                                        ' may have been edited in Google, so its instances are
                                        ' still read and compared.
                                        Serien.Add(oRow("ID"))

                                        'Termin wurde durch Synchronisierung als unverändert bewertet, aber es könnten Instances verändert worden sein. Also Instances prüfen

                                        'manchmal ist die Anfrage zu groß. Ist wohl bei allen Items, deshalb prüfen und gegebenfalls auf 400 setzen.
                                        Dim Max_Results_Groß As Boolean = False

                                        Dim neuereq As EventsResource.InstancesRequest
                                        neuereq = service.Events.Instances(Cal_ID, Item.Id)
                                        neuereq.ShowDeleted = True
                                        neuereq.MaxResults = 2500
                                        neuereq.TimeMin = DateTime.Now.AddDays(-3)
                                        Dim response As Events
                                        Do
                                            Try
                                                response = neuereq.Execute
                                                Exit Do
                                            Catch Exception As Exception
                                                ' The retry rule matches the branch above: one retry
                                                ' with MaxResults 400, then the method ends without
                                                ' saving this event's row edits.
                                                If Max_Results_Groß = False Then
                                                    neuereq.MaxResults = 400
                                                    Max_Results_Groß = True
                                                Else
                                                    Exit Sub
                                                End If
                                            End Try
                                        Loop

                                        Dim serienInstanzen = CType(response.Items, List(Of [Event]))

                                        Dim serienGuid As String = oRow("GUID").ToString
                                        serienGuid = serienGuid.Replace("{", "")
                                        serienGuid = serienGuid.Replace("}", "")
                                        serienGuid = serienGuid.Replace(" ", "")
                                        Google2PN_Recurrence_Instances_Access_DAO(Item, serienInstanzen, serienGuid)
                                    End If
                                Else
                                    ' The local row is newer than Google's copy. Start and end are
                                    ' built from the date of vonDatum/bisDatum and the time of
                                    ' vonZeit/bisZeit.
                                    Dim vDatum As New Date(CDate(oRow("vonDatum")).Year, CDate(oRow("vonDatum")).Month, CDate(oRow("vonDatum")).Day, CDate(oRow("vonZeit")).Hour, CDate(oRow("vonZeit")).Minute, CDate(oRow("vonZeit")).Second)
                                    Dim bDatum As New Date(CDate(oRow("bisDatum")).Year, CDate(oRow("bisDatum")).Month, CDate(oRow("bisDatum")).Day, CDate(oRow("bisZeit")).Hour, CDate(oRow("bisZeit")).Minute, CDate(oRow("bisZeit")).Second)


                                    oRow.BeginEdit()
                                    oRow("GoogleSyncTime") = SyncTime
                                    ' "PN" marks rows whose local version is sent to Google in
                                    ' this run.
                                    oRow("GoogleSyncMaster") = "PN"

                                    If IsDBNull(oRow("GoogleEditUrl")) Then
                                        oRow("GoogleEditUrl") = Item.HtmlLink.ToString
                                    Else
                                        If CStr(oRow("GoogleEditUrl")) <> Item.HtmlLink.ToString Then
                                            oRow("GoogleEditUrl") = Item.HtmlLink.ToString
                                        End If
                                    End If
                                    oRow.EndEdit()

                                    'Prüfen, ob der Zeit-Block aus Google noch gültig heisst 
                                    If StartTime > DateAdd("YYYY", -50, Now) Then
                                        'neu mit Einbindung der relevanten Kalender-Mitarbeiter
                                        Dim kal As String = ""
                                        'Termin in Google aktualisieren
                                        '(Summary, Description, Location, Start, Ende, Attendee
                                        'Attendees können in Oberfläche leider nicht geändert werden, aber bei Seriententerminausnahmen
                                        'Attendee muss ein Kalender sein, kein User. 

                                        Dim KalMit_myCommand As New OleDbCommand
                                        ' This push only runs while StartTime is later than 50
                                        ' years before now. The query reads the employees linked
                                        ' to the row together with their Google calendar address.
                                        Dim KalMit_MyDataAdapter As New OleDbDataAdapter
                                        Dim KalMit_myDataSet As New DataSet
                                        ' MyConnection was closed above; Fill opens it for this
                                        ' query and closes it again.
                                        KalMit_myCommand.Connection = MyConnection
                                        KalMit_myCommand.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail " & _
                                                        "FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " & _
                                                        "where KalID = " & CLng(oRow("ID"))
                                        KalMit_MyDataAdapter.SelectCommand = KalMit_myCommand
                                        KalMit_MyDataAdapter.Fill(KalMit_myDataSet)


                                        'Summary, Ort einfügen
                                        Item.Summary = oRow("Suchbegriff").ToString

                                        Item.Description = oRow("Beschreibung").ToString
                                        ' kal is never assigned after its declaration, so the
                                        ' Google location is sent as an empty string.
                                        Item.Location = kal

                                        'Voraussetzungen schaffen für Uhrzeiten
                                        Dim vDatumTime As New EventDateTime
                                        vDatumTime.DateTime = vDatum
                                        Dim bDatumTime As New EventDateTime
                                        bDatumTime.DateTime = bDatum

                                        Item.Start = vDatumTime
                                        Item.End = bDatumTime
                                        ' Saving the changes on the event.
                                        Dim GTermin As Google.Apis.Calendar.v3.Data.Event

                                        ' The start and end values carry no zone of their own, so
                                        ' Europe/Berlin tells Google how to read them.
                                        Item.Start.TimeZone = "Europe/Berlin"
                                        Item.End.TimeZone = "Europe/Berlin"

                                        ' Each matching row replaces Item.Attendees with a new
                                        ' one-entry list, so Google receives only the last
                                        ' employee in the result that has a GoogleCalEmail. When
                                        ' no row qualifies, the attendee list read from Google is
                                        ' sent back unchanged.
                                        If KalMit_myDataSet.Tables(0) IsNot Nothing Then
                                            For Each rowKalMit As DataRow In KalMit_myDataSet.Tables(0).Rows
                                                If Not IsDBNull(rowKalMit("GoogleCalEmail")) Then
                                                    If rowKalMit("GoogleCalEmail").ToString <> "" Then
                                                        Dim attendees As New List(Of EventAttendee)
                                                        attendees.Add(New EventAttendee() With {.Email = rowKalMit("GoogleCalEmail").ToString})
                                                        Item.Attendees = attendees
                                                    End If
                                                End If
                                            Next
                                        End If

                                        ' Local recurrence rules replace Google's only when the
                                        ' row is a series and at least one rule is stored.
                                        ' Otherwise the rules from Google are sent back as they
                                        ' were.
                                        If oRow("IsRecurring") = True Then
                                            Dim EventRecurrence As List(Of String) = Me.GetRecurrenceList_Access(CInt(oRow("ID")))
                                            If EventRecurrence.Count > 0 Then
                                                Item.Recurrence = EventRecurrence
                                            End If
                                        End If


                                        Try
                                            ' A 100 ms pause before each update call spaces out
                                            ' requests to the API.
                                            System.Threading.Thread.Sleep(100)
                                            GTermin = service.Events.Update(Item, Cal_ID, Item.Id).Execute

                                            ' Occurrences are written to Google only when the
                                            ' saved event is a series.
                                            If GTermin.Recurrence IsNot Nothing Then
                                                'Wenn alle Instances eingetragen werden:
                                                PN2Google_WriteInstances_Access(oRow("ID"), GTermin.Id)
                                            End If

                                        Catch ex As Exception
                                            ' A failed update is logged, and the loop goes on with
                                            ' the next row. The local row keeps the sync marks set
                                            ' above.
                                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbNewLine & "Google_UID : " & Item.Id.ToString & vbNewLine & "Suchbegriff: " & Item.Summary.ToString)
                                        End Try

                                    End If
                                End If
                            End If
                        Next

                        Try
                            ' Resolve any conflict that may occur.
                            MyDataAdapter.Update(myDataSet.Tables(0))

                            If Serien.Count > 0 Then
                                'Serientermine von Google nach PN übernehmen

                                'Items aus Google mit PN checken und übernehmen
                                'einfach nur die Items bearbeiten. Ob sie in PN geändert wurden oder nicht, ist nicht so ganz wichtig. Überschreiben scahdet dann nix.
                                For y As Integer = 0 To Serien.Count - 1 Step +1
                                    ' Each collected series is updated from the same Google event,
                                    ' Item.
                                    Google2PN_EditRecurrence(Serien(y), Item)
                                Next
                            End If
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbNewLine & "Google_UID : " & Item.Id.ToString & vbNewLine & "Suchbegriff: " & Item.Summary.ToString)
                        End Try

                    End If

                End If
            Next

            Msg = Cal_ID & ": Bitte warten ..."

        Catch ex As Google.GoogleApiException

            ' A login error marks this account to be skipped and asks the user to check the token
            ' and the address.
            skipGoogleAccount = True

            System.Windows.Forms.MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben oder ob der Email-Account korrekt ist.")

            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        Catch ex As Google.Apis.Auth.OAuth2.Responses.TokenResponseException

            skipGoogleAccount = True

            System.Windows.Forms.MessageBox.Show("Die Google-Anmeldung war nicht erfolgreich. Bitte prüfen Sie ob Sie den korrekten Token für den Google-Account " & Cal_ID & " heruntergeladen haben.")

            WriteErrorLog(ex.Message & "_" & ex.StackTrace)


        Catch ex As Exception
            ' Only a not-found error with exactly this message text is printed for debugging.
            ' Every error is logged, and the method ends.
            If ex.Message = "Google.Apis.Requests.RequestError  Not Found [404]  Errors [   Message[Not Found] Location[ - ] Reason[notFound] Domain[global]  ]  " Then
                Debug.Print("ex")
            End If
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Exit Sub
        End Try

    End Sub

    'Setzt den neuen Synczeitpunkt in den bereits vorhandenen Kalenderterminen. Dann weiss ich, was aus dem aktuellen Sync kam.
    'Der Serientermin bekommt nur den Updatewert, weil dieser zum Synzeitpunkt als letzter Update bekannt war.
    Private Sub SetLastUpdated_KalTermin_Serie_Access_DAO(ByVal GoogleUID As String, ByVal LastUpdated As Date)
        ' The database is opened writable, which Edit needs. Errors are only logged.
        Try
            Dim myDBEngine As DAO.DBEngine = New DAO.DBEngine
            Dim KalID As Integer = GetKalID_FromGoogleUID_PN_Access(GoogleUID)
            Dim MyDatabase As DAO.Database = myDBEngine.OpenDatabase(AccessDatenpfad, Nothing, False)

            Dim MyRecordset As DAO.Recordset = MyDatabase.OpenRecordset("SELECT * FROM KalenderTermine WHERE ID = " & KalID)
            ' When no row has the looked-up ID, the recordset is empty and nothing is written.
            If MyRecordset.EOF = False Then
                MyRecordset.Edit()
                MyRecordset.Fields("LastUpdated").Value = LastUpdated
                MyRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            End If
            MyRecordset.Close()
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Exit Sub
        End Try

    End Sub

#End Region

End Class
