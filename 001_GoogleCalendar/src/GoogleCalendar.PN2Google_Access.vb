' Synchronizes the appointments (Kalendertermine) of one employee in an Access database with a
' Google calendar. AddEventFromPN_Calendar_Access pushes local appointments that have no GoogleUID
' to Google through AddEvents and stores the returned ID with GoogleSyncMaster "PN".
' DeleteEventFromPN_Calendar_Access removes linked appointments online through DeleteEvents and
' then unlinks them locally. DeleteLonleyPN_Calendar_Access unlinks rows whose GoogleSyncTime is
' older than the current run's day. Each step stamps the rows it touches with the SyncTime it
' receives, so rows linked earlier in the same run escape that last check. Each method opens its
' own OleDb connection to AccessDatenpfad. Get_TerminOrt_Access builds an address string for an
' appointment location.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Environment
Imports Google.Apis.Util.Store
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Public Class GoogleCalendar
    Inherits Form

    ''' <summary>
    ''' Handles only non-task appointments of employee MitArbNr that start after ReferenceDate, and
    ''' only those whose GoogleUID is still empty. Series occurrences are linked to an existing
    ''' Google child event, and all others are created online.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date) ' nur für MasterCalendarPN
        '####================================================================================================================####
        '#### sucht im PN-Kalender alle Termine, bei denen der KalID nicht in Google existiert, für diese wird ein Eintrag ####
        '#### im Google_SlaveCalendar angelegt. 'GoogleSyncTime' wird auf Syncstarttime gesetzt.                          ####
        '####================================================================================================================####
        Dim AbTag As Long = 0
        ' TryParse leaves AbTag at 0 when the setting is missing or not numeric.
        Long.TryParse(GetValueFromTable_Access("Stdrdwerte", "Wert", "feld = 'Google_KalenderSyncTage'", "Daten.mdb"), AbTag)
        ' The next two lines make the offset always negative: 0 becomes -3, and a setting of 7
        ' becomes -7. ReferenceDate therefore always lies in the past.
        If AbTag = 0 Then AbTag = -3
        If AbTag > 0 Then AbTag = -1 * AbTag
        Dim ReferenceDate As Date = Now().AddDays(AbTag)

        '### alle Tages-Termine vor -100 werden übergangen:
        Dim TageGlobalMinStart As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        ' The connection is declared outside the Try so that the Finally block can close it
        ' whatever fails.
        Dim AccessConnection As OleDbConnection = Nothing
        Try
            Dim dsPN As New DataSet
            Dim connstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            AccessConnection = New OleDbConnection(connstring)
            Dim MyCmd As OleDbCommand = New OleDbCommand
            Dim da As OleDbDataAdapter = New OleDbDataAdapter

            AccessConnection.Open()
            MyCmd.Connection = AccessConnection
            MyCmd.CommandText = "Select * From Kalendertermine where vonDatum > @vonDatum and KzAufgabe = @KzAufgabe and MitarbeiterNr = @MitNr"    'für Einträge die hier hinzugefügt werden müssen

            da.SelectCommand = MyCmd
            ' OleDb binds parameters by position, not by name, so their order must match the
            ' placeholders in CommandText: vonDatum, KzAufgabe, MitNr.
            da.SelectCommand.Parameters.Add("@vonDatum", OleDbType.DBDate).Value = ReferenceDate
            da.SelectCommand.Parameters.AddWithValue("@KzAufgabe", False)
            da.SelectCommand.Parameters.AddWithValue("@MitNr", MitArbNr)
            ' AddWithKey loads the primary key into the DataTable together with the rows.
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.Fill(dsPN)

            ' The connection is closed after the fill. Each later update reopens it around its own
            ' ExecuteNonQuery and closes it again.
            AccessConnection.Close()
            Dim CountLoop As Integer = 0
            If dsPN.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In dsPN.Tables(0).Rows
                    CountLoop += 1
                    ' Progress text for the caller, for example "X: Prüfe Termin im PN-Kalender 3
                    ' / 10" for the third of ten rows.
                    Msg = Cal_ID & ": Prüfe Termin im PN-Kalender " & CountLoop & " / " & dsPN.Tables(0).Rows.Count

                    ' Rows that are already linked to Google are skipped.
                    If Not IsDBNull((row("GoogleUID"))) And row("GoogleUID").ToString <> "" Then
                        Continue For
                    End If

                    ' All four date and time parts are needed to build the start and end, so
                    ' incomplete rows are skipped and are never synchronized.
                    If IsDBNull(row("vonDatum")) Or IsDBNull(row("vonZeit")) Or IsDBNull(row("bisDatum")) Or IsDBNull(row("bisZeit")) Then
                        Continue For 'kann nicht hinzufügen da Termine Uhrzeit fehlt
                    End If
                    Dim StartDate As Date = CDate(row("vonDatum"))
                    Dim StartTime As Date = CDate(row("vonZeit"))
                    ' The result joins the date part of one column with the time part of the
                    ' other. A vonDatum of the 5th and a vonZeit of 09:30 give the 5th at
                    ' 09:30:00.
                    Dim StartZeit As New Date(StartDate.Year, StartDate.Month, StartDate.Day, StartTime.Hour, StartTime.Minute, StartTime.Second)
                    StartDate = CDate(row("bisDatum"))
                    StartTime = CDate(row("bisZeit"))
                    Dim EndZeit As New Date(StartDate.Year, StartDate.Month, StartDate.Day, StartTime.Hour, StartTime.Minute, StartTime.Second)

                    ' An occurrence of a recurring series gets no new Google event. Its Google ID
                    ' is looked up from the parent GUID and the occurrence's start and end, then
                    ' stored. Both branches below run the same update. One handles a null
                    ' GoogleUID and the other a blank one, for example a value of spaces that
                    ' passed the check at the top.
                    If Not IsDBNull(row("ParentRecurringGUID")) Then
                        If row("ParentRecurringGUID") <> "" Then
                            If IsDBNull(row("GoogleUID")) Then
                                Dim ID As Integer = CInt(row("ID"))
                                Dim MyCmdUpdate As OleDbCommand = New OleDbCommand
                                MyCmdUpdate.Connection = AccessConnection
                                ' The ID is appended as an integer. The three placeholders are
                                ' filled positionally in the order SyncTime, p1, p2.
                                MyCmdUpdate.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & ID
                                MyCmdUpdate.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                                Dim ParmGoogleUid As String = GetChildGoogleUID_FromKalID_PN_Access(CStr(row("ParentRecurringGUID")), StartZeit, EndZeit)
                                MyCmdUpdate.Parameters.AddWithValue("@p1", ParmGoogleUid)
                                MyCmdUpdate.Parameters.AddWithValue("@p2", "PN")
                                Try
                                    AccessConnection.Open()
                                    MyCmdUpdate.ExecuteNonQuery()
                                    AccessConnection.Close()
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    If Not AccessConnection Is Nothing Then
                                        AccessConnection.Close()
                                    End If
                                End Try
                                ' The loop moves on even if the update failed. The occurrence is
                                ' never passed to AddEvents, and it stays unlinked until the next
                                ' run.
                                Continue For

                            ElseIf Trim(CStr(row("GoogleUID"))) = "" Then
                                Dim ID As Integer = CInt(row("ID"))
                                Dim MyCmdUpdate As OleDbCommand = New OleDbCommand
                                MyCmdUpdate.Connection = AccessConnection
                                MyCmdUpdate.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & ID
                                MyCmdUpdate.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                                Dim ParmGoogleUid As String = GetChildGoogleUID_FromKalID_PN_Access(CStr(row("ParentRecurringGUID")), StartZeit, EndZeit)
                                MyCmdUpdate.Parameters.AddWithValue("@p1", ParmGoogleUid)
                                MyCmdUpdate.Parameters.AddWithValue("@p2", "PN")
                                Try
                                    AccessConnection.Open()
                                    MyCmdUpdate.ExecuteNonQuery()
                                    AccessConnection.Close()
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    If Not AccessConnection Is Nothing Then
                                        AccessConnection.Close()
                                    End If
                                End Try
                                Continue For
                            End If
                        End If
                    End If

                    ' Collects every employee attached to this appointment together with their
                    ' GoogleCalEmail. The table goes to AddEvents with the event. The adapter
                    ' opens and closes the closed connection by itself during the fill.
                    Dim MyCmdKM As OleDbCommand = New OleDbCommand
                    Dim daKM As OleDbDataAdapter = New OleDbDataAdapter()
                    Dim dsKM As New DataSet
                    MyCmdKM.Connection = AccessConnection
                    MyCmdKM.CommandText = "SELECT KalenderTermineMitarbeiter.KalID, KalenderTermineMitarbeiter.MitarbeiterNr, Mitarb.GoogleCalEmail " &
                                            "FROM KalenderTermineMitarbeiter INNER JOIN Mitarb ON KalenderTermineMitarbeiter.MitarbeiterNr = Mitarb.Nr " &
                                            "where KalID = " & CLng(row("ID"))

                    daKM.SelectCommand = MyCmdKM
                    daKM.Fill(dsKM)
                    ' AddEvents receives Suchbegriff, an empty string, Beschreibung, start, end,
                    ' the local ID and the participant table. An empty return means no Google
                    ' event was created.
                    Dim GoogleID As String = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, StartZeit, EndZeit, CInt(row("ID")), dsKM.Tables(0))

                    ' Only a successful creation links the row. Otherwise GoogleUID stays empty
                    ' and the row is tried again on the next run.
                    If GoogleID <> "" Then
                        Dim ID As Integer = CInt(row("ID"))
                        Dim MyCmdUpdate As OleDbCommand = New OleDbCommand
                        MyCmdUpdate.Connection = AccessConnection
                        MyCmdUpdate.CommandText = "UPDATE KalenderTermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2  WHERE ID = " & ID
                        MyCmdUpdate.Parameters.Add("@SyncTime", OleDb.OleDbType.Date).Value = SyncTime
                        MyCmdUpdate.Parameters.AddWithValue("@p1", GoogleID)
                        MyCmdUpdate.Parameters.AddWithValue("@p2", "PN")
                        Try
                            AccessConnection.Open()
                            MyCmdUpdate.ExecuteNonQuery()
                            AccessConnection.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            If Not AccessConnection Is Nothing Then
                                AccessConnection.Close()
                            End If
                        End Try
                    End If

                Next
            End If

        Catch ex As Exception
            ' An exception outside the inner update blocks ends the loop, so the remaining rows
            ' are left for the next run.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not AccessConnection Is Nothing Then
                AccessConnection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes from Google the linked non-task appointments of one employee whose vonDatum lies in
    ''' a fixed window. The window starts 100 years before yesterday and ends 10000 days later,
    ''' which is roughly 72 years before now. Rows are unlinked locally only where the online delete
    ''' succeeded.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date)
        '#### alle Tages-Termine vor -100 werden übergangen:
        Dim TageGlobalMinStart As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim AccessConnection As OleDbConnection = Nothing
        Try
            Dim dsPN As New DataSet
            Dim connstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            AccessConnection = New OleDbConnection(connstring)
            Dim MyCmd As OleDbCommand = New OleDbCommand
            Dim da As OleDbDataAdapter = New OleDbDataAdapter
            AccessConnection.Open()

            MyCmd.Connection = AccessConnection
            ' MitArbNr is appended into the SQL text. Only the two date placeholders are
            ' parameters, bound in the order vonDatum1, vonDatum2.
            MyCmd.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"

            da.SelectCommand = MyCmd
            da.SelectCommand.Parameters.Add("@vonDatum1", OleDb.OleDbType.Date).Value = TageGlobalMinStart
            da.SelectCommand.Parameters.Add("@vonDatum2", OleDb.OleDbType.Date).Value = TageGlobalMinStart.AddDays(10000)
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.Fill(dsPN)

            If dsPN.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In dsPN.Tables(0).Rows
                    ' DeleteEvents must return True before the local row is changed. A failed
                    ' delete leaves the link in place for a later run.
                    If DeleteEvents(Cal_ID, CStr(row("GoogleUID"))) Then

                        ' Clears the link and the master flag, and stamps SyncTime so the change
                        ' of this run can be traced.
                        row.BeginEdit()
                        row("GoogleUID") = DBNull.Value
                        row("GoogleSyncMaster") = DBNull.Value
                        row("GoogleSyncTime") = SyncTime
                        row.EndEdit()
                        ' The command builder derives the UPDATE from the SELECT and the loaded
                        ' key. OverwriteChanges matches on the key only, so concurrent edits to
                        ' other columns do not block the write. Update goes over the whole table
                        ' each time, but it writes only the rows changed since the last Update.
                        Dim cbPNKal2 As New OleDbCommandBuilder(da)
                        cbPNKal2.ConflictOption = ConflictOption.OverwriteChanges
                        Try
                            da.Update(dsPN.Tables(0))
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try

                        ' For series rows, the series definition and its exceptions stored under
                        ' the same ID are deleted as well.
                        If row("IsRecurring") = True Then

                            DeleteKalenderTerminSerie_Access(CInt(row("ID")))
                            DeleteKalenderTerminSerieExceptions_Access(CInt(row("ID")))
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not AccessConnection Is Nothing Then
                AccessConnection.Close()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Linked appointments after yesterday whose GoogleSyncTime is older than SyncTime's day were not
    ''' confirmed in this run. They are unlinked locally and set to PN as master, without any delete
    ''' online.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_Access(MitArbNr As Long, Cal_ID As String, SyncTime As Date)
        ' Only appointments that start after this moment, one day ago, are checked, so past
        ' appointments keep their link.
        Dim TageGlobalMinStart As Date = Now.AddDays(-1)

        Dim AccessConnection As OleDbConnection = Nothing
        Try
            Dim dsPN As New DataSet
            Dim connstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            AccessConnection = New OleDbConnection(connstring)
            Dim MyCmd As OleDbCommand = New OleDbCommand
            Dim da As OleDbDataAdapter = New OleDbDataAdapter
            AccessConnection.Open()

            MyCmd.Connection = AccessConnection
            ' Rows that this run refreshed carry a GoogleSyncTime on SyncTime's day and are not
            ' selected. Only rows last touched on an earlier day count as lonely.
            MyCmd.CommandText = "Select * From Kalendertermine where KzAufgabe = False and MitarbeiterNr =  @MitArbNr  and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum and GoogleSyncTime < @GoogleSyncTime  "
            da.SelectCommand = MyCmd
            da.SelectCommand.Parameters.Add("@MitArbNr", OleDb.OleDbType.Integer).Value = MitArbNr
            da.SelectCommand.Parameters.Add("@vonDatum", OleDb.OleDbType.Date).Value = TageGlobalMinStart
            ' The date only, as in DeleteLonleyPN_Calendar_MySQL: imported rows carry SyncTime cut to seconds.
            da.SelectCommand.Parameters.Add("@GoogleSyncTime", OleDb.OleDbType.Date).Value = SyncTime.Date
            ' The placeholders are bound positionally: MitArbNr, vonDatum, GoogleSyncTime.
            da.Fill(dsPN)

            If dsPN.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In dsPN.Tables(0).Rows
                    ' Unlinks the row, clears the edit URL and makes PN the master. Stamping
                    ' SyncTime keeps the row from being selected again on the same day.
                    row.BeginEdit()
                    row("GoogleUID") = DBNull.Value
                    row("GoogleEditurl") = DBNull.Value
                    row("GoogleSyncMaster") = "PN"
                    row("GoogleSyncTime") = SyncTime
                    row.EndEdit()

                    ' Same update pattern as in the delete step: the key-only comparison
                    ' overwrites concurrent changes, and each Update writes only the rows still
                    ' changed.
                    Dim cbPNKal2 As New OleDbCommandBuilder(da)
                    cbPNKal2.ConflictOption = ConflictOption.OverwriteChanges
                    Try
                        da.Update(dsPN.Tables(0))
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                    ' Series rows also lose their local series definition and exceptions.
                    If row("IsRecurring") = True Then
                        DeleteKalenderTerminSerie_Access(CInt(row("ID")))
                        DeleteKalenderTerminSerieExceptions_Access(CInt(row("ID")))
                    End If
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If Not AccessConnection Is Nothing Then
                AccessConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns a location string "street, postcode city". A document table named by Belegart takes
    ''' precedence over an address table named by AdressArt. Only the first matching row is used,
    ''' and "" is returned when neither pair is set or no row matches.
    ''' </summary>
    Private Function Get_TerminOrt_Access(Belegart As String, BelegNr As Long, AdressArt As String, AdressNr As Long) As String
        Dim MyCmd As OleDbCommand = New OleDbCommand
        Dim da As OleDbDataAdapter = New OleDbDataAdapter
        Dim ds As New DataSet
        Dim connstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
        Using AccessConnection As OleDbConnection = New OleDbConnection(connstring)
            AccessConnection.Open()

            MyCmd.Connection = AccessConnection
            ' A document needs both a non-empty table name and a non-zero number. Otherwise the
            ' address pair is tried.
            If Belegart.Length > 0 And BelegNr <> 0 Then
                ' The table name is wrapped in brackets with "]" doubled, so a name holding a
                ' bracket still stays one identifier.
                MyCmd.CommandText = "Select * From [" & Belegart.Replace("]", "]]") & "] where Nr = @Nr"
                da.SelectCommand = MyCmd
                da.SelectCommand.Parameters.Add("@Nr", OleDb.OleDbType.BigInt).Value = BelegNr
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In ds.Tables(0).Rows
                        ' A non-empty object street (ObjStraße) wins and is used with the object
                        ' postcode and city. A null or empty one falls back to the regular street,
                        ' postcode and city.
                        If Not IsDBNull(row("ObjStraße")) Then
                            If row("ObjStraße").ToString <> "" Then
                                Return row("objStraße") & ", " & row("objS-PLZ") & " " & row("objS-Ort")
                            Else
                                Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                            End If
                        Else
                            Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                        End If
                    Next

                End If
            ElseIf AdressArt.Length > 0 And AdressNr <> 0 Then
                MyCmd.CommandText = "Select * From [" & AdressArt.Replace("]", "]]") & "] where Nr = @Nr"
                da.SelectCommand = MyCmd
                da.SelectCommand.Parameters.Add("@Nr", OleDb.OleDbType.BigInt).Value = AdressNr
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In ds.Tables(0).Rows
                        ' Address tables have no object address, so the regular street, postcode
                        ' and city are always used.
                        Return row("Straße") & ", " & row("S-PLZ") & " " & row("S-Ort")
                    Next
                End If
            End If
            ' Redundant with the Using block, which closes the connection on every Return as well.
            If Not AccessConnection Is Nothing Then
                AccessConnection.Close()
            End If
            ' Reached when neither pair is set or the selected table holds no row with that
            ' number.
            Return ""
        End Using
    End Function

End Class
