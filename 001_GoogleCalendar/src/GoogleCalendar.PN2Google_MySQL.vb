' Synchronises entries in the MySQL table kalendertermine with Google Calendar for one employee at
' a time, as members of the GoogleCalendar form. AddEventFromPN_Calendar_MySql sends entries that
' have no GoogleUID to Google through AddEvents and stores the returned event ID.
' DeleteEventFromPN_Calendar_MySql deletes linked entries through DeleteEvents and then unlinks
' them, and DeleteLonleyPN_Calendar_MySQL unlinks entries whose GoogleSyncTime is older than the
' current stamp. These three take a SyncTime, write it into each row they change, and the
' lonely-entry query compares against it, so one run should pass the same value to all of them.
' Each method builds its own connection from MySqlServer, MySqlUser, MySqlPW and MySqlAdressen,
' and most failures end in WriteErrorLog or a message box rather than reaching the caller.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Auth.OAuth2.Flows
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Reflection.Assembly
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

#Region "Calender API MySql Neu"
    ''' <summary>
    ''' Stores LastUpdated on the kalendertermine row linked to a Google event ID. The row ID is
    ''' resolved through GetKalID_FromGoogleUID_PN_MySQL and concatenated as a number, while the
    ''' timestamp is passed as a typed DateTime parameter. Failures in the lookup, the connection or
    ''' the update are only logged, and the caller sees no error.
    ''' </summary>
    Private Sub SetLastUpdated_KalTermin_Serie_MySQL(GoogleUID As String, LastUpdated As DateTime)

        Try


            Dim PNConn As MySql.Data.MySqlClient.MySqlConnection = Nothing
            Dim ds As New DataSet
            ' With no row for the event the ID is 0, and the update changes nothing.
            Dim KalGuid As Integer = GetKalID_FromGoogleUID_PN_MySQL(GoogleUID)

            Dim strConn As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            PNConn = New MySql.Data.MySqlClient.MySqlConnection(strConn)
            ' The first Open and Close only test the connection, so a bad server or bad
            ' credentials fail into the outer handler before the update runs; the inner block then
            ' reopens the connection.
            PNConn.Open()
            Dim PN_command As New MySql.Data.MySqlClient.MySqlCommand
            PN_command.Connection = PNConn
            PN_command.CommandText = "UPDATE kalendertermine SET LastUpdated = @LastUpdated WHERE ID = " & KalGuid
            PN_command.Parameters.Add("@LastUpdated", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = LastUpdated
            PNConn.Close()

            'Periodendaten hinzufügen
            Try
                PNConn.Open()
                PN_command.ExecuteNonQuery()
                PNConn.Close()

            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            End Try

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends this employee's entries that have no Google link to Google, starting a configurable
    ''' number of days in the past. Cal_ID is used only in the progress text. Series exceptions are
    ''' linked to an existing instance ID of their parent series and are not created. Every other
    ''' entry becomes a new event, and its ID, the master "PN" and SyncTime are written back to the
    ''' row.
    ''' </summary>
    Private Sub AddEventFromPN_Calendar_MySql(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)

        Dim KalenderSyncTage As Long = 0
        ' A missing or non-numeric setting leaves TryParse at 0, which falls back to -3 days. A
        ' positive value is negated, so 7 and -7 both give a StartDate of now minus seven days.
        Long.TryParse(GetValueFromTable_MySQL("Stdrdwerte", "Wert", "feld = 'Google_KalenderSyncTage'", Me.MySqlAdressen), KalenderSyncTage)
        If KalenderSyncTage = 0 Then
            KalenderSyncTage = -3
        End If
        If KalenderSyncTage > 0 Then KalenderSyncTage = -1 * KalenderSyncTage

        Dim StartDate As Date = Now.AddDays(KalenderSyncTage)

        Dim LowerDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim PNConn As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim ds As New DataSet

        Try

            Dim strConn As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            PNConn = New MySql.Data.MySqlClient.MySqlConnection(strConn)
            PNConn.Open()
            Dim PN_command As New MySql.Data.MySqlClient.MySqlCommand
            Dim PN_adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
            PN_command.Connection = PNConn
            ' Selects entries that are not tasks, belong to MitArbNr, have a null or empty
            ' GoogleUID and start after StartDate. MitArbNr is concatenated as a number, and
            ' StartDate is passed as a parameter.
            PN_command.CommandText = "Select * From kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and (GoogleUID Is Null or GoogleUID = '') and vonDatum > @vonDatum"
            PN_adapter.SelectCommand = PN_command
            PN_adapter.SelectCommand.Parameters.AddWithValue("@vonDatum", StartDate)
            ' AddWithKey loads the primary key into the DataSet, which the command builder further
            ' down needs to generate an UPDATE for changed rows.
            PN_adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

            Dim CounterEvents As Integer = 0

            PN_adapter.Fill(ds)
            ' Closed here, because the series exception updates below open the connection
            ' themselves; the adapters open and close it as they need it.
            PNConn.Close()
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                For Each row In ds.Tables(0).Rows
                    CounterEvents += 1
                    ' For the third of ten rows this gives "<Cal_ID>: Prüfe Termin im PN-Kalender
                    ' 3 / 10".
                    Msg = Cal_ID & ": Prüfe Termin im PN-Kalender " & CounterEvents & " / " & ds.Tables(0).Rows.Count
                    Dim StartDateTime As DateTime
                    Dim EndDateTime As DateTime

                    ' If any of the four date or time columns is null, the row is skipped silently
                    ' and stays unlinked, so the same query returns it again on every run.
                    If IsDBNull(row("vonDatum")) Or IsDBNull(row("vonZeit")) Or IsDBNull(row("bisDatum")) Or IsDBNull(row("bisZeit")) Then
                    Else

                        Dim t_Datum As Date = CDate(row("vonDatum"))
                        Dim t_Zeit As Date = CDate(row("vonZeit"))
                        ' The date part of vonDatum and the time part of vonZeit are combined. A
                        ' vonDatum of day D with a vonZeit of 09:30:15 gives D at 09:30:15, and
                        ' any milliseconds are dropped.
                        StartDateTime = New Date(t_Datum.Year, t_Datum.Month, t_Datum.Day, t_Zeit.Hour, t_Zeit.Minute, t_Zeit.Second)
                        t_Datum = CDate(row("bisDatum"))
                        t_Zeit = CDate(row("bisZeit"))
                        EndDateTime = New Date(t_Datum.Year, t_Datum.Month, t_Datum.Day, t_Zeit.Hour, t_Zeit.Minute, t_Zeit.Second)

                        ' A non-empty ParentRecurringGUID marks a series exception. The matching
                        ' instance of the parent series is looked up by its start and end, its ID
                        ' is stored, and the loop moves on without calling AddEvents.
                        If Not IsDBNull(row("ParentRecurringGUID")) Then
                            If row("ParentRecurringGUID") <> "" Then
                                ' The SELECT only returns rows whose GoogleUID is null or empty,
                                ' and the null branch here and the blank branch below run the same
                                ' update.
                                If IsDBNull(row("GoogleUID")) Then
                                    Dim ID As Integer = CInt(row("ID"))

                                    Dim CommandUpdate As New MySql.Data.MySqlClient.MySqlCommand
                                    CommandUpdate.Connection = PNConn
                                    CommandUpdate.CommandText = "UPDATE kalendertermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2 " &
                                                                 " WHERE ID = " & ID
                                    CommandUpdate.Parameters.Add("@SyncTime", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = SyncTime

                                    ' The UID is stored exactly as returned. If the lookup yields
                                    ' an empty string, the row keeps a blank GoogleUID and matches
                                    ' this query again on the next run.
                                    Dim UID As String = GetChildGoogleUID_FromKalID_PN_MySQL(row("ParentRecurringGUID"), StartDateTime, EndDateTime)
                                    CommandUpdate.Parameters.AddWithValue("@p1", UID)
                                    CommandUpdate.Parameters.AddWithValue("@p2", "PN")

                                    Try
                                        ' PNConn was closed after the Fill, so each update opens
                                        ' and closes it around its own statement. On failure the
                                        ' handler closes it, so the next row can open it again.
                                        PNConn.Open()
                                        CommandUpdate.ExecuteNonQuery()
                                        PNConn.Close()
                                    Catch ex As Exception
                                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                        If PNConn IsNot Nothing Then
                                            PNConn.Close()
                                        End If
                                    End Try

                                    Continue For
                                Else
                                    If Trim(row("GoogleUID")) = "" Then
                                        Dim ID As Integer = CInt(row("ID"))

                                        Dim CommandUpdate As New MySql.Data.MySqlClient.MySqlCommand
                                        CommandUpdate.Connection = PNConn
                                        CommandUpdate.CommandText = "UPDATE kalendertermine Set GoogleSyncTime = @SyncTime, GoogleUID = @p1, GoogleSyncMaster = @p2 " &
                                                                 " WHERE ID = " & ID
                                        CommandUpdate.Parameters.Add("@SyncTime", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = SyncTime

                                        Dim UID As String = GetChildGoogleUID_FromKalID_PN_MySQL(row("ParentRecurringGUID"), StartDateTime, EndDateTime)
                                        CommandUpdate.Parameters.AddWithValue("@p1", UID)
                                        CommandUpdate.Parameters.AddWithValue("@p2", "PN")

                                        Try
                                            PNConn.Open()
                                            CommandUpdate.ExecuteNonQuery()
                                            PNConn.Close()
                                        Catch ex As Exception
                                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                            If PNConn IsNot Nothing Then
                                                PNConn.Close()
                                            End If
                                        End Try

                                        Continue For

                                    End If
                                End If

                            End If
                        End If

                        Dim PN_command_Ma As New MySql.Data.MySqlClient.MySqlCommand
                        Dim PN_adapter_Ma As New MySql.Data.MySqlClient.MySqlDataAdapter
                        Dim ds_Ma As New DataSet
                        PN_command_Ma.Connection = PNConn
                        ' Loads the employees linked to this entry, with their GoogleCalEmail,
                        ' from kalenderterminemitarbeiter joined to mitarb. The adapter opens and
                        ' closes the closed connection itself, and the table goes to AddEvents.
                        PN_command_Ma.CommandText = "SELECT kalenderterminemitarbeiter.KalID, kalenderterminemitarbeiter.MitarbeiterNr, mitarb.GoogleCalEmail " &
                                                    "FROM kalenderterminemitarbeiter INNER JOIN mitarb " &
                                                    "ON kalenderterminemitarbeiter.MitarbeiterNr = mitarb.Nr where KalID = " & CLng(row("ID"))
                        PN_adapter_Ma.SelectCommand = PN_command_Ma
                        PN_adapter_Ma.Fill(ds_Ma)
                        ' Suchbegriff and Beschreibung supply the event text, the second argument
                        ' is passed empty, and the row ID goes along. An empty return leaves the
                        ' row unlinked, so it is retried on the next run.
                        Dim EventID As String = AddEvents(row("Suchbegriff").ToString, "", row("Beschreibung").ToString, StartDateTime, EndDateTime, CInt(row("ID")), ds_Ma.Tables(0))

                        If EventID <> "" Then
                            row.BeginEdit()
                            row("GoogleUID") = EventID
                            row("GoogleSyncMaster") = "PN"
                            row("GoogleSyncTime") = SyncTime
                            row.EndEdit()
                            Try
                                Dim ccbTermine As New MySql.Data.MySqlClient.MySqlCommandBuilder(PN_adapter)
                                ' OverwriteChanges makes the generated UPDATE match on the key
                                ' only, so changes made in the database since the Fill are
                                ' overwritten instead of raising a concurrency error. Update
                                ' accepts the changes afterwards, so the next row's Update does
                                ' not send this row again.
                                ccbTermine.ConflictOption = ConflictOption.OverwriteChanges
                                PN_adapter.Update(ds.Tables(0))
                            Catch ex As Exception
                                ' An Update failure is shown in a message box, is not logged, and
                                ' the loop continues with the next row.
                                MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                            End Try
                        End If

                    End If

                Next


            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If PNConn IsNot Nothing Then
                PNConn.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes this employee's linked entries in the date window from the Google calendar Cal_ID.
    ''' GoogleUID and GoogleSyncMaster are cleared and SyncTime is stored only when DeleteEvents
    ''' returns True; otherwise the row stays linked and is tried again on the next run. An unlinked
    ''' row has no GoogleUID, so AddEventFromPN_Calendar_MySql can pick it up later if its vonDatum
    ''' falls inside that method's window.
    ''' </summary>
    Private Sub DeleteEventFromPN_Calendar_MySql(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)

        Dim LowerDate As Date = DateAdd("yyyy", -100, Now.AddDays(-1))

        Dim PNConn As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim ds As New DataSet

        Try

            Dim strConn As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            PNConn = New MySql.Data.MySqlClient.MySqlConnection(strConn)
            PNConn.Open()
            Dim PN_command As New MySql.Data.MySqlClient.MySqlCommand
            Dim PN_adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
            PN_command.Connection = PNConn
            PN_command.CommandText = "Select * From kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum1 and vonDatum < @vonDatum2"
            PN_adapter.SelectCommand = PN_command
            ' The window starts 100 years before yesterday and ends 10000 days, about 27.4 years,
            ' later. For a run at time T it covers vonDatum from about T minus 100 years to about
            ' T minus 72.6 years.
            PN_adapter.SelectCommand.Parameters.Add("@vonDatum1", MySql.Data.MySqlClient.MySqlDbType.Date).Value = LowerDate
            PN_adapter.SelectCommand.Parameters.Add("@vonDatum2", MySql.Data.MySqlClient.MySqlDbType.Date).Value = LowerDate.AddDays(10000)
            PN_adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            PN_adapter.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                For Each row In ds.Tables(0).Rows

                    If DeleteEvents(Cal_ID, row("GoogleUID")) Then
                        row.BeginEdit()
                        row("GoogleUID") = DBNull.Value
                        row("GoogleSyncMaster") = DBNull.Value
                        row("GoogleSyncTime") = SyncTime
                        row.EndEdit()
                        Try
                            Dim ccbTermine As New MySql.Data.MySqlClient.MySqlCommandBuilder(PN_adapter)
                            ccbTermine.ConflictOption = ConflictOption.OverwriteChanges
                            ' Update uses the connection still open from the Fill and sends only
                            ' rows modified since the previous Update. A failure is shown but does
                            ' not stop the series cleanup below.
                            PN_adapter.Update(ds.Tables(0))
                        Catch ex As Exception
                            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                        End Try
                        ' Because Google already confirmed the deletion, the series rows and
                        ' series exception rows kept under this ID are removed even if the row
                        ' update above failed.
                        If row("IsRecurring") = True Then
                            DeleteKalenderTerminSerie_MySQL(CInt(row("ID")))
                            DeleteKalenderTerminSerieExceptions_MySQL(CInt(row("ID")))
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If PNConn IsNot Nothing Then
                PNConn.Close()
            End If
        End Try



    End Sub

    ''' <summary>
    ''' Unlinks this employee's entries from yesterday onward that still have a GoogleUID but whose
    ''' GoogleSyncTime is older than SyncTime, meaning rows not stamped with this SyncTime; rows
    ''' with a null GoogleSyncTime never match. No Google call is made. GoogleUID and GoogleEditurl
    ''' are cleared and the row is stamped with "PN" and SyncTime, so AddEventFromPN_Calendar_MySql
    ''' treats it as unlinked afterwards.
    ''' </summary>
    Private Sub DeleteLonleyPN_Calendar_MySQL(MitArbNr As Long, Cal_ID As String, SyncTime As DateTime)

        Dim LowerDate As Date = Now.AddDays(-1)

        Dim PNConn As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim ds As New DataSet

        Try

            Dim strConn As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            PNConn = New MySql.Data.MySqlClient.MySqlConnection(strConn)
            PNConn.Open()
            Dim PN_command As New MySql.Data.MySqlClient.MySqlCommand
            Dim PN_adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
            PN_command.Connection = PNConn
            PN_command.CommandText = "Select * From kalendertermine where KzAufgabe = False and MitarbeiterNr = " & MitArbNr & " and Not GoogleUID Is Null and GoogleUID <> '' and vonDatum > @vonDatum" &
                                     " and GoogleSyncTime < @GoogleSyncTime"

            PN_adapter.SelectCommand = PN_command
            PN_adapter.SelectCommand.Parameters.Add("@vonDatum", MySql.Data.MySqlClient.MySqlDbType.Date).Value = LowerDate
            ' Both parameters are typed Date, so only the day of SyncTime is compared. A row
            ' stamped earlier on the same day does not count as older and is kept.
            PN_adapter.SelectCommand.Parameters.Add("@GoogleSyncTime", MySql.Data.MySqlClient.MySqlDbType.Date).Value = SyncTime

            PN_adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            PN_adapter.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                For Each row In ds.Tables(0).Rows
                    row.BeginEdit()
                    row("GoogleUID") = DBNull.Value
                    row("GoogleEditurl") = DBNull.Value

                    row("GoogleSyncMaster") = "PN"
                    row("GoogleSyncTime") = SyncTime
                    row.EndEdit()
                    Try
                        Dim ccbTermine As New MySql.Data.MySqlClient.MySqlCommandBuilder(PN_adapter)
                        ' No ConflictOption is set, so the builder's default compares the original
                        ' values, and a row changed in the database since the Fill makes Update
                        ' fail. The error is logged, and the series cleanup below still runs.
                        PN_adapter.Update(ds.Tables(0))
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                    If row("IsRecurring") = True Then
                        DeleteKalenderTerminSerie_MySQL(CInt(row("ID")))
                        DeleteKalenderTerminSerieExceptions_MySQL(CInt(row("ID")))
                    End If
                Next
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        Finally
            If PNConn IsNot Nothing Then
                PNConn.Close()
            End If
        End Try
    End Sub

#End Region


#Region "Verschiedene alte Routinen"

#Region "SQL mitschreiben"

    ''' <summary>
    ''' Returns a location as "&lt;street&gt;, &lt;postcode&gt; &lt;town&gt;", read from the table
    ''' named by Belegart when Belegart and BelegNr are set, otherwise from the table named by
    ''' AdressArt with AdressNr. The Belegart pair wins when both pairs are set. Because And
    ''' evaluates both sides, a Nothing Belegart throws, and nothing here catches it; AdressArt is
    ''' read only when the first pair is not set.
    ''' </summary>
    Private Function Get_TerminOrt_MySQL(Belegart As String, BelegNr As Long, AdressArt As String, AdressNr As Long) As String
        Dim PNConn As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim PN_command As New MySql.Data.MySqlClient.MySqlCommand
        Dim PN_adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim ds As New DataSet
        Dim strConn As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        ' Made before Using, so that Using disposes this connection on every return.
        PNConn = New MySql.Data.MySqlClient.MySqlConnection(strConn)
        Using PNConn
            PNConn.Open()

            PN_command.Connection = PNConn
            If Belegart.Length > 0 And BelegNr <> 0 Then
                ' A table name cannot be a parameter, so it is lower-cased and placed in back
                ' quotes with any back quote doubled, which keeps it a single identifier. The
                ' record number goes in as a parameter.
                PN_command.CommandText = "Select * From `" & Belegart.ToLower.Replace("`", "``") & "` where Nr = @Nr"
                PN_adapter.SelectCommand = PN_command
                PN_adapter.SelectCommand.Parameters.Add("@Nr", MySql.Data.MySqlClient.MySqlDbType.Int64).Value = BelegNr
                PN_adapter.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim rowT As DataRow
                    ' Every branch returns, so only the first matching row is used.
                    For Each rowT In ds.Tables(0).Rows
                        ' ObjStraße and its postcode and town columns are preferred. When
                        ' ObjStraße is null or empty, the main Straße, S-PLZ and S-Ort columns are
                        ' used instead.
                        If (Not IsDBNull(rowT("ObjStraße"))) Then
                            If rowT("ObjStraße").ToString <> "" Then

                                Return rowT("objStraße") & ", " & rowT("objS-PLZ") & " " & rowT("objS-Ort")

                            Else

                                Return rowT("Straße") & ", " & rowT("S-PLZ") & " " & rowT("S-Ort")

                            End If

                        Else

                            Return rowT("Straße") & ", " & rowT("S-PLZ") & " " & rowT("S-Ort")

                        End If

                    Next

                End If

            ElseIf AdressArt.Length > 0 And AdressNr <> 0 Then
                PN_command.CommandText = "Select * From `" & AdressArt.ToLower.Replace("`", "``") & "` where Nr = @Nr"
                PN_adapter.SelectCommand = PN_command
                PN_adapter.SelectCommand.Parameters.Add("@Nr", MySql.Data.MySqlClient.MySqlDbType.Int64).Value = AdressNr
                PN_adapter.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim rowT As DataRow
                    For Each rowT In ds.Tables(0).Rows
                        ' Only the main address columns are read here, and only from the first
                        ' matching row.
                        Return rowT("Straße") & ", " & rowT("S-PLZ") & " " & rowT("S-Ort")

                    Next

                End If


            End If
            If PNConn IsNot Nothing Then
                PNConn.Close()
            End If

            ' Reached when neither pair is set or the query returns no row.
            Return ""
        End Using

    End Function

#End Region

#End Region


End Class
