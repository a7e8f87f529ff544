' Mirrors Google Calendar events into MySQL: recurring patterns go into KalenderTermineSerie,
' event-to-employee links into KalenderTermineMitarbeiter, and one lookup turns a stored event
' into the Google ID of a single occurrence. Each method builds its own connection string from the
' class-level MySqlServer, MySqlUser, MySqlPW and MySqlAdressen values and opens its own
' connection. The two series methods fill a DataSet through a data adapter, let a
' MySqlCommandBuilder derive the write SQL from the select, change the rows and push them back
' with Update. The occurrence lookup reads the stored GoogleUID first and then asks the
' class-level Google Calendar service for that event's instances in calendar Cal_ID. Errors stay
' inside each method: the series methods print them to the debug output, the others pass them to
' WriteErrorLog.
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Services
Imports Microsoft.Win32
Imports System.IO.IsolatedStorage
Imports System.Security.Cryptography

Partial Public Class GoogleCalendar
    Inherits Form

#Region "Globale_Variablen"
#End Region
#Region "Kalendertermin Serie anlegen"
    ''' <summary>
    ''' Builds one new KalenderTermineSerie row from a recurring event and its parsed rule parts.
    ''' Until equal to Nothing (Date.MinValue) means the rule has no UNTIL, and Count 0 means no
    ''' COUNT. All-day events have no Start/End DateTime, so they get fixed defaults: 06:00 to 22:00
    ''' and a duration of 960 minutes.
    ''' </summary>
    Private Sub Add_KalenderTermineSerie_MySQL(ByVal RecurrenceType As Integer, ByVal KalID As Integer, ByVal evnt As [Event], ByVal Interval As Integer, ByVal Count As Integer, ByVal Until As Date, ByVal ByDay As String())
        Try

            ' The same connection string is rebuilt in every method, so a change to the connection
            ' options must be made in each copy.
            Dim MySqlVerbindung As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConnection As New MySqlConnection
            Dim MySqlCommand As New MySqlCommand
            Dim MySqlDataAdapterTermine As New MySqlDataAdapter
            Dim DS_KalenderTermineSerie As New DataSet
            Using MySqlConnection
                MySqlConnection = New MySqlConnection(MySqlVerbindung)
                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                ' This select only loads the table's columns into the DataSet, so NewRow has the
                ' right schema and the command builder has a select to derive the INSERT from. Any
                ' rows that do match -1 stay unchanged and are not written back.
                MySqlCommand.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = -1"
                MySqlDataAdapterTermine.SelectCommand = MySqlCommand
                MySqlDataAdapterTermine.Fill(DS_KalenderTermineSerie)
                ' The connection is closed here. DataAdapter.Update opens a closed connection
                ' itself and closes it again afterwards.
                MySqlConnection.Close()
            End Using

            ' The builder generates the INSERT/UPDATE/DELETE commands from the adapter's
            ' SelectCommand. It needs a primary key or unique column in the selected table to do
            ' this. OverwriteChanges makes the WHERE clause match on the key only, so values
            ' written by someone else meanwhile are overwritten.
            Dim cmdBuilder As New MySqlCommandBuilder(MySqlDataAdapterTermine)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            cmdBuilder.RefreshSchema()
            Dim DoRow As DataRow
            DoRow = DS_KalenderTermineSerie.Tables(0).NewRow
            DoRow.BeginEdit()


            DoRow("KalID") = KalID
            DoRow("RecurrenceType") = RecurrenceType
            If evnt.Start.DateTime.HasValue = True Then
                ' Only the time of day is kept, placed on the fixed date 1899-12-30. For example,
                ' a start at 09:30:15 is stored as 09:30:15 on that base date.
                DoRow("StartTime") = New DateTime(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
            Else
                ' An all-day event has only Start.Date, so the series starts at the default 06:00.
                DoRow("StartTime") = New DateTime(1899, 12, 30, 6, 0, 0)
            End If
            If evnt.End.DateTime.HasValue = True Then
                DoRow("EndTime") = New DateTime(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
            Else
                DoRow("EndTime") = New DateTime(1899, 12, 30, 22, 0, 0)
            End If
            ' A rule without INTERVAL arrives as 0 and is stored as 1, meaning every period.
            If Interval = 0 Then
                DoRow("Interval") = 1
            Else
                DoRow("Interval") = Interval
            End If
            If evnt.Start.DateTime.HasValue = True And evnt.End.DateTime.HasValue = True Then
                ' Duration is in minutes, e.g. 09:00 to 10:30 gives 90. The all-day default of 960
                ' equals the span from the 06:00 default to the 22:00 default.
                DoRow("Duration") = (evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes
            Else
                DoRow("Duration") = 16 * 60
            End If
            Dim Termindatum As Date
            If evnt.Start.DateTime.HasValue = True Then
                DoRow("DayOfMonth") = evnt.Start.DateTime.Value.Day
            Else
                ' Start.Date is the text date of an all-day event and is converted to Date
                ' implicitly here. An unparsable value throws and the outer Catch skips the whole
                ' insert.
                Termindatum = evnt.Start.Date
                DoRow("DayOfMonth") = Termindatum.Day
            End If
            ' For type 3, ByDay must hold at least one entry, because ByDay(0) is read. A Nothing
            ' or empty array throws, and nothing is saved.
            Select Case RecurrenceType
                Case 3
                    DoRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, True)
                    ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                    ' instance 5, and an entry without an ordinal 0.
                    DoRow("Instance") = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                Case Else
                    DoRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, False)
                    DoRow("Instance") = 0
            End Select
            If evnt.Start.DateTime.HasValue = True Then
                DoRow("MonthOfYear") = evnt.Start.DateTime.Value.Month
            Else
                Dim Date_ As Date = evnt.Start.Date
                DoRow("MonthOfYear") = Date_.Month
            End If

            ' Comparing with Nothing tests against Date.MinValue, i.e. whether an UNTIL date was
            ' passed.
            If Count > 0 Or Until <> Nothing Then
                DoRow("NoEndDate") = False
            Else
                DoRow("NoEndDate") = True
            End If
            DoRow("Occurrences") = Count
            ' Without UNTIL the pattern ends on the first occurrence's end date. The end date of
            ' an all-day event is exclusive, so one day is subtracted: an all-day event whose
            ' End.Date is the day after its start ends on its start day.
            If Until = Nothing Then
                If evnt.End.DateTime.HasValue = True Then
                    DoRow("PatternEndDate") = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                Else
                    Dim End_Date_ As Date = evnt.End.Date
                    End_Date_ = End_Date_.AddDays(-1)
                    DoRow("PatternEndDate") = End_Date_
                End If

            Else
                DoRow("PatternEndDate") = Until
            End If
            If evnt.Start.DateTime.HasValue = True Then
                DoRow("PatternStartDate") = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
            Else
                Dim Start_Date_ As Date = evnt.Start.Date
                DoRow("PatternStartDate") = Start_Date_
            End If

            ' An event without a title gets an empty series text.
            DoRow("Serientext") = If(evnt.Summary, "")
            ' For Count ≥ 0 exactly one of NoEndDate, EndOnOccurences and EndOnDate is true. COUNT
            ' wins over UNTIL when both are given, since EndOnDate requires Count = 0.
            If Count > 0 Then
                DoRow("EndOnOccurences") = True
            Else
                DoRow("EndOnOccurences") = False
            End If
            DoRow("EndOnDate") = (Count = 0 And [Until] <> Nothing)

            DoRow.EndEdit()


            ' Adding the row marks it as Added, so Update issues an INSERT for it.
            DS_KalenderTermineSerie.Tables(0).Rows.Add(DoRow)

            ' A failed insert is only printed, and the caller gets no sign of it.
            Try
                MySqlDataAdapterTermine.Update(DS_KalenderTermineSerie.Tables(0))
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub
#End Region



#Region "Kalendertermin Serie editieren"
    ''' <summary>
    ''' Rewrites every KalenderTermineSerie row of KalID with the same field rules as
    ''' Add_KalenderTermineSerie_MySQL; KalID itself is left unchanged. If no row exists for KalID,
    ''' nothing is inserted and the method does nothing.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_MySQL(ByVal RecurrenceType As Integer, ByVal KalID As Integer, ByVal evnt As [Event], ByVal Interval As Integer, ByVal Count As Integer, ByVal Until As Date, ByVal ByDay As String())
        Try
            Dim MySqlVerbindung As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConnection As New MySqlConnection
            Dim MySqlCommand As New MySqlCommand
            Dim MySqlDataAdapterTermine As New MySqlDataAdapter
            Dim DS_KalenderTermineSerie As New DataSet
            Using MySqlConnection
                MySqlConnection = New MySqlConnection(MySqlVerbindung)
                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                ' KalID is an Integer, so concatenating it into the SQL can only produce a number.
                MySqlCommand.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                MySqlDataAdapterTermine.SelectCommand = MySqlCommand
                MySqlDataAdapterTermine.Fill(DS_KalenderTermineSerie)
                MySqlConnection.Close()
            End Using

            Dim cmdBuilder As New MySqlCommandBuilder(MySqlDataAdapterTermine)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            cmdBuilder.RefreshSchema()
            ' Each changed row becomes Modified, and the single Update below sends one UPDATE per
            ' row.
            For Each DoRow As DataRow In DS_KalenderTermineSerie.Tables(0).Rows
                DoRow.BeginEdit()


                DoRow("RecurrenceType") = RecurrenceType
                If evnt.Start.DateTime.HasValue = True Then
                    DoRow("StartTime") = New DateTime(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, evnt.Start.DateTime.Value.Second)
                Else
                    DoRow("StartTime") = New DateTime(1899, 12, 30, 6, 0, 0)
                End If
                If evnt.End.DateTime.HasValue = True Then
                    DoRow("EndTime") = New DateTime(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, evnt.End.DateTime.Value.Second)
                Else
                    DoRow("EndTime") = New DateTime(1899, 12, 30, 22, 0, 0)
                End If
                If Interval = 0 Then
                    DoRow("Interval") = 1
                Else
                    DoRow("Interval") = Interval
                End If
                If evnt.Start.DateTime.HasValue = True And evnt.End.DateTime.HasValue = True Then
                    DoRow("Duration") = (evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes
                Else
                    DoRow("Duration") = 16 * 60
                End If
                Dim Termindatum As Date
                If evnt.Start.DateTime.HasValue = True Then
                    DoRow("DayOfMonth") = evnt.Start.DateTime.Value.Day
                Else
                    Termindatum = evnt.Start.Date
                    DoRow("DayOfMonth") = Termindatum.Day
                End If

                Select Case RecurrenceType
                    Case 3
                        DoRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, True)
                        ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                        ' instance 5, and an entry without an ordinal 0.
                        DoRow("Instance") = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                    Case Else
                        DoRow("DayOfWeekMask") = ConvertByDayToDayOfWeekMask(ByDay, False)
                        DoRow("Instance") = 0
                End Select
                If evnt.Start.DateTime.HasValue = True Then
                    DoRow("MonthOfYear") = evnt.Start.DateTime.Value.Month
                Else
                    Dim Date_ As Date = evnt.Start.Date
                    DoRow("MonthOfYear") = Date_.Month
                End If

                If Count > 0 Or Until <> Nothing Then
                    DoRow("NoEndDate") = False
                Else
                    DoRow("NoEndDate") = True
                End If

                DoRow("Occurrences") = Count
                If Until = Nothing Then
                    If evnt.End.DateTime.HasValue = True Then
                        DoRow("PatternEndDate") = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                    Else
                        Dim End_Date_ As Date = evnt.End.Date
                        End_Date_ = End_Date_.AddDays(-1)
                        DoRow("PatternEndDate") = End_Date_
                    End If
                Else
                    DoRow("PatternEndDate") = Until
                End If
                If evnt.Start.DateTime.HasValue = True Then
                    DoRow("PatternStartDate") = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                Else
                    Dim Start_Date_ As Date = evnt.Start.Date
                    DoRow("PatternStartDate") = Start_Date_
                End If

                ' An event without a title gets an empty series text.
                DoRow("Serientext") = If(evnt.Summary, "")
                If Count > 0 Then
                    DoRow("EndOnOccurences") = True
                Else
                    DoRow("EndOnOccurences") = False
                End If
                DoRow("EndOnDate") = (Count = 0 And [Until] <> Nothing)

                DoRow.EndEdit()
            Next

            Try
                MySqlDataAdapterTermine.Update(DS_KalenderTermineSerie.Tables(0))
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

#End Region

#Region "Unique ID (Google-ID) eines Child-Kalendertermins feststellen"
    ''' <summary>
    ''' Returns the Google ID of the occurrence of the stored event GUID whose start and end equal
    ''' the given values. It returns "" when no occurrence matches or when any step fails.
    ''' </summary>
    Private Function GetChildGoogleUID_FromKalID_PN_MySQL(ByVal GUID As String, ByVal StartDateTime As DateTime, ByVal EndDateTime As DateTime) As String
        Try
            Dim MySqlVerbindung As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            Dim MySqlConnection As New MySqlConnection
            Dim MySqlCommand As New MySqlCommand
            Dim MySqlDataAdapterTermin As New MySqlDataAdapter
            Dim DS_MySqlTermin As New DataSet
            Dim Google_UID As String = ""
            Dim ID_Termin As String = ""
            Using MySqlConnection
                MySqlConnection = New MySqlConnection(MySqlVerbindung)
                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                MySqlCommand.CommandText = "SELECT * FROM KalenderTermine WHERE GUID = @GUID"
                MySqlCommand.Parameters.AddWithValue("@GUID", GUID)
                MySqlDataAdapterTermin.SelectCommand = MySqlCommand
                MySqlDataAdapterTermin.Fill(DS_MySqlTermin)
                MySqlConnection.Close()
            End Using
            ' If several rows share the GUID, the GoogleUID of the last one is used. With no row,
            ' Google_UID stays "".
            If DS_MySqlTermin.Tables(0).Rows.Count <> 0 Then
                For Each row As DataRow In DS_MySqlTermin.Tables(0).Rows
                    ' A NULL GoogleUID cannot be converted to String and throws, which ends in the
                    ' Catch and returns "".
                    Google_UID = row("GoogleUID")
                Next
            End If
            ' Get Events List
            Dim InstancesRequest = service.Events.Instances(Cal_ID, Google_UID)
            ' Deleted (cancelled) occurrences are listed too, so a cancelled occurrence with
            ' matching times can also be returned.
            InstancesRequest.ShowDeleted = True
            ' Get the Instance of single event (Every occurance of recurring event)
            InstancesRequest.MaxResults = 2500

            ' List Single Event
            InstancesRequest.TimeMin = Date.Now.AddDays(-3)


            ' Only occurrences from three days ago onward are requested. Only the first page of up
            ' to 2500 results is read.
            Dim SingleEventsResult As Events = InstancesRequest.Execute()
            Dim SingleEvents As List(Of [Event]) = SingleEventsResult.Items
            For Each SingleEvent As [Event] In SingleEvents
                ' Start.DateTime is Nullable. For an all-day occurrence it is empty, the
                ' comparison yields Nothing, and the If treats that as False. When several
                ' occurrences match, the last one wins.
                If (SingleEvent.Start.DateTime = StartDateTime) AndAlso (SingleEvent.End.DateTime = EndDateTime) Then
                    ID_Termin = SingleEvent.Id

                End If
            Next

            Return ID_Termin
        Catch ex As Exception
            ' Errors are logged, and the caller sees the same "" as when nothing matches.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return ""
        End Try
    End Function

#End Region

#Region "Add_KalenderTermineMitarbeiter_MySQL"

    ''' <summary>
    ''' Links employee MitNr to appointment KalID only if that pair is not stored yet, so repeated
    ''' calls create no duplicate rows. The existence check and the insert use separate opens of one
    ''' connection.
    ''' </summary>
    Private Function Add_KalenderTermineMitarbeiter_MySQL(ByVal MitNr As Long, ByVal KalID As Long) As Boolean

        Try
            Dim MySqlVerbindung As String
            MySqlVerbindung = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"


            Dim MySqlConnection As MySqlConnection
            Dim MySqlDataAdapter As New MySqlDataAdapter
            Dim dataTable As New DataTable
            MySqlConnection = New MySqlConnection(MySqlVerbindung)


            Const sqlSelect = "SELECT KalID, MitarbeiterNr FROM KalenderTermineMitarbeiter WHERE KalID = @KalID AND MitarbeiterNr = @MitarbeiterNr "
            ' The Using disposes the connection only after both the check and the optional insert
            ' have run.
            Using MySqlConnection
                Using MySqlCommand As New MySqlCommand(
                                        sqlSelect, MySqlConnection)

                    'Parameter hinzufügen
                    MySqlCommand.Parameters.AddWithValue("@KalID", KalID)
                    MySqlCommand.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                    Try
                        MySqlConnection.Open()

                        '2.muss ein IDbDataAdapter instanziert werden und zwar vom Typ DataAdapter
                        MySqlDataAdapter.SelectCommand = MySqlCommand
                        ' If this select fails, the error is logged and dataTable stays empty. The
                        ' insert below is then attempted anyway.
                        MySqlDataAdapter.Fill(dataTable)
                        MySqlConnection.Close()
                    Catch ex As Exception

                        If MySqlConnection.State <> ConnectionState.Closed Then
                            MySqlConnection.Close()
                        End If

                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                End Using

                Dim sql = ""

                If dataTable.Rows.Count = 0 Then
                    sql = "INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) VALUES (@KalID, @MitarbeiterNr) "
                    ' The same connection, closed after the select, is reopened for the insert.
                    ' ExecuteScalar runs the INSERT, and its result is ignored.
                    Using MySqlCommand As New MySqlCommand(sql, MySqlConnection)
                        'Parameter hinzufügen
                        MySqlCommand.Parameters.AddWithValue("@KalID", KalID)
                        MySqlCommand.Parameters.AddWithValue("@MitarbeiterNr", MitNr)


                        Try
                            MySqlConnection.Open()
                            MySqlCommand.ExecuteScalar()
                            MySqlConnection.Close()
                        Catch ex As Exception
                            If MySqlConnection.State <> ConnectionState.Closed Then
                                MySqlConnection.Close()
                            End If
                            WriteErrorLog(ex.Message & " " & ex.StackTrace)
                        End Try
                    End Using
                End If
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Function
#End Region
    '------------------------------------------------- KalenderTermineMitarbeiters  MySQL ---------------------
#Region "DEL_KalenderTermineMitarbeiter_MySQL"
    ''' <summary>
    ''' Removes the link between employee MitNr and appointment KalID. It returns True when at least
    ''' one row was deleted and False when none matched. After an exception it logs the error and
    ''' ends without a Return, so it yields the default False.
    ''' </summary>
    Private Function DEL_KalenderTermineMitarbeiter_MySQL(ByVal MitNr As Long, ByVal KalID As Long) As Boolean

        Try
            Dim MySqlVerbindung As String
            MySqlVerbindung = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"


            Dim MySqlConnection As MySqlConnection
            Dim MySqlDataAdapter As New MySqlDataAdapter
            Dim dataTable As New DataTable
            MySqlConnection = New MySqlConnection(MySqlVerbindung)

            Dim sql = ""
            ' Both values are Long, so the concatenated SQL can contain only numbers at those
            ' places.
            sql = "DELETE FROM kalenderterminemitarbeiter WHERE KalID = " & KalID & " AND MitarbeiterNr = " & MitNr
            Using MySqlConnection
                MySqlConnection = New MySqlConnection(MySqlVerbindung)
                MySqlConnection.Open()
                Dim cmd As MySqlCommand = New MySqlCommand(sql, MySqlConnection)

                ' ExecuteNonQuery returns the number of deleted rows, which decides the result
                ' below.
                Dim i As Integer = cmd.ExecuteNonQuery()
                MySqlConnection.Close()

                'if i is not 0 then delete is success
                If i > 0 Then
                    Return True
                End If
                Return False
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function
#End Region
End Class
