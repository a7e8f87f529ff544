' Synchronises employees' Google calendars with the local Access appointment table, using the
' Google Calendar API for events and MySQL and Access for employee data. GetRefreshToken_Access
' drives the run: for each employee with a stored refresh token, it loads that employee into
' shared fields (RefreshToken, Cal_ID, MitNr), obtains a credential and then runs the fetch, add
' and delete steps in order. SetRefreshToken_Access writes a token back to an employee row.
' GetEvents_AddEventToPN turns one Google event into a new KalenderTermine record. Progress text
' goes to Msg, and errors go to WriteErrorLog.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Auth.OAuth2
Imports System.Threading
Imports Google.Apis.Util
Imports Google.Apis.Auth
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Google.Apis.Util.Store
Imports System.Globalization
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Data
Imports System.Data.OleDb
Imports DAO

Partial Public Class GoogleCalendar
    Inherits Form

    ''' <summary>
    ''' Returns the Nr of the first matching Mitarb row whose Nr is not DBNull. It returns 0 when
    ''' nothing matches, when every Nr is null, or when any database error occurs (the error is
    ''' logged). If Nr cannot be parsed, TryParse leaves it at 0.
    ''' </summary>
    Private Function GetMitarbeiterNrFromEmail_MySQL(Email As String) As Long
        Try
            Dim ConString As String = "server=" & Me.MySqlServer & ";uid=" & Me.MySqlUser & ";pwd=" & Me.MySqlPW & ";database=" & Me.MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim cn As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim da As New MySqlDataAdapter
            Dim ds As New DataSet
            Using cn
                cn = New MySqlConnection(ConString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT Nr, GoogleCalEmail FROM Mitarb WHERE GoogleCalEmail = @Email"
                ' The e-mail is passed as a parameter, not concatenated, so quotes in the address
                ' cannot change the SQL.
                cmd.Parameters.AddWithValue("@Email", Email)
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            If ds.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    If IsDBNull(row("Nr")) = False Then
                        Dim Nr As Long = 0
                        Long.TryParse(row("Nr").ToString, Nr)
                        Return Nr
                    End If
                Next
            Else
                Return 0
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return 0
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns True whenever the select succeeded, even if no row has this Nr or the per-row Update
    ''' failed. It returns False only if opening or filling throws.
    ''' </summary>
    Private Function SetRefreshToken_Access(ByVal MitNr As Integer, ByVal _RefreshToken As String) As Boolean
        Dim cn As OleDbConnection = Nothing
        Try
            Dim ds As New DataSet
            Dim DBCon As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(DBCon)
            cn.Open()
            Dim cm As New OleDbCommand
            Dim da As New OleDbDataAdapter
            cm.Connection = cn

            cm.CommandText = "Select Nr, GoogleCalReToken From Mitarb where Nr = " & MitNr
            da.SelectCommand = cm
            ' AddWithKey loads the primary key into the table, which OleDbCommandBuilder needs to
            ' generate the UPDATE command used by da.Update.
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                Msg = "Speichere Token für Mitarbeiter: " & MitNr
                For Each row As DataRow In ds.Tables(0).Rows
                    row.BeginEdit()
                    row.Item("GoogleCalReToken") = _RefreshToken
                    row.EndEdit()
                    ' The builder attaches itself to the adapter, so da.Update can send the edited
                    ' row back without a hand-written UPDATE statement.
                    Dim cb As New OleDbCommandBuilder(da)
                    Try
                        da.Update(ds.Tables(0))
                        Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    Catch ex As Exception
                        ' An Update failure is shown and logged but does not change the return
                        ' value.
                        MsgBox(ex.Message & vbNewLine & ex.StackTrace)
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                Next
            End If
            cn.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the shared fields to one employee at a time, so each later call in the loop works on
    ''' the employee set in that iteration.
    ''' </summary>
    Private Sub GetRefreshToken_Access()
        Dim cn As OleDbConnection = Nothing
        Try
            Dim ds As New DataSet
            Dim DBCon As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Me.AccessDatenpfad
            cn = New OleDbConnection(DBCon)
            cn.Open()
            Dim cm As New OleDbCommand
            Dim da As New OleDbDataAdapter
            cm.Connection = cn

            ' Rows with a NULL token or an empty token are both excluded, so every processed row
            ' has a token to authenticate with.
            cm.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"
            da.SelectCommand = cm
            da.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Me.RefreshToken = row("GoogleCalReToken").ToString
                    Me.Cal_ID = row("GoogleCalEmail").ToString
                    Me.MitNr = CInt(row("Nr"))
                    ' The scope is added on each iteration, before credentials are requested.
                    Me.scopes.Add(CalendarService.Scope.Calendar)
                    ' The credential is cleared first so that a failed GetGredentials leaves it
                    ' Nothing, and that employee is skipped instead of reusing the previous
                    ' employee's credential.
                    Me.OAUth2Credential = Nothing
                    ' Wait blocks until the async credential request finishes, keeping employees
                    ' strictly sequential.
                    Me.GetGredentials().Wait()
                    If Me.OAUth2Credential Is Nothing = False Then
                        Dim curDate As Date = Now
                        ' The window passed to GetEvents_Access runs from one day before now up to
                        ' now.
                        Dim DaysBefore As Date = Now.AddDays(-1)
                        Me.Msg = "Mitarbeiter: " & Me.MitNr & " mit dem Konto: " & Me.Cal_ID & " wird synchronisiert"
                        Me.GetEvents_Access(Me.MitNr, Me.Cal_ID, curDate, DaysBefore)
                        ' skipGoogleAccount is checked again before each later step, so if any
                        ' step sets it, the remaining steps for this employee are skipped.
                        If Me.skipGoogleAccount = False Then
                            Me.AddEventFromPN_Calendar_Access(Me.MitNr, Me.Cal_ID, curDate)
                        End If

                        If Me.skipGoogleAccount = False Then
                            Me.DeleteEventFromPN_Calendar_Access(Me.MitNr, Me.Cal_ID, curDate)
                        End If

                        If Me.skipGoogleAccount = False Then
                            Me.DeleteLonleyPN_Calendar_Access(Me.MitNr, Me.Cal_ID, curDate)
                        End If

                    End If
                Next
            End If
            ' An exception anywhere in the loop jumps to the handler, so the remaining employees
            ' are not processed in this run.
            cn.Close()
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the ID of the new KalenderTermine record, or 0 if no record was added or an error
    ''' occurred. A DAO engine is created through its COM class ID and used instead of OleDb.
    ''' </summary>
    Private Function GetEvents_AddEventToPN(ByVal calendarEvent As Google.Apis.Calendar.v3.Data.Event, ByVal MitarbNr As Integer, ByVal SyncTime As Date) As Integer
        Try
            Dim Updated As Date
            Dim vonZeit As DateTime
            Dim bisZeit As DateTime
            Dim DAO_db As DAO.Database
            Dim daoClsid As New Guid("00000100-0000-0010-8000-00AA006D2EA4")

            Dim engine As DAO.DBEngine = Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(daoClsid))
            Dim dao_rs As DAO.Recordset
            Dim newID As Integer = 0
            DAO_db = engine.OpenDatabase(AccessDatenpfad, Nothing, False)
            ' The filter ID = -1 is meant to return an empty recordset that serves only as a
            ' target for AddNew.
            dao_rs = DAO_db.OpenRecordset("SELECT * FROM KalenderTermine WHERE ID = -1", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)

            If dao_rs.EOF Then
                dao_rs.AddNew()

                Updated = New Date(calendarEvent.Updated.Value.Year, calendarEvent.Updated.Value.Month, calendarEvent.Updated.Value.Day, calendarEvent.Updated.Value.Hour, calendarEvent.Updated.Value.Minute, calendarEvent.Updated.Value.Second)
                dao_rs.Fields("MitarbeiterNr").Value = MitarbNr
                If calendarEvent.Start.DateTime Is Nothing = False Then
                    dao_rs.Fields("vonDatum").Value = New Date(calendarEvent.Start.DateTime.Value.Year, calendarEvent.Start.DateTime.Value.Month, calendarEvent.Start.DateTime.Value.Day)
                    ' Access stores time-only values on the base date 1899-12-30, so only the
                    ' hour, minute and second of the Google time are kept.
                    vonZeit = New DateTime(1899, 12, 30, calendarEvent.Start.DateTime.Value.Hour, calendarEvent.Start.DateTime.Value.Minute, calendarEvent.Start.DateTime.Value.Second)
                    dao_rs.Fields("vonZeit").Value = vonZeit
                Else
                    dao_rs.Fields("vonDatum").Value = calendarEvent.Start.Date
                    ' All-day events have only Start.Date, so a fixed start time of 06:00 is
                    ' stored.
                    vonZeit = New DateTime(1899, 12, 30, 6, 0, 0)
                    dao_rs.Fields("vonZeit").Value = vonZeit
                End If
                dao_rs.Fields("LastUpdated").Value = calendarEvent.Updated.Value

                If calendarEvent.End.DateTime Is Nothing = False Then
                    dao_rs.Fields("bisDatum").Value = New Date(calendarEvent.End.DateTime.Value.Year, calendarEvent.End.DateTime.Value.Month, calendarEvent.End.DateTime.Value.Day)
                    bisZeit = New DateTime(1899, 12, 30, calendarEvent.End.DateTime.Value.Hour, calendarEvent.End.DateTime.Value.Minute, calendarEvent.End.DateTime.Value.Second)
                    dao_rs.Fields("bisZeit").Value = bisZeit
                Else
                    ' Google's all-day End.Date is exclusive. For a one-day event starting on day
                    ' D, End.Date is D+1, so subtracting one day stores bisDatum = D, with a fixed
                    ' end time of 22:00.
                    Dim dEndDate As Date = DateAdd(DateInterval.Day, -1, CDate(calendarEvent.End.Date))
                    dao_rs.Fields("bisDatum").Value = dEndDate
                    bisZeit = New DateTime(1899, 12, 30, 22, 0, 0)
                    dao_rs.Fields("bisZeit").Value = bisZeit
                End If

                If calendarEvent.Summary Is Nothing = False Then
                    If calendarEvent.Summary.Length > 50 Then
                        ' Suchbegriff holds at most 50 characters, and Mid(…, 1, 50) keeps the
                        ' first 50.
                        dao_rs.Fields("Suchbegriff").Value = Mid(calendarEvent.Summary.ToString, 1, 50)
                    Else
                        dao_rs.Fields("Suchbegriff").Value = calendarEvent.Summary.ToString
                    End If
                Else
                    dao_rs.Fields("Suchbegriff").Value = ""
                End If

                If calendarEvent.Description Is Nothing = False Then
                    dao_rs.Fields("Beschreibung").Value = calendarEvent.Description.ToString
                Else
                    dao_rs.Fields("Beschreibung").Value = ""
                End If

                dao_rs.Fields("GoogleUID").Value = calendarEvent.Id.ToString

                ' The sync time is rebuilt without fractions of a second, so it matches the
                ' whole-second precision of stored dates.
                dao_rs.Fields("GoogleSyncTime").Value = New Date(SyncTime.Year, SyncTime.Month, SyncTime.Day, SyncTime.Hour, SyncTime.Minute, SyncTime.Second)
                ' Marks Google as the source of this record.
                dao_rs.Fields("GoogleSyncMaster").Value = "Google"
                dao_rs.Fields("GoogleEditURL").Value = calendarEvent.HtmlLink.ToString
                If calendarEvent.Recurrence Is Nothing = False Then
                    dao_rs.Fields("IsRecurring").Value = True
                Else
                    dao_rs.Fields("IsRecurring").Value = False
                End If
                ' For an instance of a recurring series, the record is linked to the local GUID of
                ' the series master, and the series' LastUpdated is set to this event's Updated
                ' time.
                If calendarEvent.RecurringEventId Is Nothing = False Then
                    Dim MasterKalGUID As String = GetKalGUID_FromGoogleUID_PN_Access(calendarEvent.RecurringEventId)
                    dao_rs.Fields("ParentRecurringGUID").Value = MasterKalGUID
                    SetLastUpdated_KalTermin_Serie_Access_DAO(calendarEvent.RecurringEventId, calendarEvent.Updated.Value)

                Else
                    dao_rs.Fields("ParentRecurringGUID").Value = ""
                End If
                ' The ID is read before Update, while the added record is still the current one.
                ' After Update, DAO returns to the record that was current before AddNew.
                newID = CInt(dao_rs.Fields("ID").Value)


                dao_rs.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                dao_rs.Close()
            End If
            DAO_db.Close()
            Return newID
        Catch ex As Exception
            ' If(Summary, "") prevents a null summary from causing a second exception inside the
            ' logging call.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace & vbNewLine & "Google_UID : " & calendarEvent.Id.ToString & vbNewLine & "Suchbegriff: " & If(calendarEvent.Summary, "").ToString)
            Return 0
        End Try
    End Function
End Class
