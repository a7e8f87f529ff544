' Copies changed or cancelled occurrences of a recurring Google Calendar event into the Access
' table KalenderTermineSerieExceptions, one row per qualifying instance. There are two variants of
' the same field mapping: one writes through a DAO recordset, the other through a parameterised
' OleDb INSERT on a connection passed in. Each takes the series master, the list of its instances
' and a numeric ID of the local appointment. Timed instances keep their clock times, while all-day
' instances get fixed times and an end date moved back one day. A failed write of one row is
' logged and the loop goes on to the next instance.
Imports Google.Apis.Calendar.v3.Data
Imports System.Data.OleDb
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form
#Region "Private Methods"





    ''' <summary>
    ''' DAO variant: it adds each row with AddNew, field assignments and Update, and links the row
    ''' to its series by looking up a KalGUID from ID rather than storing ID itself.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_Access_DAO(ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event, ByVal items As List(Of Google.Apis.Calendar.v3.Data.Event), ByVal ID As Integer, ByVal oConn As OleDb.OleDbConnection)





        ' One engine serves the whole loop, but the database and recordset are opened again for
        ' each qualifying instance.
        Dim access As New DAO.DBEngine
        Try
            For Each eventItem As [Event] In items


                ' An instance is stored only if its sequence differs from the master's, meaning it
                ' was edited separately, or if it is cancelled; unchanged occurrences produce no
                ' row.
                If (eventItem.Sequence <> CalEvent.Sequence Or eventItem.Status = "cancelled") Then
                    Dim db As DAO.Database = access.OpenDatabase(AccessDatenpfad, Nothing, False)
                    Dim rs As DAO.Recordset = db.OpenRecordset("KalenderTermineSerieExceptions")  'recordset festlegen



                    rs.AddNew()
                    'neue Daten speichern
                    rs.Fields("LastUpdated").Value = New Date(eventItem.Updated.Value.Year, eventItem.Updated.Value.Month, eventItem.Updated.Value.Day, eventItem.Updated.Value.Hour, eventItem.Updated.Value.Minute, eventItem.Updated.Value.Second)
                    If Not eventItem.Start.DateTime Is Nothing Then
                        rs.Fields("StartDate").Value = New Date(eventItem.Start.DateTime.Value.Year, eventItem.Start.DateTime.Value.Month, eventItem.Start.DateTime.Value.Day)

                        ' Putting the clock time on 1899-12-30, day zero of OLE Automation dates,
                        ' makes the stored value a pure time of day; 14:30 is stored as the
                        ' fraction 0.6041….
                        Dim Start_Time As Date = New Date(1899, 12, 30, eventItem.Start.DateTime.Value.Hour, eventItem.Start.DateTime.Value.Minute, eventItem.Start.DateTime.Value.Second)
                        rs.Fields("StartTime").Value = Start_Time
                    Else
                        ' An all-day instance has only a date string, which CDate parses; its
                        ' start time is then fixed at 06:00, OADate 0.25.
                        rs.Fields("StartDate").Value = CDate(eventItem.Start.Date).ToOADate
                        Dim date_start_time As Date = New Date(1899, 12, 30, 6, 0, 0)
                        rs.Fields("StartTime").Value = date_start_time


                    End If

                    If Not eventItem.End.DateTime Is Nothing Then
                        rs.Fields("EndDate").Value = New Date(eventItem.End.DateTime.Value.Year, eventItem.End.DateTime.Value.Month, eventItem.End.DateTime.Value.Day)
                        Dim date_End As Date = New Date(1899, 12, 30, eventItem.End.DateTime.Value.Hour, eventItem.End.DateTime.Value.Minute, eventItem.End.DateTime.Value.Second)
                        rs.Fields("EndTime").Value = date_End
                    Else

                        ' Google's all-day end date is exclusive, so one day is subtracted; a
                        ' one-day event then gets the same start and end date.
                        rs.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(eventItem.End.Date))

                        ' All-day instances end at a fixed 22:00, OADate 0.9166….
                        Dim endtime As Date = New Date(1899, 12, 30, 22, 0, 0)
                        rs.Fields("EndTime").Value = endtime


                    End If
                    ' When the instance has no original start, its current start is stored as the
                    ' old start instead.
                    If Not eventItem.OriginalStartTime Is Nothing Then
                        rs.Fields("OldStartDateTime").Value = eventItem.OriginalStartTime.DateTime

                    Else
                        rs.Fields("OldStartDateTime").Value = eventItem.Start.DateTime

                    End If


                    ' The old end is the original start plus the series' duration.
                    rs.Fields("OldEndDateTime").Value = eventItem.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                    ' With a master timed 09:00–10:30, an instance originally at 09:00 gets an old
                    ' end of 10:30; if there is no original start, the ?. operator yields Nothing.
                    rs.Fields("KalGUID").Value = GetKalGUID_FromKalID_PN_Access(ID)

                    ' Cancelled instances are kept as rows flagged Deleted, not skipped, so the
                    ' local series can hide that occurrence.
                    If eventItem.Status = "cancelled" Then
                        rs.Fields("Deleted").Value = True
                    Else
                        rs.Fields("Deleted").Value = False

                    End If
                    rs.Fields("GoogleInstanceID").Value = eventItem.Id

                    ' Only the Update is guarded here, so a rejected row is logged and the loop
                    ' continues.
                    Try
                        rs.Update()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try

                End If
            Next

        Catch ex As Exception

            ' Any other failure, such as opening the database, ends the whole loop after logging.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' OleDb variant of the same mapping: it stores ID directly as KalID, and it opens and closes
    ''' oConn around each INSERT, so oConn is expected to be closed on entry.
    ''' </summary>
    Private Function Google2PN_Add_Recurrence_Instances_Access_OLEDB(ByVal CalEvent As Google.Apis.Calendar.v3.Data.Event, ByVal items As List(Of Google.Apis.Calendar.v3.Data.Event), ByVal ID As Integer, ByVal oConn As OleDb.OleDbConnection)


        ' Problem 4 in ACCESS gefunden, das Datum wird Zwischen 1900 und 1999 sonst falsch abgespeichert 31.12.1899 wird zu 30.12.1899
        'Deshalb wird oben das Datum auf 12.30.1899 gesetzt



        For Each eventItem As [Event] In items

            ' Same filter as the DAO variant: edited or cancelled instances only.
            If (eventItem.Sequence <> CalEvent.Sequence Or eventItem.Status = "cancelled") Then

                Dim oCmd As New OleDbCommand
                oCmd.Connection = oConn
                ' OleDb binds parameters by position, not by name, so the Add calls below must
                ' follow this column order exactly.
                oCmd.CommandText = "INSERT INTO KalendertermineSerieExceptions ([LastUpdated], [StartDate], [StartTime], [EndDate], [EndTime], [OldStartDateTime], [OldEndDateTime], [KalID], [Deleted], [GoogleInstanceID]) " & _
                                                                      " VALUES (@LastUpdated, @StartDate, @StartTime, @EndDate, @EndTime, @OldStartDateTime, @OldEndDateTime, @KalID, @Deleted, @GoogleInstanceID )"

                Dim parLastUpdated As New OleDbParameter("@LastUpdated", OleDbType.DBTimeStamp)
                parLastUpdated.Value = New Date(eventItem.Updated.Value.Year, eventItem.Updated.Value.Month, eventItem.Updated.Value.Day, eventItem.Updated.Value.Hour, eventItem.Updated.Value.Minute, eventItem.Updated.Value.Second)
                oCmd.Parameters.Add(parLastUpdated)

                If Not eventItem.Start.DateTime Is Nothing Then
                    Dim parStartD As New OleDbParameter("@StartDate", OleDbType.Double)
                    Dim Dt_tmp As Date

                    Dt_tmp = New Date(eventItem.Start.DateTime.Value.Year, eventItem.Start.DateTime.Value.Month, eventItem.Start.DateTime.Value.Day) ' only Date necessary DD.MM.YYYY
                    ' Dates are sent as OADate doubles, a whole number of days counted from
                    ' 1899-12-30.
                    parStartD.Value = Dt_tmp.ToOADate
                    oCmd.Parameters.Add(parStartD)

                    ' The time part keeps only the fraction of a day, because the date part is day
                    ' zero.
                    Dim Start_Time As Date = New Date(1899, 12, 30, eventItem.Start.DateTime.Value.Hour, eventItem.Start.DateTime.Value.Minute, eventItem.Start.DateTime.Value.Second)
                    Dim parStartTime As New OleDbParameter("@StartTime", OleDbType.Double)
                    parStartTime.Value = Start_Time.ToOADate
                    oCmd.Parameters.Add(parStartTime)
                Else
                    Dim parStartD As New OleDbParameter("@StartDate", OleDbType.Double)
                    parStartD.Value = CDate(eventItem.Start.Date).ToOADate
                    oCmd.Parameters.Add(parStartD)
                    ' These are the same fixed all-day times as in the DAO variant: 06:00 for the
                    ' start, sent as 0.25.
                    Dim date_start_time As Date = New Date(1899, 12, 30, 6, 0, 0)
                    Dim parStartTime As New OleDbParameter("@StartTime", OleDbType.Double)

                    parStartTime.Value = date_start_time.ToOADate
                    oCmd.Parameters.Add(parStartTime)

                End If

                If Not eventItem.End.DateTime Is Nothing Then


                    Dim parEndD As New OleDbParameter("@EndDate", OleDbType.Double)
                    Dim Dt_tmp As Date


                    Dt_tmp = New Date(eventItem.End.DateTime.Value.Year, eventItem.End.DateTime.Value.Month, eventItem.End.DateTime.Value.Day)
                    parEndD.Value = Dt_tmp.ToOADate
                    oCmd.Parameters.Add(parEndD)

                    Dim date_End As Date = New Date(1899, 12, 30, eventItem.End.DateTime.Value.Hour, eventItem.End.DateTime.Value.Minute, eventItem.End.DateTime.Value.Second)
                    Dim parEndTime As New OleDbParameter("@EndTime", OleDbType.Double)
                    parEndTime.Value = date_End.ToOADate
                    oCmd.Parameters.Add(parEndTime)

                Else
                    Dim parEndD As New OleDbParameter("@EndDate", OleDbType.Double)
                    ' The exclusive all-day end is moved back one day before conversion.
                    parEndD.Value = DateAdd(DateInterval.Day, -1, CDate(eventItem.End.Date)).ToOADate
                    oCmd.Parameters.Add(parEndD)
                    Dim endtime As Date = New Date(1899, 12, 30, 22, 0, 0)
                    Dim parEndTime As New OleDbParameter("@EndTime", OleDbType.Double)
                    parEndTime.Value = endtime.ToOADate
                    oCmd.Parameters.Add(parEndTime)

                End If

                ' The original slot: the original start, and that plus the series' duration. An
                ' all-day occurrence stores Null.
                oCmd.Parameters.AddWithValue("@OldStartDateTime", OleDbType.DBTimeStamp).Value = If(CType(eventItem.OriginalStartTime.DateTime, Object), DBNull.Value)

                ' A Nullable with no value boxes to Nothing, so If falls back to DBNull; an
                ' all-day master has no DateTime and also yields Null.
                oCmd.Parameters.AddWithValue("@OldEndDateTime", OleDbType.DBTimeStamp).Value = If(CType(eventItem.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime), Object), DBNull.Value)

                oCmd.Parameters.AddWithValue("@KalID", ID) 'Added 11/16, sonst war ID immer der nachste



                ' Cancelled instances are stored with Deleted set to True.
                If eventItem.Status = "cancelled" Then
                    oCmd.Parameters.AddWithValue("@Deleted", True)
                Else
                    oCmd.Parameters.AddWithValue("@Deleted", False)

                End If
                oCmd.Parameters.AddWithValue("@GoogleInstanceID", eventItem.Id)

                Try
                    ' The connection is opened only for this one statement.
                    oConn.Open()
                    oCmd.ExecuteNonQuery()
                    oConn.Close()
                Catch ex As Exception
                    ' It is closed in the error path too, so the next instance can open it again.
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                    End If
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace & "AddNew Exception for KalID = " & ID)
                End Try

            End If

        Next

    End Function


#End Region


End Class
