' Pushes appointments from the local Access table KalenderTermine to a Google calendar, removes or
' unlinks them again, and builds appointment location text. AddEventFromPN_Calendar_Access creates
' Google events for one employee's unlinked rows through AddEvents.
' DeleteEventFromPN_Calendar_Access removes linked events through DeleteEvents.
' DeleteLonleyPN_Calendar_Access unlinks rows that were not stamped with this run's SyncTime. The
' columns GoogleUID, GoogleSyncMaster and GoogleSyncTime are the state these passes share:
' clearing GoogleUID makes a row eligible for the add pass again. Every method except the location
' lookup catches its errors and logs them through WriteErrorLog instead of rethrowing.
Imports System

Imports System.Xml.XPath

Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data

Imports System.Linq
Imports System.IO.Path
Imports System.Data.OleDb

Imports MySql.Data.MySqlClient
Imports System.Threading.CancellationTokenSource
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes LastUpdated onto the KalenderTermine row whose ID GetKalID_FromGoogleUID_PN_Access
    ''' returns for the Google ID, using DAO instead of OleDb.
    ''' </summary>
    Private Sub SetLastUpdated_KalTermin_Serie_Access_DAO(GoogleUID As String, LastUpdated As Date)

        Dim db As DAO.Database
        Dim dbe As DAO.DBEngine
        Dim rst As DAO.Recordset

        Dim KalID As Integer

        Try
            Dim uuidDao As New Guid("00000100-0000-0010-8000-00AA006D2EA4")
            ' Creates the DAO engine through COM from the class ID above; if that class cannot be
            ' created, the exception is logged and nothing is written.
            dbe = Activator.CreateInstance(Type.GetTypeFromCLSID(uuidDao))


            KalID = GetKalID_FromGoogleUID_PN_Access(GoogleUID)

            db = dbe.OpenDatabase(AccessDatenpfad, Nothing, False)

            rst = db.OpenRecordset("SELECT * FROM KalenderTermine WHERE ID = " & KalID)
            ' If no row has this ID, the recordset starts at EOF and the update is skipped without
            ' an error.
            If Not rst.EOF Then
                rst.Edit()
                rst.Fields("LastUpdated").Value = LastUpdated
                rst.Update()
            End If

            rst.Close()

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Creates Google events for this employee's non-task appointments that start after the
    ''' configured look-back point and have no GoogleUID yet. Each row is then linked to the new
    ''' event, or to the matching child occurrence for series instances.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date)

        Dim SyncTage As Long = 0
        ' A missing or unparsable setting leaves 0, which becomes 3 days back; a positive value is
        ' negated, so a setting of 7 gives Now minus 7 days, and a negative value is used as it
        ' stands.
        Long.TryParse(GetValueFromTable_Access("Stdrdwerte", "Wert", "feld = 'Google_KalenderSyncTage'", "Daten.mdb"), SyncTage)
        If SyncTage = 0 Then SyncTage = -3
        If SyncTage > 0 Then SyncTage = -1 * SyncTage

        Dim SyncTageAb As Date = Now.AddDays(SyncTage)
        Dim SyncTageBis As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim VA_Con As OleDbConnection = Nothing
        Try
            Dim DS_VA As New DataSet
            Dim VA_ConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            VA_Con = New OleDbConnection(VA_ConString)
            VA_Con.Open()

            Dim VA_Com As New OleDbCommand
            Dim VA_Da As New OleDbDataAdapter
            VA_Com.Connection = VA_Con

            'Nur VA Termine dieses MA abgleichen Aufgaben nicht
            VA_Com.CommandText = "Select * From Kalendertermine where vonDatum > @vonDatum and KzAufgabe = @KzAufgabe and MitarbeiterNr = @MitNr"

            VA_Da.SelectCommand = VA_Com

            ' OleDb binds parameters by position, not by name, so these three Add calls must stay
            ' in the order of the placeholders in the query.
            VA_Da.SelectCommand.Parameters.Add("@vonDatum", OleDb.OleDbType.DBDate).Value = SyncTageAb
            VA_Da.SelectCommand.Parameters.AddWithValue("@KzAufgabe", False)
            VA_Da.SelectCommand.Parameters.AddWithValue("@MitNr", MitArbNr)

            VA_Da.MissingSchemaAction = MissingSchemaAction.AddWithKey

            VA_Da.Fill(DS_VA)

            ' The connection is closed after the fill; each later UPDATE reopens and closes it,
            ' and the participant query's data adapter opens and closes it on its own.
            VA_Con.Close()

            Dim aktcount As Integer = 0

            If DS_VA.Tables(0).Rows.Count > 0 Then

                For Each DR_VA As DataRow In DS_VA.Tables(0).Rows

                    aktcount = aktcount + 1
                    ' Progress text for the caller: with ten rows the third one reads "<Cal_ID>:
                    ' Prüfe Termin im PN-Kalender 3 / 10".
                    Msg = Cal_ID & ": Prüfe Termin im PN-Kalender " & aktcount & " / " & DS_VA.Tables(0).Rows.Count

                    ' Rows already linked to Google are left alone, and rows lacking any of the
                    ' four date or time parts are skipped because Start and Ende could not be
                    ' built.
                    If Not IsDBNull(DR_VA("GoogleUID")) And DR_VA("GoogleUID").ToString <> "" Then
                        '3.4.2017 bereits eingetragene 
                    ElseIf IsDBNull(DR_VA("vonDatum")) Or IsDBNull(DR_VA("vonZeit")) Or IsDBNull(DR_VA("bisDatum")) Or IsDBNull(DR_VA("bisZeit")) Then
                        '3.4.2017 sicherheitshalber
                    Else

                        Dim StartDatum As DateTime = DR_VA("vonDatum")
                        Dim StartZeit As DateTime = DR_VA("vonZeit")
                        ' The day comes from the date column and the clock time from the time
                        ' column: a vonDatum at midnight and a vonZeit of 14:30:00 give that day
                        ' at 14:30:00.
                        Dim Start As DateTime = New DateTime(StartDatum.Year, StartDatum.Month, StartDatum.Day, StartZeit.Hour, StartZeit.Minute, StartZeit.Second)

                        Dim EndeDatum As DateTime = DR_VA("bisDatum")
                        Dim EndeZeit As DateTime = DR_VA("bisZeit")
                        Dim Ende As DateTime = New DateTime(EndeDatum.Year, EndeDatum.Month, EndeDatum.Day, EndeZeit.Hour, EndeZeit.Minute, EndeZeit.Second)

                        ' A series instance gets no new event. The Google ID of the child
                        ' occurrence is looked up from the parent series GUID plus this instance's
                        ' start and end, stored with SyncTime and master "PN", and the loop moves
                        ' on. Linked rows were skipped above, so GoogleUID here is null or empty
                        ' and one of the two branches runs.
                        If Not IsDBNull(DR_VA("ParentRecurringGUID")) AndAlso DR_VA("ParentRecurringGUID") <> "" Then

                            'PN Serieninstanz
                            'suche in den geItemen die nicht gelöschten Instanzen

                            If IsDBNull(DR_VA("GoogleUID")) Then

                                Dim KalID As Integer = DR_VA("ID")
                                Dim Upd_Com As New OleDbCommand
                                Upd_Com.Connection = VA_Con
                                Upd_Com.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & KalID

                                Upd_Com.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                                Dim GoogleUID As String = GetChildGoogleUID_FromKalID_PN_Access(DR_VA("ParentRecurringGUID"), Start, Ende)
                                Upd_Com.Parameters.AddWithValue("@p1", GoogleUID)
                                Upd_Com.Parameters.AddWithValue("@p2", "PN")
                                Try
                                    VA_Con.Open()
                                    Upd_Com.ExecuteNonQuery()
                                    VA_Con.Close()
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    ' Closing in the catch lets the next row's update reopen the
                                    ' connection.
                                    If Not VA_Con Is Nothing Then VA_Con.Close()
                                End Try

                                ' Jumps past the participant query and AddEvents, so no second
                                ' Google event is created for the instance.
                                GoTo naechsterKalTermin

                            ElseIf Trim(DR_VA("GoogleUID")) = "" Then
                                'GoogleUID leer - kann das sein? wir SeinaGoogleUID mal mit dieser GoogleUID versehen und trotzdem weitermachen
                                Dim KalID As Integer = DR_VA("ID")
                                Dim Upd_Com As New OleDbCommand
                                Upd_Com.Connection = VA_Con
                                Upd_Com.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & KalID

                                Upd_Com.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                                Dim GoogleUID As String = GetChildGoogleUID_FromKalID_PN_Access(DR_VA("ParentRecurringGUID"), Start, Ende)
                                Upd_Com.Parameters.AddWithValue("@p1", GoogleUID)
                                Upd_Com.Parameters.AddWithValue("@p2", "PN")

                                Try
                                    VA_Con.Open()
                                    Upd_Com.ExecuteNonQuery()
                                    VA_Con.Close()
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    If Not VA_Con Is Nothing Then VA_Con.Close()
                                End Try

                                GoTo naechsterKalTermin
                            End If

                        End If

                        ' Collects every employee attached to the appointment through
                        ' KalenderTermineMitarbeiter, with their GoogleCalEmail. AddEvents
                        ' receives this table with Suchbegriff as title and Beschreibung as
                        ' description.
                        Dim KM_Com As New OleDbCommand
                        Dim KM_Da As New OleDbDataAdapter()
                        Dim DS_KM As New DataSet
                        KM_Com.Connection = VA_Con
                        KM_Com.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail " &
"FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " &
"where KalID = " & CLng(DR_VA("ID"))

                        KM_Da.SelectCommand = KM_Com
                        KM_Da.Fill(DS_KM)

                        Dim GoogleID As String = AddEvents(DR_VA("Suchbegriff").ToString, "", DR_VA("Beschreibung").ToString, Start, Ende, DR_VA("ID"), DS_KM.Tables(0))

                        ' An empty result from AddEvents leaves the row unlinked, so the next call
                        ' of this method tries it again.
                        If GoogleID <> "" Then

                            'eingetragen in PN_Cal also man alles OK
                            Dim KalID As Integer = DR_VA("ID")
                            Dim Upd_Com As New OleDbCommand
                            Upd_Com.Connection = VA_Con
                            Upd_Com.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & KalID

                            Upd_Com.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                            Upd_Com.Parameters.AddWithValue("@p1", GoogleID)
                            Upd_Com.Parameters.AddWithValue("@p2", "PN")
                            Try
                                VA_Con.Open()
                                Upd_Com.ExecuteNonQuery()
                                VA_Con.Close()
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                If Not VA_Con Is Nothing Then VA_Con.Close()
                            End Try

                        End If

                    End If
naechsterKalTermin:

                Next

            End If


        Catch ex As Exception
            ' Errors outside the per-row updates end the loop; the rows not yet handled wait for
            ' the next call.
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not VA_Con Is Nothing Then VA_Con.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes from Google the linked, non-task appointments of this employee whose vonDatum lies
    ''' in the window below, and unlinks each row that DeleteEvents reports as removed.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date)

        ' The lower bound is 100 years before yesterday and the upper bound 10000 days later
        ' (about 27.4 years), so the window ends roughly 72.6 years before now.
        Dim SyncTageAb As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim VA_Con As OleDb.OleDbConnection = Nothing
        Try
            Dim DS_VA As New DataSet
            Dim VA_ConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            VA_Con = New OleDbConnection(VA_ConString)
            VA_Con.Open()

            Dim VA_Com As New OleDbCommand
            Dim VA_Da As New OleDbDataAdapter
            VA_Com.Connection = VA_Con

            'Nur VA Termine dieses MA abgleichen Aufgaben nicht

            '1.2.2018
            VA_Com.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr &
                    " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"

            VA_Da.SelectCommand = VA_Com
            VA_Da.SelectCommand.Parameters.Add("@vonDatum1", OleDb.OleDbType.Date).Value = SyncTageAb
            VA_Da.SelectCommand.Parameters.Add("@vonDatum2", OleDb.OleDbType.Date).Value = SyncTageAb.AddDays(10000)
            ' AddWithKey loads the primary key, which the command builder below needs to generate
            ' the UPDATE for each row.
            VA_Da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            VA_Da.Fill(DS_VA)

            If DS_VA.Tables(0).Rows.Count > 0 Then

                For Each DR_VA As DataRow In DS_VA.Tables(0).Rows

                    ' When DeleteEvents returns False the row keeps its GoogleUID and is tried
                    ' again on a later call.
                    Dim resp As Boolean = DeleteEvents(Cal_ID, DR_VA("GoogleUID"))

                    'wenn gelöscht, GoogleUID löschen
                    If resp = True Then

                        DR_VA.BeginEdit()
                        DR_VA("GoogleUID") = System.DBNull.Value
                        DR_VA("GoogleSyncMaster") = System.DBNull.Value
                        DR_VA("GoogleSyncTime") = SyncTime
                        DR_VA.EndEdit()
                        ' The builder derives the UPDATE from the select; with OverwriteChanges
                        ' the WHERE clause matches on the key only, so values changed in the
                        ' meantime do not raise a concurrency error.
                        Dim cmdBuilder As New OleDbCommandBuilder(VA_Da)
                        cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
                        ' Update the data source.
                        Try
                            ' Update sends only rows in the Modified state; rows written in
                            ' earlier iterations were accepted then and are not sent again.
                            VA_Da.Update(DS_VA.Tables(0))

                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                        ' The series and its exceptions are removed by appointment ID even when
                        ' the update above failed and was only logged.
                        If DR_VA("IsRecurring") = True Then
                            'Serientermin aus KalenderTerminSerie löschen
                            DeleteKalenderTerminSerie_Access(CInt(DR_VA("ID")))
                            DeleteKalenderTerminSerieExceptions_Access(CInt(DR_VA("ID")))
                        End If

                    End If

                Next

            End If


        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not VA_Con Is Nothing Then VA_Con.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Clears the Google link of appointments starting from one day ago onward whose GoogleSyncTime
    ''' is older than the day of this run's SyncTime, meaning entries not confirmed in this run. Any step that
    ''' confirms an entry must stamp SyncTime before this runs, or the entry is unlinked.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date)

        ' Only appointments starting after this moment, one day back, are candidates for
        ' unlinking.
        Dim SyncTageAb As Date = Now.AddDays(-1)

        Dim VA_Con As OleDb.OleDbConnection = Nothing
        Try
            Dim DS_VA As New DataSet
            Dim VA_ConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            VA_Con = New OleDbConnection(VA_ConString)
            VA_Con.Open()

            Dim VA_Com As New OleDbCommand
            Dim VA_Da As New OleDbDataAdapter
            VA_Com.Connection = VA_Con

            'Nur VA Termine dieses MA abgleichen Aufgaben nicht

            VA_Com.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr =  @MitArbNr " &
            " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime  "

            VA_Da.SelectCommand = VA_Com
            VA_Da.SelectCommand.Parameters.Add("@MitArbNr", OleDb.OleDbType.Integer).Value = MitArbNr
            VA_Da.SelectCommand.Parameters.Add("@vonDatum", OleDb.OleDbType.Date).Value = SyncTageAb
            ' The date only, as in DeleteLonleyPN_Calendar_MySQL: imported rows carry SyncTime cut to seconds.
            VA_Da.SelectCommand.Parameters.Add("@GoogleSyncTime", OleDb.OleDbType.Date).Value = SyncTime.Date
            ' Rows whose GoogleSyncTime is null do not satisfy the comparison and are never
            ' selected here.
            VA_Da.Fill(DS_VA)

            If DS_VA.Tables(0).Rows.Count > 0 Then

                For Each DR_VA As DataRow In DS_VA.Tables(0).Rows

                    ' Clearing GoogleUID while setting master "PN" makes the row eligible for
                    ' AddEventFromPN_Calendar_Access, which creates a fresh Google event for it on
                    ' a later pass.
                    DR_VA.BeginEdit()
                    DR_VA("GoogleUID") = System.DBNull.Value
                    '5.11.2017
                    DR_VA("GoogleEditurl") = System.DBNull.Value
                    DR_VA("GoogleSyncMaster") = "PN"

                    '4.9.2017 
                    DR_VA("GoogleSyncTime") = SyncTime

                    ' Stamping SyncTime keeps the row from being picked up again by this query,
                    ' which selects only stamps older than this day.
                    DR_VA.EndEdit()
                    Dim cmdBuilder As New OleDbCommandBuilder(VA_Da)
                    cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
                    ' Update the data source.
                    Try
                        VA_Da.Update(DS_VA.Tables(0))

                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                    ' Series records are removed for the unlinked appointment regardless of
                    ' whether the update above succeeded.
                    If DR_VA("IsRecurring") = True Then
                        'Serientermin aus KalenderTerminSerie löschen
                        DeleteKalenderTerminSerie_Access(CInt(DR_VA("ID")))
                        DeleteKalenderTerminSerieExceptions_Access(CInt(DR_VA("ID")))
                    End If

                Next

            End If


        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not VA_Con Is Nothing Then VA_Con.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the text "street, postcode town" from the document table named by Belegart, or from
    ''' the address table named by AdressArt when no document is given. Returns an empty string when
    ''' neither is given or no row matches. Exceptions are not caught here: they reach the caller
    ''' after Finally disposes the connection.
    ''' </summary>
    Private Function Get_TerminOrt_Access(Belegart As String, BelegNr As Long, AdressArt As String, AdressNr As Long) As String

        Dim VA_Con As OleDb.OleDbConnection = Nothing
        Dim VA_Com As New OleDbCommand
        Dim VA_Da As New OleDbDataAdapter
        Dim DS_VA As New DataSet

        Dim VA_ConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
        Try
            VA_Con = New OleDbConnection(VA_ConString)
            VA_Con.Open()
            VA_Com.Connection = VA_Con

            If Belegart.Length > 0 And BelegNr <> 0 Then
                ' Brackets are removed from the table name so it cannot end the bracket quoting.
                ' The table must have an Nr column and the address columns read below.
                VA_Com.CommandText = "Select * From [" & Belegart.Replace("[", "").Replace("]", "") & "] where Nr = @Nr"

                VA_Da.SelectCommand = VA_Com
                VA_Da.SelectCommand.Parameters.Add("@Nr", OleDb.OleDbType.BigInt).Value = BelegNr
                VA_Da.Fill(DS_VA)

                If DS_VA.Tables(0).Rows.Count > 0 Then

                    For Each DR_VA As DataRow In DS_VA.Tables(0).Rows
                        ' Only the first row is used, because every branch returns. The object
                        ' address fields win when ObjStraße is non-empty; otherwise the main
                        ' address fields are used.
                        If Not IsDBNull(DR_VA("ObjStraße")) Then
                            If DR_VA("ObjStraße").ToString <> "" Then
                                Return DR_VA("objStraße") & ", " & DR_VA("objS-PLZ") & " " & DR_VA("objS-Ort")
                            Else
                                Return DR_VA("Straße") & ", " & DR_VA("S-PLZ") & " " & DR_VA("S-Ort")
                            End If

                        Else
                            Return DR_VA("Straße") & ", " & DR_VA("S-PLZ") & " " & DR_VA("S-Ort")
                        End If
                    Next

                End If

            ElseIf AdressArt.Length > 0 And AdressNr <> 0 Then

                ' Reached only when no document was given: a document number that matches no row
                ' returns an empty string without trying the address table.
                VA_Com.CommandText = "Select * From [" & AdressArt.Replace("[", "").Replace("]", "") & "] where Nr = @Nr"

                VA_Da.SelectCommand = VA_Com
                VA_Da.SelectCommand.Parameters.Add("@Nr", OleDb.OleDbType.BigInt).Value = AdressNr
                VA_Da.Fill(DS_VA)

                If DS_VA.Tables(0).Rows.Count > 0 Then

                    For Each DR_VA As DataRow In DS_VA.Tables(0).Rows

                        Return DR_VA("Straße") & ", " & DR_VA("S-PLZ") & " " & DR_VA("S-Ort")

                    Next

                End If

            End If

            ' Both branches fall through to here when their table had no matching row.
            If Not VA_Con Is Nothing Then VA_Con.Close()
            Return ""

        Finally
            If Not VA_Con Is Nothing Then VA_Con.Dispose()

        End Try

    End Function

End Class
