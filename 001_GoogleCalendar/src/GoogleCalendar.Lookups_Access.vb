' Links Google Calendar events to rows in a local Access database and records the instances of
' recurring series in KalenderTermineSerieExceptions. The lookup functions each open their own OLE
' DB connection and fill a DataSet from one SELECT. Each returns a value from the first matching
' row, or an empty string or zero when nothing matches or an error has been logged. The two
' instance writers depend on these lookups: the OLE DB writer first needs the local ID behind a
' Google UID, and the DAO writer stores the local GUID for a known local ID. Both split Google
' times into separate Access date and time columns, with each time anchored to 30 December 1899,
' the OLE Automation zero day.
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Inserts one exception row for a single recurring instance, unless a row with the same Google
    ''' instance ID already exists. RecEventID finds the parent series row and CalEvent supplies the
    ''' instance data. Errors are logged, not thrown.
    ''' </summary>
    Private Sub Check_RecurringEventID_InKalenderTermineExceptions_Access_OLEDB(ByVal RecEventID As String, ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event)
        Try
            ' In VB a Nothing string also equals "", so events with no series ID leave here as
            ' well.
            If CalEvent.RecurringEventId = "" Then
                Exit Sub
            End If
            Dim KalID As Integer = GetKalID_FromGoogleUID_PN_Access(RecEventID)
            ' Comparing an Integer to Nothing compares it to 0, which the lookup returns when no
            ' local row matches or an error occurred.
            If KalID = Nothing Then
                Exit Sub
            End If

            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + AccessDatenpfad
            Dim oConn As New System.Data.OleDb.OleDbConnection
            Dim oCmd As New System.Data.OleDb.OleDbCommand
            Dim oAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim oDS As New DataSet

            Using (oConn)
                oConn = New System.Data.OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                ' The check is keyed on the Google instance ID, so running this again for the same
                ' instance adds no second row.
                oCmd.CommandText = "SELECT * FROM KalenderTermineSerieExceptions WHERE GoogleInstanceID = ?"
                oCmd.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using

            Dim oDSCmdbuilder As New OleDb.OleDbCommandBuilder(oAdapter)
            oDSCmdbuilder.ConflictOption = ConflictOption.OverwriteChanges
            oDSCmdbuilder.RefreshSchema()

            ' Rows.Count = Nothing means Count = 0, so the insert runs only when no row exists for
            ' this instance.
            If oDS.Tables(0).Rows.Count = Nothing Then
                Dim oCmd2 As New OleDb.OleDbCommand
                ' The Using block disposes only the connection object that existed when it was
                ' entered; the one created inside it was just closed, so it can be reopened below.
                oCmd2.Connection = oConn
                ' OLE DB binds parameters by position, not by name, so the order of the
                ' AddWithValue calls below must match the order of the VALUES list.
                oCmd2.CommandText = "INSERT INTO KalendertermineSerieExceptions ([LastUpdated], [StartDate], [StartTime], [EndDate], [EndTime], OldStartDateTime, OldEndDateTime, KalID, Deleted, GoogleInstanceID) " &
                     " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID); "

                ' The enum passed to AddWithValue is only an initial value that .Value then
                ' replaces. Rebuilding the Date from its parts drops fractions of a second.
                oCmd2.Parameters.AddWithValue("@LastUpdated", OleDb.OleDbType.DBTimeStamp).Value = New Date(CalEvent.Updated.Value.Year, CalEvent.Updated.Value.Month, CalEvent.Updated.Value.Day, CalEvent.Updated.Value.Hour, CalEvent.Updated.Value.Minute, CalEvent.Updated.Value.Second)
                If CalEvent.Start.DateTime.HasValue = True Then
                    ' Only the date part is kept as an OA double; for example, 15 March 2024 10:30
                    ' becomes 45366.0.
                    oCmd2.Parameters.AddWithValue("@StartDate", OleDb.OleDbType.Double).Value = (New Date(CalEvent.Start.DateTime.Value.Year, CalEvent.Start.DateTime.Value.Month, CalEvent.Start.DateTime.Value.Day)).ToOADate
                    ' Placing the time on 30 December 1899, OA day 0, leaves only the fraction of
                    ' a day: 10:30 becomes 0.4375.
                    Dim datum As New Date(1899, 12, 30, CalEvent.Start.DateTime.Value.Hour, CalEvent.Start.DateTime.Value.Minute, CalEvent.Start.DateTime.Value.Second)
                    oCmd2.Parameters.AddWithValue("@StartTime", OleDb.OleDbType.Double).Value = datum.ToOADate
                Else

                    ' An all-day instance has only the Date text, which CDate parses. A fixed
                    ' start of 06:00 (0.25) is stored.
                    oCmd2.Parameters.AddWithValue("@StartDate", OleDb.OleDbType.Double).Value = CDate(CalEvent.Start.Date).ToOADate
                    Dim datum As New Date(1899, 12, 30, 6, 0, 0)
                    oCmd2.Parameters.AddWithValue("@StartTime", OleDb.OleDbType.Double).Value = datum.ToOADate
                End If
                If CalEvent.End.DateTime.HasValue = True Then
                    oCmd2.Parameters.AddWithValue("@EndDate", OleDb.OleDbType.Double).Value = (New Date(CalEvent.End.DateTime.Value.Year, CalEvent.End.DateTime.Value.Month, CalEvent.End.DateTime.Value.Day)).ToOADate
                    Dim datum As New Date(1899, 12, 30, CalEvent.End.DateTime.Value.Hour, CalEvent.End.DateTime.Value.Minute, CalEvent.End.DateTime.Value.Second)
                    oCmd2.Parameters.AddWithValue("@EndTime", OleDb.OleDbType.Double).Value = datum.ToOADate
                Else

                    ' Google's all-day end date is exclusive, so one day is taken off.
                    oCmd2.Parameters.AddWithValue("@EndDate", OleDb.OleDbType.Double).Value = DateAdd(DateInterval.Day, -1, CDate(CalEvent.End.Date)).ToOADate
                    ' All-day instances get a fixed end time of 22:00, about 0.9167. A one-day
                    ' event on 15 March has End.Date 16 March and is stored as ending on the 15th.
                    Dim datum As New Date(1899, 12, 30, 22, 0, 0)
                    oCmd2.Parameters.AddWithValue("@EndTime", OleDb.OleDbType.Double).Value = datum.ToOADate
                End If

                ' An all-day instance has no date-time, so its old start and end are stored as Null.
                ' The original end is the original start plus the instance's duration.
                oCmd2.Parameters.AddWithValue("@OldStartDateTime", OleDb.OleDbType.Double).Value = If(CType(CalEvent.OriginalStartTime.DateTime, Object), DBNull.Value)
                ' Example: original start 10:00 and the instance moved to 14:00–15:30 gives an old
                ' end of 11:30. If any of the three date-times is missing, the sum is Nothing and
                ' Null is stored.
                oCmd2.Parameters.AddWithValue("@OldEndDateTime", OleDb.OleDbType.Double).Value = If(CType(CalEvent.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)

                oCmd2.Parameters.AddWithValue("@KalID", KalID)
                ' Google marks deleted instances with status "cancelled", so they are kept as rows
                ' flagged Deleted rather than skipped.
                If CalEvent.Status = "cancelled" Then
                    oCmd2.Parameters.AddWithValue("@Deleted", True)
                Else
                    oCmd2.Parameters.AddWithValue("@Deleted", False)
                End If
                oCmd2.Parameters.AddWithValue("@GoogleInstanceID", CalEvent.Id)


                ' An insert failure is logged together with the KalID and does not reach the outer
                ' handler.
                Try
                    oConn.Open()
                    oCmd2.ExecuteNonQuery()
                    oConn.Close()
                Catch ex As Exception
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & KalID)
                End Try
            End If

        Catch ex1 As Exception
            WriteErrorLog(ex1.Message & "_" & ex1.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text of Field from the first row of Table that matches Filter, in the database
    ''' file AccessData &amp; DB. Returns an empty string when no row matches or an error is logged.
    ''' All three arguments are joined into the SQL text as given, so callers must pass valid Access
    ''' SQL fragments.
    ''' </summary>
    Private Function GetValueFromTable_Access(ByVal Table As String, ByVal Field As String, ByVal Filter As String, ByVal DB As String) As String
        Try
            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessData & DB
            Dim oConn As New OleDb.OleDbConnection
            Dim oCmd As New OleDb.OleDbCommand
            Dim oAdapter As New OleDb.OleDbDataAdapter
            Dim oDS As New DataTable

            Using (oConn)
                oConn = New OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = "SELECT " & Field & " FROM " & Table & " WHERE " & Filter
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using

            If oDS.Rows.Count > 0 Then

                For Each oRow As DataRow In oDS.Rows
                    ' A field name quoted in backticks, such as `Start Date`, is needed in the
                    ' SQL, but the DataTable column has no backticks, so they are removed before
                    ' the lookup.
                    Dim FieldCorr As String = Field.Replace("`", "")
                    GetValueFromTable_Access = oRow(FieldCorr).ToString
                    Exit For
                Next
            Else
                GetValueFromTable_Access = ""
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            GetValueFromTable_Access = ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the Google ID of one occurrence of a series. The local row with this GUID gives the
    ''' series' Google UID, and Google's Instances list for that series is then searched for an
    ''' occurrence with exactly these start and end times. Returns empty when nothing matches or on
    ''' error.
    ''' </summary>
    Private Function GetChildGoogleUID_FromKalID_PN_Access(ByVal GUID As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime) As String
        Try
            'find our event
            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + AccessDatenpfad
            Dim oConn As New System.Data.OleDb.OleDbConnection
            Dim oCmd As New System.Data.OleDb.OleDbCommand
            Dim oAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim oDS As New DataSet

            Dim ID As String = String.Empty
            Dim MatchingGoogleUID As String = String.Empty
            Using (oConn)
                oConn = New System.Data.OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = "SELECT * FROM KalenderTermine WHERE GUID = ?"
                ' A Nothing GUID is sent as an empty string.
                oCmd.Parameters.AddWithValue("@GUID", If(GUID, String.Empty))
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using
            ' A nonzero count converts to True. If several rows match, the GoogleUID of the last
            ' one is used.
            If oDS.Tables(0).Rows.Count Then
                For Each orow As DataRow In oDS.Tables(0).Rows
                    ID = orow("GoogleUID")
                Next
            End If

            Dim evListRequest = service.Events.Instances(Cal_ID, ID)
            evListRequest.ShowDeleted = True
            evListRequest.MaxResults = 2500
            ' Only occurrences from three days ago onward are requested, deleted ones included, at
            ' most 2500 of them. Only this single page of results is read, so older occurrences
            ' are never found.
            evListRequest.TimeMin = DateTime.Now.AddDays(-3)
            Dim evlist = evListRequest.Execute

            Dim eventis As List(Of Google.Apis.Calendar.v3.Data.Event) = evlist.Items
            For Each ev As Google.Apis.Calendar.v3.Data.Event In eventis
                ' Both sides are nullable. All-day occurrences have no DateTime, the comparison
                ' yields Nothing, and If treats that as False, so they never match. If several
                ' occurrences match, the last one wins.
                If ev.Start.DateTime = StartDateTime AndAlso ev.End.DateTime = EndDateTime Then
                    MatchingGoogleUID = ev.Id
                End If
            Next
            Return MatchingGoogleUID
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Returns the local GUID stored for a Google UID, taken from the first matching
    ''' KalenderTermine row, or an empty string when there is none or an error is logged.
    ''' </summary>
    Private Function GetKalGUID_FromGoogleUID_PN_Access(ByVal ID As String) As String
        Try

            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + AccessDatenpfad
            Dim oConn As New System.Data.OleDb.OleDbConnection
            Dim oCmd As New System.Data.OleDb.OleDbCommand
            Dim oAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim oDS As New DataSet

            Dim ReturnID As String = String.Empty
            Using (oConn)
                oConn = New System.Data.OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = ?"
                oCmd.Parameters.AddWithValue("@GoogleUID", If(ID, String.Empty))
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using
            If oDS.Tables(0).Rows.Count = Nothing Then
                Return ""
            End If
            For Each orow As DataRow In oDS.Tables(0).Rows
                ReturnID = orow("GUID").ToString
                ReturnID.Replace("{", "")
                ReturnID.Replace("}", "")
                ReturnID.Replace(" ", "")
                Return ReturnID
            Next

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same as the lookup above but keyed by the local numeric ID. Because the ID is an Integer,
    ''' its text joined into the SQL contains only digits and possibly a minus sign.
    ''' </summary>
    Private Function GetKalGUID_FromKalID_PN_Access(ByVal ID As Integer) As String
        Try

            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + AccessDatenpfad
            Dim oConn As New System.Data.OleDb.OleDbConnection
            Dim oCmd As New System.Data.OleDb.OleDbCommand
            Dim oAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim oDS As New DataSet

            Dim ReturnID As String = String.Empty
            Using (oConn)
                oConn = New System.Data.OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = "SELECT * FROM KalenderTermine WHERE ID = " & ID
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using
            If oDS.Tables(0).Rows.Count = Nothing Then
                Return ""
            End If
            For Each orow As DataRow In oDS.Tables(0).Rows
                ReturnID = orow("GUID").ToString
                ReturnID.Replace("{", "")
                ReturnID.Replace("}", "")
                ReturnID.Replace(" ", "")
                Return ReturnID
            Next

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the local numeric ID for a Google UID, or 0 when no row matches or an error is
    ''' logged. The instance writer above treats 0 as not found.
    ''' </summary>
    Private Function GetKalID_FromGoogleUID_PN_Access(ByVal ID As String) As Integer
        Try

            Dim conStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + AccessDatenpfad
            Dim oConn As New System.Data.OleDb.OleDbConnection
            Dim oCmd As New System.Data.OleDb.OleDbCommand
            Dim oAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim oDS As New DataSet

            Dim ReturnID As String = String.Empty
            Using (oConn)
                oConn = New System.Data.OleDb.OleDbConnection(conStr)
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = ?"
                oCmd.Parameters.AddWithValue("@GoogleUID", If(ID, String.Empty))
                oAdapter.SelectCommand = oCmd
                oAdapter.Fill(oDS)
                oConn.Close()
            End Using
            If oDS.Tables(0).Rows.Count = Nothing Then
                Return 0
            End If
            For Each orow As DataRow In oDS.Tables(0).Rows
                ' The field comes back as an Object and is converted to Integer on return. Only
                ' the first row is read.
                Return orow("ID")
            Next

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Writes one DAO exception row for each instance in items that was edited or cancelled. Edited
    ''' means its Sequence differs from the series' Sequence. ID is the local series row, and its
    ''' GUID goes into KalGUID. A failed Update is logged and the loop goes on; any other error ends
    ''' the loop.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_Access_DAO(ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event, ByVal items As List(Of Google.Apis.Calendar.v3.Data.Event), ByVal ID As Integer, ByVal oConn As System.Data.OleDb.OleDbConnection)
        Dim dbEngine As New DAO.DBEngine
        Dim dbs As DAO.Database
        Dim rst As DAO.Recordset
        Try

            For Each ev As Google.Apis.Calendar.v3.Data.Event In items

                ' Sequence is the iCalendar revision counter, so an instance whose value differs
                ' from the series' has been changed on its own.
                If ev.Sequence <> CalEvent.Sequence OrElse ev.Status = "cancelled" Then
                    ' A new database and a new recordset are opened for each instance written.
                    dbs = dbEngine.OpenDatabase(AccessDatenpfad, Nothing, [ReadOnly]:=False)
                    rst = dbs.OpenRecordset("KalenderTermineSerieExceptions")
                    rst.AddNew()
                    rst.Fields("LastUpdated").Value = New DateTime(ev.Updated.Value.Year, ev.Updated.Value.Month, ev.Updated.Value.Day, ev.Updated.Value.Hour, ev.Updated.Value.Minute, ev.Updated.Value.Second)
                    If ev.Start.DateTime.HasValue = True Then
                        ' DAO takes Date values directly: the date part goes to StartDate and the
                        ' time, placed on 30 December 1899, goes to StartTime.
                        rst.Fields("StartDate").Value = New DateTime(ev.Start.DateTime.Value.Year, ev.Start.DateTime.Value.Month, ev.Start.DateTime.Value.Day)
                        Dim datum As New DateTime(1899, 12, 30, ev.Start.DateTime.Value.Hour, ev.Start.DateTime.Value.Minute, ev.Start.DateTime.Value.Second)
                        rst.Fields("StartTime").Value = datum
                    Else
                        rst.Fields("StartDate").Value = CDate(ev.Start.Date).ToOADate
                        Dim datum As New DateTime(1899, 12, 30, 6, 0, 0)
                        rst.Fields("StartTime").Value = datum
                    End If
                    If ev.End.DateTime.HasValue = True Then
                        rst.Fields("EndDate").Value = New DateTime(ev.End.DateTime.Value.Year, ev.End.DateTime.Value.Month, ev.End.DateTime.Value.Day)
                        Dim datum As New DateTime(1899, 12, 30, ev.End.DateTime.Value.Hour, ev.End.DateTime.Value.Minute, ev.End.DateTime.Value.Second)
                        rst.Fields("EndTime").Value = datum
                    Else
                        ' Google's all-day end date is exclusive, so one day is taken off.
                        rst.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(ev.End.Date))
                        Dim datum As New DateTime(1899, 12, 30, 22, 0, 0)
                        rst.Fields("EndTime").Value = datum
                    End If

                    ' Is Nothing = False means the original start is present. Without it, the
                    ' instance's own start is stored.
                    If ev.OriginalStartTime Is Nothing = False Then
                        rst.Fields("OldStartDateTime").Value = ev.OriginalStartTime.DateTime
                    Else
                        rst.Fields("OldStartDateTime").Value = ev.Start.DateTime
                    End If
                    ' The old end is the original start plus the series' duration.
                    rst.Fields("OldEndDateTime").Value = ev.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                    ' Runs one lookup query for each instance written.
                    rst.Fields("KalGUID").Value = GetKalGUID_FromKalID_PN_Access(ID)
                    If ev.Status = "cancelled" Then
                        rst.Fields("Deleted").Value = True
                    Else
                        rst.Fields("Deleted").Value = False
                    End If
                    rst.Fields("GoogleInstanceID").Value = ev.Id
                    Try
                        ' Update commits the row begun with AddNew. A failure is logged and the
                        ' next instance is still processed.
                        rst.Update()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try

                End If
            Next
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function
End Class
