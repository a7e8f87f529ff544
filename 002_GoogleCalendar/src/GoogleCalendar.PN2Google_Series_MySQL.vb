' Keeps recurring appointment series in the MySQL database in step with Google Calendar. For a
' series, the exception rows are read from kalendertermineserieexceptions, keyed by the series
' GUID that is looked up from its numeric ID. Each row is matched against the Google instances of
' the recurring event by exact start and end time, and the matching instance is then cancelled or
' moved. Google's instance ID is then written back onto the exception row. Recurrence rows are
' also turned into one RRULE string, and small helpers delete a series' child appointments, flag a
' record, and map between Google UIDs, numeric IDs and GUIDs. Each database helper builds its
' connection string from the shared MySqlServer, MySqlUser, MySqlPW and MySqlAdressen fields,
' while the Google calls use the shared service and Cal_ID.
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports System.Threading
Imports Google.Apis.Util.Store
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Google.Apis.Auth.OAuth2.Flows
Imports Google.Apis.Auth.OAuth2.Responses
Imports MySql
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports Google.Apis.Calendar
Imports Google.Apis
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Google.Apis.Auth
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    '*************MySQL*******************
    '*************MySQL*******************
    '*************MySQL*******************

    Private Sub PN2Google_WriteInstances_MySQL(KalID As Integer, EventID As String)
        ' A Nothing result means either no exception rows or a failed read, which is logged. In
        ' both cases no Google request is made.
        Dim ds As DataSet = GetException_FromPN_MySQL(KalID)


        If ds IsNot Nothing Then
            ' Lists the expanded occurrences of the recurring event EventID. ShowDeleted includes
            ' instances already cancelled, so a later run still sees them. MaxResults 2500 is the
            ' page size, and only this one page is read.
            Dim InstancesReq As EventsResource.InstancesRequest = service.Events.Instances(Cal_ID, EventID)
            InstancesReq.ShowDeleted = True
            InstancesReq.MaxResults = 2500
            ' Instances starting more than three days before now are not returned, so exception
            ' rows for older occurrences find no match.
            InstancesReq.TimeMin = DateTime.Now.AddDays(-3)
            ' Request with show deleted
            Dim Instances As Events
            Instances = InstancesReq.Execute
            Dim eventList As List(Of [Event])
            eventList = Instances.Items
            Dim StartDT As DateTime
            Dim EndDT As DateTime

            ' Every exception row is compared against every listed instance, so the cost grows
            ' with rows times instances. Any instance whose times match exactly is updated.
            For Each row As DataRow In ds.Tables(0).Rows
                ' For deleted rows, the instance is looked up at the row's current start and end.
                ' For the other rows, it is looked up at the old start and end and then moved to
                ' the new ones.
                If row("Deleted") = True Then
                    For Each ev As [Event] In eventList
                        ' Takes the date from StartDate and the time of day from StartTime. For
                        ' example, a StartDate on day 5 with a StartTime of 09:30:00 gives day 5
                        ' at 09:30:00. The date part of StartTime and the time part of StartDate
                        ' are ignored.
                        StartDT = New DateTime(CDate(row("StartDate")).Year, CDate(row("StartDate")).Month, CDate(row("StartDate")).Day, CDate(row("StartTime")).Hour, CDate(row("StartTime")).Minute, CDate(row("StartTime")).Second)
                        EndDT = New DateTime(CDate(row("EndDate")).Year, CDate(row("EndDate")).Month, CDate(row("EndDate")).Day, CDate(row("EndTime")).Hour, CDate(row("EndTime")).Minute, CDate(row("EndTime")).Second)


                        ' ev.Start.DateTime is a nullable DateTime, so the comparison yields
                        ' Nothing when it is empty, as for all-day instances. AndAlso keeps that
                        ' Nothing, and GetValueOrDefault turns it into False, so such instances
                        ' never match.
                        Dim CompareStartDate As Nullable(Of Boolean) = ev.Start.DateTime = StartDT
                        Dim CompareEndDate As Nullable(Of Boolean) = ev.End.DateTime = EndDT
                        Dim CompareBoth As Nullable(Of Boolean) = CompareStartDate AndAlso CompareEndDate
                        If CompareBoth.GetValueOrDefault() Then
                            ' Setting the status to cancelled removes this single occurrence from
                            ' the series in Google, while the instance stays listable through
                            ' ShowDeleted.
                            ev.Status = "cancelled"
                            ev.Updated = row("LastUpdated")

                            service.Events.Update(ev, Cal_ID, ev.Id).Execute

                            ' Records which Google instance the exception row now refers to, keyed
                            ' by the row's ExID.
                            Google2PN_WriteInstanceGoogleID_MySQL(row("ExID"), ev.Id)
                        End If
                    Next

                Else

                    For Each ev As [Event] In eventList


                        ' The instance is searched at OldStartDateTime and OldEndDateTime because
                        ' Google still holds it at the old time. Once it is moved, a later run
                        ' finds nothing at the old time for this row, unless the old and new times
                        ' are equal.
                        Dim StartDTo As DateTime = row("OldStartDateTime")
                        Dim EndDTo As DateTime = row("OldEndDateTime")
                        Dim StartDTn As DateTime = New DateTime(CDate(row("StartDate")).Year, CDate(row("StartDate")).Month, CDate(row("StartDate")).Day, CDate(row("StartTime")).Hour, CDate(row("StartTime")).Minute, CDate(row("StartTime")).Second)
                        Dim EndDtn As DateTime = New DateTime(CDate(row("EndDate")).Year, CDate(row("EndDate")).Month, CDate(row("EndDate")).Day, CDate(row("EndTime")).Hour, CDate(row("EndTime")).Minute, CDate(row("EndTime")).Second)


                        Dim CompareStartDate As Nullable(Of Boolean) = ev.Start.DateTime = StartDTo
                        Dim CompareEndDate As Nullable(Of Boolean) = ev.End.DateTime = EndDTo
                        Dim CompareBoth As Nullable(Of Boolean) = CompareStartDate AndAlso CompareEndDate
                        If CompareBoth.GetValueOrDefault() Then
                            ev.Start.DateTime = StartDTn
                            ev.End.DateTime = EndDtn
                            ' Setting the status to confirmed also brings back an instance that an
                            ' earlier run had cancelled.
                            ev.Status = "confirmed"

                            ev.Updated = row("LastUpdated")

                            service.Events.Update(ev, Cal_ID, ev.Id).Execute

                            If IsDBNull(row("GoogleInstanceID")) Then
                            ElseIf row("GoogleInstanceID") = "" Then
                            End If
                            ' Writes back the Google instance ID after every successful move,
                            ' whatever the current GoogleInstanceID value is.
                            Google2PN_WriteInstanceGoogleID_MySQL(row("ExID"), ev.Id)


                        End If


                    Next

                End If

            Next

        End If


    End Sub


    ''' <summary>
    ''' Removes every appointment whose ParentRecurringGUID equals KalGUID. It returns True only
    ''' when at least one row was deleted, and False for a KalGUID of 0, for no matching rows, or
    ''' for any error, which is logged.
    ''' </summary>
    Private Function PN_Delete_KalenderSerie_Exception_MySQL(KalGUID As Integer) As Boolean

        Try

            Dim myConnectionString As String =
                  "server=" & MySqlServer & ";" &
                  "uid=" & MySqlUser & ";" &
                  "pwd=" & MySqlPW & ";" &
                  "database=" & MySqlAdressen & ";" &
                  "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            If KalGUID = 0 Then Return False

            Dim con As New MySqlConnection
            Dim strExpressionDel As String = "DELETE FROM kalendertermine WHERE ParentRecurringGUID = '" & KalGUID & "'"

            Using con
                con = New MySqlConnection(myConnectionString)
                con.Open()
                Dim command As New MySqlCommand(strExpressionDel, con)





                ' The affected-row count is the only signal the caller gets about whether child
                ' appointments existed.
                Dim rowsaffected As Integer = command.ExecuteNonQuery()


                con.Close()

                If rowsaffected > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
            ' Exceptions are logged and turned into False, so a database failure looks the same to
            ' the caller as nothing deleted.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores InstanceID in GoogleInstanceID on the exception row with ExID ID. Failures are only
    ''' logged, so the sync loop that calls this keeps going with the next instance.
    ''' </summary>
    Private Sub Google2PN_WriteInstanceGoogleID_MySQL(ID As Integer, InstanceID As String)

        Try
            Dim myConnection As MySqlConnection = Nothing
            Dim myConnectionString As String =
                 "server=" & MySqlServer & ";" &
                 "uid=" & MySqlUser & ";" &
                 "pwd=" & MySqlPW & ";" &
                 "database=" & MySqlAdressen & ";" &
                 "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            myConnection = New MySqlConnection(myConnectionString)
            Dim myCommand = New MySqlCommand
            myCommand.Connection = myConnection
            ' Parameters are bound by name, so InstanceID is sent as a value and never becomes
            ' part of the SQL text.
            myCommand.CommandText = "UPDATE kalendertermineserieexceptions SET GoogleInstanceID = @GoogleInstanceID WHERE ExID = @ExID "
            myCommand.Parameters.AddWithValue("@GoogleInstanceID", InstanceID)
            myCommand.Parameters.AddWithValue("@ExID", ID)
            Try
                myConnection.Open()
                myCommand.ExecuteNonQuery()
                myConnection.Close()
            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            End Try

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)


        End Try

    End Sub

    ''' <summary>
    ''' Resolves the series GUID from the numeric ID first, then selects all exception rows for that
    ''' GUID. An empty result is returned as Nothing, so callers only need to test for Nothing.
    ''' </summary>
    Private Function GetException_FromPN_MySQL(KalID As Integer) As DataSet

        Dim DSET As DataSet ' DATASET IS AN IN MEMORY DATA TABLE COLLECTION ==> THINK ARRAY
        Dim myConnection As MySqlConnection = Nothing


        Try
            DSET = New DataSet

            Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

            myConnection = New MySqlConnection(myConnectionString)
            myConnection.Open()

            Dim myCommand = New MySqlCommand
            Dim myAdapter = New MySqlDataAdapter
            myCommand.Connection = myConnection
            myCommand.CommandText = "Select * From kalendertermineserieexceptions Where KalGUID = @KalGUID"
            ' When KalID has no appointment, the GUID lookup returns an empty string and the query
            ' runs with that value.
            myCommand.Parameters.AddWithValue("@KalGUID", GetKalGUID_FromKalID_PN_MySQL(KalID))


            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(DSET)
            myConnection.Close()

            ' Fill always creates the first table, even when no rows come back, so Tables(0) is
            ' present here.
            If DSET.Tables(0).Rows.Count > 0 Then
                Return DSET
            Else
                Return Nothing
            End If


        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            ' This method uses no Using block, so the connection is closed here when any step
            ' fails.
            If myConnection IsNot Nothing Then myConnection.Close()
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Builds a single RRULE string from the recurrence rows for KalID and returns it as a list,
    ''' the form a Google event's Recurrence property takes. The parts are appended in the order
    ''' FREQ, COUNT or UNTIL, INTERVAL, BYDAY, separated by semicolons.
    ''' </summary>
    Private Function GetRecurrenceList_MySQL(KalID As Integer) As List(Of String)
        Dim Recurr As String
        Dim RecurrList As New List(Of String)
        Dim myConnection As MySqlConnection
        Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        ' Then for more than one column:
        myConnection = New MySqlConnection()


        Dim myCommand = New MySqlCommand()
        Dim myAdapter = New MySqlDataAdapter
        Dim DSET As New DataSet


        Recurr = String.Empty
        Using myConnection
            myConnection = New MySqlConnection(myConnectionString)
            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandText = "SELECT * FROM kalendertermineserie WHERE KalID = " & KalID

            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(DSET)

            myConnection.Close()
        End Using

        'Datum MUSS  im Format yyyymmdd vorliegen, sonst spuckt Google einen Fehler aus!!!!

        ' RRULE:FREQ=WEEKLY;COUNT=10 = 10 times!
        ' RRULE:Freq=WEEKLY;UNTIL=20000131T140000Z;WKST=SU


        For Each row As DataRow In DSET.Tables(0).Rows
            ' Codes 0 to 3 and 5 set FREQ, and code 3 reuses MONTHLY with the nth-weekday BYDAY
            ' built further down. Code 4 has no case and code 6 adds nothing, so no RRULE prefix
            ' is written for them.
            Select Case row("RecurrenceType")
                Case 0 ' RecDaily
                    Recurr += "RRULE:FREQ=" & "DAILY"

                Case 1 ' RecWeekly
                    Recurr += "RRULE:FREQ=" & "WEEKLY"

                Case 2 ' RecMonthly
                    Recurr += "RRULE:FREQ=" & "MONTHLY"

                Case 3 ' RecMonthNth
                    Recurr += "RRULE:FREQ=" & "MONTHLY"

                'Nur über Instanz zu realisieren

                Case 5 ' RecYearly
                    Recurr += "RRULE:FREQ=" & "YEARLY"

                Case 6 ' RecYearNth
            End Select



            Dim untilStr As String = String.Empty

            ' The UNTIL value is computed whenever an end exists but is only appended when the
            ' series does not end by count. For example, in a UTC+1 zone an end date at local
            ' midnight becomes 23:59:59 local time, which is written as 22:59:59Z on the same day.
            If row("NoEndDate") = False Then
                ' first, get until string
                untilStr = Format(CDate(row("PatternEndDate")).AddDays(1).AddSeconds(-1).ToUniversalTime, "yyyyMMdd'T'HHmmss'Z'")
                ' if there is an end date, then check whether it is by iteration or date
                Dim countStr As String = row("Occurrences").ToString
                ' A null Occurrences turns into an empty string through ToString, so no COUNT part
                ' is added and the series has no end part at all.
                If row("EndOnOccurences") = True Then
                    If countStr <> "" Then
                        If Recurr <> "" Then Recurr += ";"
                        Recurr += "COUNT=" & countStr
                    End If
                End If

                If row("EndOnOccurences") = False Then
                    ' if the end date was specified without iterations, then assemble an until string
                    If Recurr <> "" Then Recurr += ";"
                    ' Creates a UTC timestamp at the end of the local end day, so the last
                    ' occurrence stays in the series.
                    Recurr += "UNTIL=" & untilStr
                End If
            End If

            ' For example, Interval 2 with FREQ=WEEKLY gives every second week. A null Interval
            ' adds nothing.
            Dim intvStr As String = row("Interval").ToString
            If intvStr <> "" Then
                If Recurr <> "" Then Recurr += ";"
                Recurr += "INTERVAL=" & intvStr
            End If

            Dim wdayStr As String = ConvertDayOfWeekMaskToByDAY(row("DayOfWeekMask"))
            If row("RecurrenceType") = 3 Then
                ' Puts the Instance number in front of the day list, which is the RRULE form for
                ' the nth weekday. For example, Instance 2 in front of MO gives 2MO.
                ' Instance 5 is the last such weekday, -1 in RRULE. Each day gets the ordinal.
                Dim Ordinal As String = If(row("Instance") = 5, "-1", row("Instance").ToString)
                ' For example, Instance 5 with the days MO,FR gives the ordinal -1 and the list
                ' -1MO,-1FR.
                wdayStr = Ordinal & wdayStr.Replace(",", "," & Ordinal)
            End If
            If wdayStr <> "" Then
                If Recurr <> "" Then Recurr += ";"
                Recurr += "BYDAY=" & wdayStr
            End If

        Next

        ' If no rule was built, as for a relative yearly series, an empty list is returned.
        If Recurr.StartsWith("RRULE") Then RecurrList.Add(Recurr)

        ' Worked example: a weekly row with Interval 2, an end after 10 occurrences and a day mask
        ' that converts to MO yields RRULE:FREQ=WEEKLY;COUNT=10;INTERVAL=2;BYDAY=MO.
        Return RecurrList

    End Function

    ''' <summary>
    ''' Marks the appointment ID with KzOutlookNotSync set to True and sets its ParentRecurringGUID
    ''' to its own ID. Both the inner and the outer failures are only logged.
    ''' </summary>
    Private Sub Set_KzOutlookNotSync(ID As Integer)
        Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"

        Try
            ' Then for more than one column:
            Dim myConnection As New MySqlConnection
            Dim myCommand As New MySqlCommand
            Dim myAdapter As New MySqlDataAdapter
            Dim DSET As New DataSet


            ' Open connection to MySQL Database
            Using myConnection
                myConnection = New MySqlConnection(myConnectionString)

            End Using

            Dim SqlInsComBuilder As New MySqlCommandBuilder(myAdapter)
            SqlInsComBuilder.ConflictOption = ConflictOption.OverwriteChanges
            SqlInsComBuilder.RefreshSchema()

            Dim myCommandWrite = New MySqlCommand
            myCommandWrite.Connection = myConnection
            ' The two flags are bound as parameters, while ID is an integer concatenated into the
            ' WHERE clause.
            myCommandWrite.CommandText = "UPDATE Kalendertermine SET KzOutlookNotSync = @KzOutlookNotSync, ParentRecurringGUID = @ParentRecurringGUID  WHERE ID = " & ID


            myCommandWrite.Parameters.AddWithValue("@KzOutlookNotSync", True)
            myCommandWrite.Parameters.AddWithValue("@ParentRecurringGUID", ID)


            Try
                myConnection.Open()

                ' The result of the scalar call is discarded, and only the update's effect
                ' matters.
                myCommandWrite.ExecuteScalar()
                myConnection.Close()

            Catch ex As Exception
                WriteErrorLog(ex.Message & "_" & ex.StackTrace)

            End Try

        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)

        End Try

    End Sub



    ''' <summary>
    ''' Returns the GUID column of the first appointment whose GoogleUID equals ID, as its ToString
    ''' text. It returns an empty string when no appointment has that UID.
    ''' </summary>
    Private Function GetKalGUID_FromGoogleUID_PN_MySQL(ID As String) As String
        Dim GUID As String
        Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        ' Then for more than one column:
        Dim myConnection = New MySqlConnection

        Dim myCommand = New MySqlCommand()
        Dim myAdapter = New MySqlDataAdapter
        Dim DSET As New DataSet
        GUID = String.Empty
        Using myConnection
            myConnection = New MySqlConnection(myConnectionString)
            myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
            myCommand.Parameters.AddWithValue("@GoogleUID", ID)


            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(DSET)


            myConnection.Close()
        End Using

        ' The loop returns on its first row, so when a GoogleUID occurs more than once, the first
        ' row in result order decides.
        If DSET.Tables(0).Rows.Count <> 0 Then
            For Each row As DataRow In DSET.Tables(0).Rows
                GUID = row.Item("GUID").ToString()
                GUID.Replace("{", "")
                GUID.Replace("}", "")
                GUID.Replace(" ", "")

                Return GUID


            Next

        Else

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Same lookup keyed by the numeric ID. GetException_FromPN_MySQL uses the result as the key of
    ''' its exception query.
    ''' </summary>
    Private Function GetKalGUID_FromKalID_PN_MySQL(ID As Integer) As String
        Dim GUID As String
        Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        ' Then for more than one column:
        Dim myConnection = New MySqlConnection

        Dim myCommand = New MySqlCommand()
        Dim myAdapter = New MySqlDataAdapter
        Dim DSET As New DataSet
        GUID = String.Empty
        Using myConnection
            myConnection = New MySqlConnection(myConnectionString)
            myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandText = "SELECT * FROM KalenderTermine WHERE ID = " & ID


            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(DSET)


            myConnection.Close()
        End Using

        If DSET.Tables(0).Rows.Count <> 0 Then
            For Each row As DataRow In DSET.Tables(0).Rows
                GUID = row.Item("GUID").ToString()
                GUID.Replace("{", "")
                GUID.Replace("}", "")
                GUID.Replace(" ", "")

                Return GUID


            Next

        Else

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Returns the numeric ID of the first appointment with GoogleUID ID. It returns 0 when there
    ''' is none, so callers can treat 0 as not found.
    ''' </summary>
    Private Function GetKalID_FromGoogleUID_PN_MySQL(ID As String) As Integer
        Dim myConnectionString As String =
            "server=" & MySqlServer & ";" &
            "uid=" & MySqlUser & ";" &
            "pwd=" & MySqlPW & ";" &
            "database=" & MySqlAdressen & ";" &
            "Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
        ' Then for more than one column:
        Dim myConnection = New MySqlConnection

        Dim myCommand = New MySqlCommand()
        Dim myAdapter = New MySqlDataAdapter
        Dim DSET As New DataSet

        Using myConnection
            myConnection = New MySqlConnection(myConnectionString)
            myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandText = "SELECT * FROM KalenderTermine WHERE GoogleUID = @GoogleUID"
            myCommand.Parameters.AddWithValue("@GoogleUID", ID)


            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(DSET)


            myConnection.Close()
        End Using

        If DSET.Tables(0).Rows.Count <> 0 Then
            For Each row As DataRow In DSET.Tables(0).Rows
                ' CInt turns the ID column into an Integer, and the first row found is returned at
                ' once.
                Return CInt(row.Item("ID"))

            Next

        Else

        End If

        Return 0

    End Function


End Class
