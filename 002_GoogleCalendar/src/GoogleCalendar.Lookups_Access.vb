Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

#Region "Declares"

#End Region
    ''' <summary>
    ''' Records one instance of a Google recurring series as a row in
    ''' KalenderTermineSerieExceptions, linked to the local series row found through RecEventID. A
    ''' row is only inserted when none yet carries the instance's id, so an existing exception row
    ''' is never changed here. All failures are logged and swallowed, so the caller cannot tell
    ''' whether a row was written.
    ''' </summary>
    Private Sub Check_RecurringEventID_InKalenderTermineExceptions_Access_OLEDB(ByVal RecEventID As String, ByVal CalEvent As [Event])
        'Googleeintrag nicht recuriing
        'Fehlender/fehlerhafter Eintrag
        'Angelegten records braucht keine Nachbearbeitung werden, da Google bereits OK
        Try
            ' In VB a Nothing string compares equal to "", so an event with no RecurringEventId at
            ' all also leaves here.
            If CalEvent.RecurringEventId = "" Then Exit Sub

            Dim cmd As New OleDbCommand
            Dim cmdBuilder As OleDbCommandBuilder
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim TerminSerieID As Integer
            ' Resolves the series' Google id to the KalenderTermine ID. The lookup returns 0 both
            ' when no row matches and when it fails, so either case ends the method without
            ' writing.
            TerminSerieID = GetKalID_FromGoogleUID_PN_Access(RecEventID)
            If TerminSerieID = 0 Then Exit Sub

            Dim AccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New OleDbConnection

            Using cn
                cn = New OleDbConnection(AccessConnectionString)
                cn.Open()
                cmd.Connection = cn
                ' Selects by the instance id, not the series id, so each instance gets at most one
                ' row from this method, and calling it again for the same instance inserts
                ' nothing.
                cmd.CommandText = "SELECT * FROM KalenderTermineSerieExceptions WHERE GoogleInstanceID = @GoogleInstanceID"
                cmd.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            'ds contains one table and we retrieve it with Tables(0)
            cmdBuilder = New OleDbCommandBuilder(da)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            cmdBuilder.RefreshSchema()

            If ds.Tables(0).Rows.Count = 0 Then
                ' The insert runs on cn, which was closed at the end of the select and is opened
                ' again just before ExecuteNonQuery.
                Dim NEWcmd As New OleDbCommand
                NEWcmd.Connection = cn

                ' OLE DB binds by position, so the columns follow the order in which the parameters
                ' are added below.
                NEWcmd.CommandText = "INSERT INTO KalendertermineSerieExceptions ([LastUpdated], [StartDate], [StartTime], [EndDate], [EndTime], OldStartDateTime, OldEndDateTime, KalID, Deleted, GoogleInstanceID) " &
                    " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID); "
                ' The update time is rebuilt without milliseconds. Updated.Value throws when
                ' Google sent no update time, and the outer Catch then logs it, so nothing is
                ' inserted.
                NEWcmd.Parameters.AddWithValue("@LastUpdated", OleDbType.DBTimeStamp).Value = New DateTime(CalEvent.Updated.Value.Year, CalEvent.Updated.Value.Month, CalEvent.Updated.Value.Day, CalEvent.Updated.Value.Hour, CalEvent.Updated.Value.Minute, CalEvent.Updated.Value.Second)


                If CalEvent.Start.DateTime IsNot Nothing Then
                    ' Date and clock time go into separate columns as OLE Automation doubles. The
                    ' date part is a whole number of days counted from 30 Dec 1899, so 1 Jan 1900
                    ' at midnight gives 2.0.
                    Dim datenswert As New DateTime(CalEvent.Start.DateTime.Value.Year, CalEvent.Start.DateTime.Value.Month, CalEvent.Start.DateTime.Value.Day)
                    NEWcmd.Parameters.AddWithValue("@StartDate", OleDbType.Double).Value = datenswert.ToOADate
                    ' Building the time on 30 Dec 1899, day zero of the OLE Automation scale,
                    ' leaves only the fraction of a day: 14:30:00 gives 14.5/24, about 0.6042.
                    Dim datenSTD = New DateTime(1899, 12, 30, CalEvent.Start.DateTime.Value.Hour, CalEvent.Start.DateTime.Value.Minute, CalEvent.Start.DateTime.Value.Second)
                    NEWcmd.Parameters.AddWithValue("@StartTime", OleDbType.Double).Value = datenSTD.ToOADate
                Else
                    ' All-day events carry only a date string, which CDate parses. The start time
                    ' is fixed at 06:00, stored as 0.25.
                    NEWcmd.Parameters.AddWithValue("@StartDate", OleDbType.Double).Value = CDate(CalEvent.Start.Date).ToOADate
                    Dim myTime As DateTime = New DateTime(1899, 12, 30, 6, 0, 0)
                    NEWcmd.Parameters.AddWithValue("@StartTime", OleDbType.Double).Value = myTime.ToOADate
                End If

                If CalEvent.End.DateTime IsNot Nothing Then
                    Dim datenswert As New DateTime(CalEvent.End.DateTime.Value.Year, CalEvent.End.DateTime.Value.Month, CalEvent.End.DateTime.Value.Day)
                    NEWcmd.Parameters.AddWithValue("@EndDate", OleDbType.Double).Value = datenswert.ToOADate
                    Dim datenswert1 As New DateTime(1899, 12, 30, CalEvent.End.DateTime.Value.Hour, CalEvent.End.DateTime.Value.Minute, CalEvent.End.DateTime.Value.Second)
                    NEWcmd.Parameters.AddWithValue("@EndTime", OleDbType.Double).Value = datenswert1.ToOADate
                Else
                    ' Google's end date for all-day events is exclusive, so one day is taken off:
                    ' a one-day event on the 5th arrives with End.Date on the 6th and is stored as
                    ' the 5th. The end time is fixed at 22:00, about 0.9167.
                    NEWcmd.Parameters.AddWithValue("@EndDate", OleDbType.Double).Value = DateAdd(DateInterval.Day, -1, CDate(CalEvent.End.Date)).ToOADate
                    Dim myTime As DateTime = New DateTime(1899, 12, 30, 22, 0, 0)
                    NEWcmd.Parameters.AddWithValue("@EndTime", OleDbType.Double).Value = myTime.ToOADate
                End If

                ' A nullable DateTime without a value boxes to Nothing, which If turns into
                ' DBNull, so a timeless original start is stored as null.
                NEWcmd.Parameters.AddWithValue("@OldStartDateTime", OleDbType.Double).Value = If(CType(CalEvent.OriginalStartTime.DateTime, Object), DBNull.Value)

                ' The original end is the original start plus the instance's duration.
                NEWcmd.Parameters.AddWithValue("@OldEndDateTime", OleDbType.Double).Value = If(CType(CalEvent.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                ' KalID links the exception to the series row found above.
                NEWcmd.Parameters.AddWithValue("@KalID", TerminSerieID)


                ' Google reports a deleted instance of a series with status "cancelled". The
                ' instance is still stored as a row, with Deleted set, rather than skipped.
                If CalEvent.Status = "cancelled" Then
                    NEWcmd.Parameters.AddWithValue("@Deleted", True)
                Else
                    NEWcmd.Parameters.AddWithValue("@Deleted", False)
                End If
                NEWcmd.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)
                Try
                    cn.Open()
                    NEWcmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    ' An insert failure is logged together with the series ID, and the method then
                    ' returns normally.
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & TerminSerieID)
                End Try

            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text of Field from the first row that Filter selects in Table, in the database
    ''' file named by AccessData followed by DB. Table, Field and Filter are pasted into the SQL as
    ''' given, so Filter must be a complete condition such as feld = 'Google_KalenderSyncTage'. No
    ''' row, a null value and any error all give "", so callers cannot tell these cases apart.
    ''' </summary>
    Private Function GetValueFromTable_Access(ByVal Table As String, ByVal Field As String, ByVal Filter As String, ByVal DB As String) As String
        Try
            Dim conString As String
            conString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessData & DB

            Dim value As String
            Dim cmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataTable
            Dim cn As New OleDbConnection
            Using cn
                cn = New OleDbConnection(conString)

                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT " & Field & " FROM " & Table & " WHERE " & Filter
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            If ds.Rows.Count > 0 Then
                ' Every pass returns, so only the first row is read.
                For Each row As DataRow In ds.Rows
                    ' The backticks are needed in the SQL for names with spaces but are not part
                    ' of the DataRow column name, so `Datum Von` is looked up as Datum Von.
                    Field = Field.Replace("`", "") 'Behandlung von Felder mit Leerzeichen :  Kopfdaten.`Datum Von`
                    value = row(Field).ToString
                    Return value
                Next
            Else
                Return ""
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the Google id of one instance of a series. The local series row is found by GUID, and
    ''' its GoogleUID names the series at Google. The method returns the instance whose start and
    ''' end both equal the given times. It returns "" when nothing matches or on any error, which is
    ''' also logged.
    ''' </summary>
    Private Function GetChildGoogleUID_FromKalID_PN_Access(ByVal GUID As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime) As String

        'Liefert die UniqueID des der Veranstaltung aus der GoogleCalendar-Cloud aus der KalenderTermine-Tabelle
        Try
            Dim AccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New OleDbConnection

            Dim cmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim googleID As String = String.Empty
            Dim googleIDChild As String = String.Empty
            Using cn
                cn = New OleDbConnection(AccessConnectionString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermine WHERE GUID = @GUID"
                cmd.Parameters.AddWithValue("@GUID", If(GUID, ""))
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            ' If several rows share the GUID, the GoogleUID of the last one is used. With no row,
            ' googleID stays empty and is still sent to Google.
            If Not ds.Tables(0).Rows.Count = 0 Then

                For Each row As DataRow In ds.Tables(0).Rows
                    googleID = (row("GoogleUID"))
                Next

            End If


            Dim lookupRequest = service.Events.Instances(Cal_ID, googleID)
            lookupRequest.ShowDeleted = True 'wird benötigt um die deleted-Schlüssel zu erhalten!
            ' Only the first page of results is read, so at most 2500 instances are checked.
            lookupRequest.MaxResults = 2500
            ' Instances that ended before three days ago are not listed and so cannot be matched.
            lookupRequest.TimeMin = Now.AddDays(-3)

            Dim lookupResult As Events = lookupRequest.Execute()
            Dim events As List(Of [Event]) = lookupResult.Items

            For Each evt As [Event] In events
                ' The comparison is exact, so the caller's times must equal Google's to the
                ' second. All-day instances have no DateTime, so the nullable comparison yields
                ' Nothing, which If treats as false, and they never match. If several instances
                ' match, the last one wins.
                If evt.Start.DateTime = StartDateTime AndAlso evt.End.DateTime = EndDateTime Then
                    googleIDChild = evt.Id
                End If

            Next

            Return googleIDChild


        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the GUID text of the first KalenderTermine row linked to the Google id ID, or ""
    ''' when none matches or the lookup fails.
    ''' </summary>
    Private Function GetKalGUID_FromGoogleUID_PN_Access(ByVal ID As String) As String

        Try

            Dim AccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New OleDbConnection

            Dim cmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim GUID As String = String.Empty
            Using cn
                cn = New OleDbConnection(AccessConnectionString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
                ' A Nothing id is sent as "", so it matches only rows whose GoogleUID is an empty
                ' string, never null ones.
                cmd.Parameters.AddWithValue("@GoogleUID", If(ID, ""))
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            If Not ds.Tables(0).Rows.Count = 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    GUID = (row("GUID").ToString)
                    GUID.Replace("{", "") 'Klammern und Leerzeichen würden bei der KalenderGUID-Erstellung als FileName benötigt
                    GUID.Replace("}", "")
                    GUID.Replace(" ", "")
                    Return GUID
                Next
            End If
            Return ""

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""

        End Try

    End Function
    ''' <summary>
    ''' Same lookup as the one by Google id, keyed by the local ID instead. The Integer is
    ''' concatenated into the SQL, so it can add only digits and a sign.
    ''' </summary>
    Private Function GetKalGUID_FromKalID_PN_Access(ByVal ID As Integer) As String

        Try

            Dim AccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New OleDbConnection

            Dim cmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim GUID As String = String.Empty
            Using cn
                cn = New OleDbConnection(AccessConnectionString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermine WHERE ID = " & ID
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            If Not ds.Tables(0).Rows.Count = 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    GUID = (row("GUID").ToString)
                    GUID.Replace("{", "") 'Klammern und Leerzeichen würden bei der KalenderGUID-Erstellung als FileName benötigt
                    GUID.Replace("}", "")
                    GUID.Replace(" ", "")
                    Return GUID
                Next
            End If
            Return ""

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the ID of the first KalenderTermine row linked to the Google id ID. A result of 0
    ''' means no row matched or the lookup failed.
    ''' Check_RecurringEventID_InKalenderTermineExceptions_Access_OLEDB stops on 0, while
    ''' SetLastUpdated_KalTermin_Serie_Access_DAO goes on and queries ID = 0.
    ''' </summary>
    Private Function GetKalID_FromGoogleUID_PN_Access(ByVal ID As String) As Integer

        Try

            Dim AccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New OleDbConnection

            Dim cmd As New OleDbCommand
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim KalID As String = String.Empty
            Using cn
                cn = New OleDbConnection(AccessConnectionString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
                cmd.Parameters.AddWithValue("@GoogleUID", If(ID, ""))
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using
            If Not ds.Tables(0).Rows.Count = 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    ' The ID passes through the String KalID and is converted back to Integer on
                    ' return, so 42 becomes "42" and then 42 again.
                    KalID = (row("ID"))
                    Return KalID
                Next
            End If
            Return 0

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return 0

        End Try

    End Function
End Class
