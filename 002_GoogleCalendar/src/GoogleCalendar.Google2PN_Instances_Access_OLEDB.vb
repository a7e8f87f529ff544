' Mirrors the occurrences of a recurring Google Calendar event into an Access table of series
' exceptions over OLE DB, and deletes a series and its exceptions from that database. The sync
' method walks the instances of one master event. Cancelled instances become exception rows
' flagged Deleted. Instances whose Sequence differs from the master's become or refresh exception
' rows, and the newer of the stored row and Google's copy wins. Dates and times are split into
' separate date and time columns on the way in and joined again on the way out. The two delete
' methods build their own connection from AccessDatenpfad, while the sync method uses the caller's
' connection and opens and closes it around each query and insert.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic.FileIO
Imports Google.Apis.Util.Store
Imports Google.Apis.Calendar
Imports System.Net.Mail
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports Google.Apis.Requests
Imports Newtonsoft.Json
Imports Google.Apis.Auth.OAuth2.Requests
Imports Google.Apis.Auth.OAuth2.Flows

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

#Region "Serientermine"

    ''' <summary>
    ''' The connection must be closed on entry, because each step calls Open, and
    ''' OleDbConnection.Open throws on a connection that is already open. ID is the local KalID of
    ''' the series, CalEvent is the master whose Sequence and duration are used, and items are its
    ''' instances. An entry can pass through both blocks: a cancelled instance with a different
    ''' Sequence is first stored as Deleted, and then, since its row now exists, it is compared in
    ''' the second block.
    ''' </summary>
    Private Function Google2PN_Recurrence_Instances_Access_OLEDB(ByVal CalEvent As Data.Event, ByVal items As System.Collections.Generic.List(Of Data.Event), ByVal ID As Integer, ByVal oConn As System.Data.OleDb.OleDbConnection)
        Try

            For Each entry As Data.Event In items

                'New Codesection Exceptions
                If entry.Status = "cancelled" Then
                    Dim cmd As New System.Data.OleDb.OleDbCommand
                    Dim oAdp As New System.Data.OleDb.OleDbDataAdapter
                    Dim DsTemp As New DataSet

                    Try
                        oConn.Open()
                        cmd.Connection = oConn
                        ' The OLE DB provider binds parameters by position, not by name, so the
                        ' single ? takes the one parameter added next. KalID is an Integer and is
                        ' concatenated into the text. Looking up by GoogleInstanceID within the
                        ' series finds the exception row stored for this exact occurrence on an
                        ' earlier run.
                        cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = " & ID & " AND GoogleInstanceID = ?"
                        cmd.Parameters.AddWithValue("@GoogleInstanceID", If(entry.Id, ""))
                        oAdp.SelectCommand = cmd
                        oAdp.Fill(DsTemp)
                        oConn.Close()
                    Finally
                        ' Close runs again here so the connection ends up closed even when Fill
                        ' throws; closing an OleDbConnection that is already closed does nothing.
                        oConn.Close()
                    End Try

                    ' The command builder derives UPDATE, INSERT and DELETE commands from the
                    ' select, which needs a primary key or unique column in the selected table.
                    ' OverwriteChanges makes the UPDATE match on the key alone rather than on
                    ' every original value. RefreshSchema drops any cached commands so they are
                    ' built from the current select.
                    Dim c As New OleDbCommandBuilder(oAdp)
                    c.ConflictOption = ConflictOption.OverwriteChanges
                    c.RefreshSchema()

                    If DsTemp.Tables(0).Rows.Count <> 0 Then
                        For Each row As DataRow In DsTemp.Tables(0).Rows
                            row.BeginEdit()
                            row("Deleted") = True
                            row.EndEdit()
                        Next
                        ' Update writes only the changed rows through the generated UPDATE; the
                        ' data adapter opens and closes the closed connection by itself.
                        oAdp.Update(DsTemp)
                    Else
                        'Ausnahme hinzufügen
                        Dim cmdAddNew As New System.Data.OleDb.OleDbCommand
                        cmdAddNew.Connection = oConn
                        ' Named placeholders are also bound by position with OLE DB. The
                        ' AddWithValue calls below must therefore stay in the same order as this
                        ' VALUES list; inserting or moving one shifts every later value into the
                        ' wrong column.
                        cmdAddNew.CommandText = "INSERT INTO KalendertermineSerieExceptions (LastUpdated, StartDate, StartTime, EndDate, EndTime, OldStartDateTime, OldEndDateTime, KalID, Deleted, GoogleInstanceID)  VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID); "
                        ' The OleDbType given as the second argument is only an initial value and
                        ' is replaced at once by the assigned Value. Rebuilding the DateTime from
                        ' its parts drops the milliseconds: a Google update at 10:15:30.250 is
                        ' stored as 10:15:30.
                        cmdAddNew.Parameters.AddWithValue("@LastUpdated", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second)
                        If entry.Start.DateTime IsNot Nothing Then
                            cmdAddNew.Parameters.AddWithValue("@StartDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day)
                            ' Date and time go to separate columns. The date part is stored at
                            ' midnight, and the time of day is stored on 1899-12-30, the zero day
                            ' of Access date values, so only its hours, minutes and seconds carry
                            ' meaning.
                            cmdAddNew.Parameters.AddWithValue("@StartTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                        Else
                            ' An all-day instance has only Date set. Google's date string is
                            ' passed as is, with a fixed start time of 06:00.
                            cmdAddNew.Parameters.AddWithValue("@StartDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = entry.Start.Date
                            Dim StartTimeBase As New DateTime(1899, 12, 30, 6, 0, 0)
                            cmdAddNew.Parameters.AddWithValue("@StartTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = StartTimeBase
                        End If

                        If entry.End.DateTime IsNot Nothing Then
                            cmdAddNew.Parameters.AddWithValue("@EndDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day)
                            cmdAddNew.Parameters.AddWithValue("@EndTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                        Else
                            ' Google gives all-day ends as the exclusive next day, so one day is
                            ' taken off. An all-day instance on day D arrives with end date D+1
                            ' and is stored ending on D at the fixed 22:00.
                            Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                            cmdAddNew.Parameters.AddWithValue("@EndDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = EndDate
                            Dim EndTime As New DateTime(1899, 12, 30, 22, 0, 0)
                            cmdAddNew.Parameters.AddWithValue("@EndTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = EndTime
                        End If

                        ' The old start and end are the instance's original slot: its original start,
                        ' and that plus the series' duration. An all-day instance stores Null.
                        cmdAddNew.Parameters.AddWithValue("@OldStartDateTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = If(CType(entry.OriginalStartTime.DateTime, Object), DBNull.Value)
                        ' The duration comes from the master CalEvent, not the instance. With a
                        ' master from 09:00 to 10:30 and an original start of 09:00, the old end
                        ' is 10:30. If the master is all-day, its DateTime values are Nothing, the
                        ' sum becomes Nothing, and Null is stored even for a timed instance.
                        cmdAddNew.Parameters.AddWithValue("@OldEndDateTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = If(CType(entry.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                        cmdAddNew.Parameters.AddWithValue("@KalID", ID)
                        ' Deleted is set only in this cancelled-instance insert; the insert for a
                        ' changed instance below leaves the column out.
                        cmdAddNew.Parameters.AddWithValue("@Deleted", True)
                        cmdAddNew.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)

                        Try
                            oConn.Open()
                            cmdAddNew.ExecuteNonQuery()
                            oConn.Close()
                        Catch ex As Exception
                            ' A failed insert is logged with the series KalID, and the loop moves
                            ' on to the next instance.
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)

                        End Try

                    End If
                End If

                ' A Sequence different from the master's is treated here as an instance changed
                ' apart from its series. Instances whose Sequence matches the master's get no
                ' exception row from this block.
                If entry.Sequence <> CalEvent.Sequence Then
                    Dim cmd As New System.Data.OleDb.OleDbCommand
                    Dim oAdp As New System.Data.OleDb.OleDbDataAdapter
                    Dim DsTemp As New DataSet

                    Try
                        oConn.Open()
                        cmd.Connection = oConn
                        ' This is the same lookup as for cancelled instances. After a cancellation
                        ' insert above, it finds that new row.
                        cmd.CommandText = "Select * From KalendertermineSerieExceptions where KalID = " & ID & " AND GoogleInstanceID = ?"
                        cmd.Parameters.AddWithValue("@GoogleInstanceID", If(entry.Id, ""))
                        oAdp.SelectCommand = cmd
                        oAdp.Fill(DsTemp)
                        oConn.Close()
                    Finally
                        oConn.Close()
                    End Try

                    Dim c As New OleDbCommandBuilder(oAdp)
                    c.ConflictOption = ConflictOption.OverwriteChanges
                    c.RefreshSchema()

                    If DsTemp.Tables(0).Rows.Count = 0 Then
                        'Ausnahme hinzufügen
                        Dim cmdAddNew As New System.Data.OleDb.OleDbCommand
                        cmdAddNew.Connection = oConn
                        ' This is the same insert as above minus the Deleted column, and the same
                        ' positional order rule applies to its parameters.
                        cmdAddNew.CommandText = "INSERT INTO KalendertermineSerieExceptions (LastUpdated, StartDate, StartTime, EndDate, EndTime, OldStartDateTime, OldEndDateTime, KalID, GoogleInstanceID)  VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @GoogleInstanceID); "
                        cmdAddNew.Parameters.AddWithValue("@LastUpdated", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second)
                        If entry.Start.DateTime IsNot Nothing Then
                            cmdAddNew.Parameters.AddWithValue("@StartDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day)
                            cmdAddNew.Parameters.AddWithValue("@StartTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                        Else
                            cmdAddNew.Parameters.AddWithValue("@StartDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = entry.Start.Date
                            Dim StartTimeBase As New DateTime(1899, 12, 30, 6, 0, 0)
                            cmdAddNew.Parameters.AddWithValue("@StartTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = StartTimeBase
                        End If

                        If entry.End.DateTime IsNot Nothing Then
                            cmdAddNew.Parameters.AddWithValue("@EndDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day)
                            cmdAddNew.Parameters.AddWithValue("@EndTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                        Else
                            Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                            cmdAddNew.Parameters.AddWithValue("@EndDate", System.Data.OleDb.OleDbType.DBTimeStamp).Value = EndDate
                            Dim EndTime As New DateTime(1899, 12, 30, 22, 0, 0)
                            cmdAddNew.Parameters.AddWithValue("@EndTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = EndTime
                        End If

                        cmdAddNew.Parameters.AddWithValue("@OldStartDateTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = If(CType(entry.OriginalStartTime.DateTime, Object), DBNull.Value)
                        cmdAddNew.Parameters.AddWithValue("@OldEndDateTime", System.Data.OleDb.OleDbType.DBTimeStamp).Value = If(CType(entry.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)
                        cmdAddNew.Parameters.AddWithValue("@KalID", ID)
                        cmdAddNew.Parameters.AddWithValue("@GoogleInstanceID", entry.Id)

                        Try
                            oConn.Open()
                            cmdAddNew.ExecuteNonQuery()
                            oConn.Close()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)

                        End Try

                    Else
                        ' When rows exist, the newer side wins per row. A stored LastUpdated later
                        ' than Google's Updated sends the local times to Google; otherwise
                        ' Google's times overwrite the row.
                        For Each row As DataRow In DsTemp.Tables(0).Rows
                            ' Because stored timestamps lose their milliseconds, a row just
                            ' written from Google does not count as newer. Comparing 10:15:30 with
                            ' 10:15:30.250 gives False, so that row is refreshed from Google again
                            ' rather than pushed back.
                            If row("LastUpdated") > entry.Updated Then
                                Dim oDate As Date
                                Dim oTime As Date

                                oDate = CDate(row("StartDate"))
                                oTime = CDate(row("StartTime"))
                                ' Rejoins the split columns: the date comes from StartDate and the
                                ' hours, minutes and seconds from StartTime.
                                Dim StartTime = New DateTime(oDate.Year, oDate.Month, oDate.Day, oTime.Hour, oTime.Minute, oTime.Second)
                                oDate = CDate(row("EndDate"))
                                oTime = CDate(row("EndTime"))
                                Dim EndTime = New DateTime(oDate.Year, oDate.Month, oDate.Day, oTime.Hour, oTime.Minute, oTime.Second)

                                ' Only DateTime is set, so a row stored from an all-day instance
                                ' goes back to Google as a timed event from 06:00 to 22:00 on the
                                ' stored days.
                                Dim newEventDateTime = New Data.EventDateTime() With {.DateTime = StartTime}
                                Dim newEventDateTimeEnd = New Data.EventDateTime() With {.DateTime = EndTime}
                                entry.Start = newEventDateTime
                                entry.End = newEventDateTimeEnd

                                Dim lastUpdate As Date = row("LastUpdated")
                                ' Google's Updated is set to the local timestamp before the
                                ' request is sent.
                                entry.Updated = lastUpdate
                                ' The instance's own Id is used, so Execute changes that single
                                ' occurrence in calendar Cal_ID through the class's service. The
                                ' result is not read back, and the row itself is left unchanged.
                                Dim request As EventsResource.UpdateRequest = service.Events.Update(entry, Cal_ID, entry.Id)
                                request.Execute()
                            Else
                                row.BeginEdit()
                                ' These are the same conversions as in the insert: a truncated
                                ' timestamp, split date and time, fixed 06:00 and 22:00 for
                                ' all-day instances, and one day taken off the exclusive end date.
                                ' OldStartDateTime and OldEndDateTime keep the values stored when
                                ' the row was first inserted.
                                row("LastUpdated") = New DateTime(entry.Updated.Value.Year, entry.Updated.Value.Month, entry.Updated.Value.Day, entry.Updated.Value.Hour, entry.Updated.Value.Minute, entry.Updated.Value.Second)
                                row("GoogleInstanceID") = entry.Id
                                If entry.Start.DateTime IsNot Nothing Then
                                    row("StartDate") = New DateTime(entry.Start.DateTime.Value.Year, entry.Start.DateTime.Value.Month, entry.Start.DateTime.Value.Day)
                                    row("StartTime") = New DateTime(1899, 12, 30, entry.Start.DateTime.Value.Hour, entry.Start.DateTime.Value.Minute, entry.Start.DateTime.Value.Second)
                                Else
                                    row("StartDate") = entry.Start.Date
                                    Dim StartTimeBase As New DateTime(1899, 12, 30, 6, 0, 0)
                                    row("StartTime") = StartTimeBase
                                End If

                                If entry.End.DateTime IsNot Nothing Then
                                    row("EndDate") = New DateTime(entry.End.DateTime.Value.Year, entry.End.DateTime.Value.Month, entry.End.DateTime.Value.Day)
                                    row("EndTime") = New DateTime(1899, 12, 30, entry.End.DateTime.Value.Hour, entry.End.DateTime.Value.Minute, entry.End.DateTime.Value.Second)
                                Else
                                    Dim EndDate As Date = DateAdd(DateInterval.Day, -1, CDate(entry.End.Date))
                                    row("EndDate") = EndDate
                                    row("EndTime") = New DateTime(1899, 12, 30, 22, 0, 0)
                                End If
                                row.EndEdit()
                                Try

                                    ' Update runs once per row inside the loop and writes whatever
                                    ' rows of DsTemp have changed. A failed write is logged, and
                                    ' the loop continues with the next row or instance.
                                    oAdp.Update(DsTemp)
                                Catch ex As Exception
                                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                End Try
                            End If
                        Next
                    End If
                End If

            Next
        Catch ex As Exception
            ' Reached on failures outside the guarded inserts and updates, such as a failed Open
            ' or Fill or a Google request error. The remaining instances are then not processed.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the series rows for one KalID over its own connection built from AccessDatenpfad. An
    ''' ID below 1 returns False without touching the database. The result is True only when at
    ''' least one row was deleted, and errors are logged and give False.
    ''' </summary>
    Private Function DeleteKalenderTerminSerie_Access(ID As Integer) As Boolean
        Try
            Dim oAccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            If ID < 1 Then Return False
            Dim conn As New System.Data.OleDb.OleDbConnection
            ' ID is an Integer, so concatenation puts a plain number into the WHERE clause.
            Dim strSqlQuery As String = "DELETE FROM KalenderTermineSerie " & "WHERE KalID = " & ID
            Using conn
                conn = New OleDb.OleDbConnection(oAccessConnectionString)
                conn.Open()
                Dim cmd As New System.Data.OleDb.OleDbCommand(strSqlQuery, conn)
                ' ExecuteNonQuery returns the number of deleted rows, which decides the result.
                Dim NoAffectedLines = cmd.ExecuteNonQuery()
                conn.Close()
                If NoAffectedLines > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Exceptions are matched here by the KalGUID looked up for the ID, and by KalID, by which the
    ''' sync method matches them. Returns True only when at least one row was deleted.
    ''' </summary>
    Private Function DeleteKalenderTerminSerieExceptions_Access(ID As Integer) As Boolean
        Try
            Dim oAccessConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad
            If ID < 1 Then Return False
            Dim conn As New System.Data.OleDb.OleDbConnection
            ' The GUID is looked up before the connection opens, and its result fills the first
            ' placeholder.
            Dim KalGUID As String = GetKalGUID_FromKalID_PN_Access(ID)
            ' The ? placeholders are filled by position: KalGUID first, then KalID, matching the
            ' order of the two AddWithValue calls below.
            Dim strSqlQuery As String = "DELETE FROM KalenderTermineSerieExceptions " & "WHERE KalGUID = ? OR KalID = ?"
            Using conn
                conn = New OleDb.OleDbConnection(oAccessConnectionString)
                conn.Open()
                Dim cmd As New System.Data.OleDb.OleDbCommand(strSqlQuery, conn)
                cmd.Parameters.AddWithValue("@KalGUID", If(KalGUID, ""))
                cmd.Parameters.AddWithValue("@KalID", ID)
                Dim NoAffectedLines = cmd.ExecuteNonQuery()
                conn.Close()
                If NoAffectedLines > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including one from the GUID lookup, is logged and reported as False.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
    End Function

#End Region


End Class
