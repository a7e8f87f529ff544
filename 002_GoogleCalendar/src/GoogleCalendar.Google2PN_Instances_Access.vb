' Keeps the changed or cancelled occurrences of one recurring Google Calendar event in step with
' the Access table KalendertermineSerieExceptions, where rows are found by the series GUID plus
' each occurrence's Google instance ID. For each occurrence the code opens the database through
' DAO and looks up matching rows. A cancelled occurrence has its rows flagged Deleted, or gets a
' new Deleted row. A modified occurrence either gets a new row or is reconciled with its row, in
' whichever direction holds the later LastUpdated stamp. Pushing back to Google uses the form's
' service and Cal_ID, so the calendar service must be authorised before this runs.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports Newtonsoft.Json
Imports DAO

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' CalEvent is the series master, items are its expanded occurrences and GUID identifies the
    ''' series in the table. No result value is ever assigned, so callers get Nothing; the work is
    ''' done through the table writes and the Google updates.
    ''' </summary>
    Private Function Google2PN_Recurrence_Instances_Access_DAO(ByVal CalEvent As [Event], ByVal items As List(Of [Event]), ByVal GUID As String)

        Try
            ' One engine serves the whole loop, but the database is opened again for every
            ' occurrence that needs a lookup or insert.
            Dim DAOengine As New DAO.DBEngine
            Dim DAOdatabase As DAO.Database
            Dim connString1 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            For Each item As [Event] In items
                If item.Status = "cancelled" Then
                    'Delete event if recognized in DB
                    DAOdatabase = DAOengine.OpenDatabase(AccessDatenpfad)
                    ' Doubling single quotes keeps the GUID and instance ID valid inside the
                    ' quoted SQL literals.
                    Dim recset = DAOdatabase.OpenRecordset("Select * From KalendertermineSerieExceptions where KalGUID = '" & Replace(GUID, "'", "''") & "' AND GoogleInstanceID = '" & Replace(item.Id, "'", "''") & "'")
                    ' EOF at once means no row matched, so a cancelled occurrence not yet known
                    ' locally falls to the insert branch below.
                    If recset.EOF = False Then
                        recset.MoveFirst()
                        Do Until recset.EOF = True
                            recset.Edit()
                            recset.Fields("Deleted").Value = True
                            Try
                                ' A failed Update is logged, and the loop still moves on to the
                                ' next matching row.
                                recset.Update()
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            End Try
                            recset.MoveNext()
                        Loop
                    Else
                        'insert new exception to DB 
                        DAOdatabase = DAOengine.OpenDatabase(AccessDatenpfad)
                        ' Opening by table name gives an updatable recordset to which AddNew can
                        ' append.
                        Dim newRecset = DAOdatabase.OpenRecordset("KalenderTermineSerieExceptions")
                        newRecset.AddNew()
                        ' Rebuilding from components drops the fractional seconds. If Updated is
                        ' Nothing, .Value throws and the outer Catch logs it, which ends
                        ' processing of every remaining occurrence.
                        newRecset.Fields("LastUpdated").Value = New DateTime(item.Updated.Value.Year, item.Updated.Value.Month, item.Updated.Value.Day, item.Updated.Value.Hour, item.Updated.Value.Minute, item.Updated.Value.Second)
                        ' Timed occurrences carry Start.DateTime; all-day ones carry only the date
                        ' string Start.Date.
                        If item.Start.DateTime Is Nothing = False Then
                            newRecset.Fields("StartDate").Value = New Date(item.Start.DateTime.Value.Year, item.Start.DateTime.Value.Month, item.Start.DateTime.Value.Day)

                            ' 1899-12-30 is the zero date of Access date/time values, so this
                            ' field keeps only the time of day, e.g. a 14:15:00 start is stored as
                            ' 1899-12-30 14:15:00.
                            newRecset.Fields("StartTime").Value = New DateTime(1899, 12, 30, item.Start.DateTime.Value.Hour, item.Start.DateTime.Value.Minute, item.Start.DateTime.Value.Second)

                        Else
                            newRecset.Fields("StartDate").Value = item.Start.Date
                            ' All-day occurrences have no clock time, so a fixed 06:00 start is
                            ' stored, matched by a 22:00 end below.
                            newRecset.Fields("StartTime").Value = New DateTime(1899, 12, 30, 06, 0, 0)

                        End If

                        If item.End.DateTime Is Nothing = False Then
                            newRecset.Fields("EndDate").Value = New Date(item.End.DateTime.Value.Year, item.End.DateTime.Value.Month, item.End.DateTime.Value.Day)
                            newRecset.Fields("EndTime").Value = New DateTime(1899, 12, 30, item.End.DateTime.Value.Hour, item.End.DateTime.Value.Minute, item.End.DateTime.Value.Second)

                        Else
                            ' Google's all-day end date is exclusive. A one-day event arrives with
                            ' End.Date one day after Start.Date, so subtracting a day makes
                            ' EndDate equal StartDate.
                            newRecset.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(item.End.Date))
                            newRecset.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)

                        End If

                        ' OriginalStartTime marks which slot of the series this occurrence
                        ' replaces; without it the current start is stored instead, which is
                        ' Nothing for all-day occurrences.
                        If item.OriginalStartTime Is Nothing = False Then
                            newRecset.Fields("OldStartDateTime").Value = item.OriginalStartTime.DateTime
                        Else
                            newRecset.Fields("OldStartDateTime").Value = item.Start.DateTime
                        End If

                        ' The end is this occurrence's original start plus the series' duration.
                        newRecset.Fields("OldEndDateTime").Value = item.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                        newRecset.Fields("KalGUID").Value = GUID
                        ' The row is written already flagged Deleted, so the cancellation itself
                        ' is what gets recorded.
                        newRecset.Fields("Deleted").Value = True
                        newRecset.Fields("GoogleInstanceID").Value = item.Id
                        Try
                            newRecset.Update()
                        Catch ex As Exception
                            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                        End Try
                        DAOdatabase.Close()
                    End If

                Else
                    'Event in DB updaten
                    If item.Sequence <> CalEvent.Sequence Then

                        Dim cmd As New OleDbCommand

                        Dim da As New OleDbDataAdapter
                        Dim ds As New DataSet


                        ' Only occurrences whose Sequence differs from the series master's reach
                        ' this point; an occurrence with the same Sequence is skipped entirely.
                        DAOdatabase = DAOengine.OpenDatabase(AccessDatenpfad)
                        Dim recset = DAOdatabase.OpenRecordset("Select * From KalendertermineSerieExceptions where KalGUID = '" & Replace(GUID, "'", "''") & "' AND GoogleInstanceID = '" & Replace(item.Id, "'", "''") & "'")
                        If recset.EOF = True Then
                            ' No row exists for this occurrence yet, so it is inserted from
                            ' Google's values and marked as not deleted.
                            recset.AddNew()
                            recset.Fields("LastUpdated").Value = New DateTime(item.Updated.Value.Year, item.Updated.Value.Month, item.Updated.Value.Day, item.Updated.Value.Hour, item.Updated.Value.Minute, item.Updated.Value.Second)
                            If item.Start.DateTime Is Nothing = False Then
                                recset.Fields("StartDate").Value = New Date(item.Start.DateTime.Value.Year, item.Start.DateTime.Value.Month, item.Start.DateTime.Value.Day)

                                recset.Fields("StartTime").Value = New DateTime(1899, 12, 30, item.Start.DateTime.Value.Hour, item.Start.DateTime.Value.Minute, item.Start.DateTime.Value.Second)

                            Else
                                recset.Fields("StartDate").Value = item.Start.Date
                                recset.Fields("StartTime").Value = New DateTime(1899, 12, 30, 06, 0, 0)

                            End If

                            If item.End.DateTime Is Nothing = False Then
                                recset.Fields("EndDate").Value = New Date(item.End.DateTime.Value.Year, item.End.DateTime.Value.Month, item.End.DateTime.Value.Day)
                                recset.Fields("EndTime").Value = New DateTime(1899, 12, 30, item.End.DateTime.Value.Hour, item.End.DateTime.Value.Minute, item.End.DateTime.Value.Second)

                            Else
                                recset.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(item.End.Date))
                                recset.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)

                            End If

                            If item.OriginalStartTime Is Nothing = False Then
                                recset.Fields("OldStartDateTime").Value = item.OriginalStartTime.DateTime
                            Else
                                recset.Fields("OldStartDateTime").Value = item.Start.DateTime
                            End If

                            ' Lifted nullable arithmetic: original start 10:00 and a series
                            ' running 09:00–10:30 give 10:00 + 1:30 = 11:30. If OriginalStartTime
                            ' or either series DateTime is Nothing, the whole value is Nothing.
                            recset.Fields("OldEndDateTime").Value = item.OriginalStartTime?.DateTime + (CalEvent.End.DateTime - CalEvent.Start.DateTime)
                            recset.Fields("KalGUID").Value = GUID
                            recset.Fields("GoogleInstanceID").Value = item.Id
                            recset.Fields("Deleted").Value = False
                            Try
                                recset.Update()
                            Catch ex As Exception
                                WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                            End Try


                            DAOdatabase.Close()

                        Else
                            ' Every matching row is reconciled on its own, so duplicates for one
                            ' instance ID are each compared and written.
                            recset.MoveFirst()
                            Do Until recset.EOF = True
                                ' A stored stamp is never later than the Google value it was
                                ' truncated from, so only a row whose LastUpdated changed locally
                                ' takes the push-to-Google branch. Both sides are compared
                                ' late-bound as Object.
                                If recset.Fields("LastUpdated").Value > item.Updated Then

                                    'update Google Event

                                    Dim datum_Start_Neu1 As Date
                                    Dim datum_Startzeit_Neu1 As Date
                                    Dim Start_Neu As DateTime

                                    datum_Start_Neu1 = CDate(recset.Fields("StartDate").Value)
                                    datum_Startzeit_Neu1 = CDate(recset.Fields("StartTime").Value)
                                    ' Date and time fields are recombined, e.g. a StartDate on day
                                    ' D with StartTime 1899-12-30 14:15:00 gives D at 14:15:00.
                                    Start_Neu = New DateTime(datum_Start_Neu1.Year, datum_Start_Neu1.Month, datum_Start_Neu1.Day, datum_Startzeit_Neu1.Hour, datum_Startzeit_Neu1.Minute, datum_Startzeit_Neu1.Second)

                                    Dim datum_Ende_Neu1 As Date
                                    Dim datum_Endezeit_Neu1 As Date
                                    Dim End_Neu As DateTime

                                    datum_Ende_Neu1 = CDate(recset.Fields("EndDate").Value)
                                    datum_Endezeit_Neu1 = CDate(recset.Fields("EndTime").Value)
                                    End_Neu = New DateTime(datum_Ende_Neu1.Year, datum_Ende_Neu1.Month, datum_Ende_Neu1.Day, datum_Endezeit_Neu1.Hour, datum_Endezeit_Neu1.Minute, datum_Endezeit_Neu1.Second)

                                    ' Only DateTime is set on the new Start and End, so the
                                    ' occurrence is sent to Google as a timed event even if it was
                                    ' all-day.
                                    item.Start = New EventDateTime() With {.DateTime = Start_Neu}
                                    item.End = New EventDateTime() With {.DateTime = End_Neu}

                                    item.Updated = CDate(recset.Fields("LastUpdated").Value)


                                    ' Sends the changed occurrence to the calendar identified by
                                    ' Cal_ID, using the form's authorised service. An exception
                                    ' here is caught only by the outer Catch.
                                    service.Events.Update(item, Cal_ID, item.Id).Execute()


                                Else
                                    ' Google's copy is at least as new, so the row is overwritten
                                    ' with the occurrence's current values, following the same
                                    ' date and time rules as the insert branches.
                                    recset.Edit()
                                    recset.Fields("LastUpdated").Value = New DateTime(item.Updated.Value.Year, item.Updated.Value.Month, item.Updated.Value.Day, item.Updated.Value.Hour, item.Updated.Value.Minute, item.Updated.Value.Second)

                                    recset.Fields("GoogleInstanceID").Value = item.Id
                                    If item.Start.DateTime Is Nothing = False Then
                                        recset.Fields("StartDate").Value = New Date(item.Start.DateTime.Value.Year, item.Start.DateTime.Value.Month, item.Start.DateTime.Value.Day)

                                        recset.Fields("StartTime").Value = New DateTime(1899, 12, 30, item.Start.DateTime.Value.Hour, item.Start.DateTime.Value.Minute, item.Start.DateTime.Value.Second)

                                    Else
                                        recset.Fields("StartDate").Value = item.Start.Date
                                        recset.Fields("StartTime").Value = New DateTime(1899, 12, 30, 06, 0, 0)

                                    End If

                                    If item.End.DateTime Is Nothing = False Then
                                        recset.Fields("EndDate").Value = New Date(item.End.DateTime.Value.Year, item.End.DateTime.Value.Month, item.End.DateTime.Value.Day)
                                        recset.Fields("EndTime").Value = New DateTime(1899, 12, 30, item.End.DateTime.Value.Hour, item.End.DateTime.Value.Minute, item.End.DateTime.Value.Second)

                                    Else
                                        recset.Fields("EndDate").Value = DateAdd(DateInterval.Day, -1, CDate(item.End.Date))
                                        recset.Fields("EndTime").Value = New DateTime(1899, 12, 30, 22, 0, 0)

                                    End If
                                    ' An occurrence that is active in Google clears any earlier
                                    ' Deleted flag on its row.
                                    recset.Fields("Deleted").Value = False
                                    Try
                                        recset.Update()
                                    Catch ex As Exception
                                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                                    End Try


                                End If


                                ' Advancing happens after either branch, so the loop ends once the
                                ' last matching row has been visited.
                                recset.MoveNext()
                            Loop


                            ' Closes the database opened for this occurrence before the next one
                            ' is handled.
                            DAOdatabase.Close()
                        End If

                    End If

                End If


            Next

        Catch ex As Exception
            ' Any error not caught by the per-row handlers lands here, which stops the loop, so
            ' later occurrences in items stay unprocessed.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try

    End Function

End Class
