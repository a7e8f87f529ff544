' Writes the recurrence of a Google Calendar event into the series row of an Access database, and
' keeps the employee links and employee lookups for calendar entries. Two variants update the
' KalenderTermineSerie row for a calendar ID: one builds a parameterized OLE DB UPDATE and the
' other edits the record through a DAO recordset. Both first read the matching rows over OLE DB,
' then derive the same column values from the event and from the recurrence type, interval, count,
' end date and BYDAY list. The remaining functions add or remove a KalenderTermineMitarbeiter row
' and look up an employee number from a calendar email address. Each method builds its connection
' from the shared AccessDatenpfad field, catches exceptions and reports them through Debug.Print
' or WriteErrorLog.
Imports System.Reflection

Partial Public Class GoogleCalendar
    Inherits Form

#Region "Sonstiges"

    ''' <summary>
    ''' Copies the recurrence of evnt into KalenderTermineSerie for KalID through one parameterized
    ''' UPDATE. Until equal to Date.MinValue means the rule has no end date, and Count 0 means it
    ''' has no occurrence limit; together these two decide the end-related columns. Timed events
    ''' (Start.DateTime set) supply the dates, times and duration, while all-day events fall back to
    ''' fixed defaults.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_Access_OLEDB(ByVal RecurrenceType As Integer, ByVal KalID As Integer, ByVal evnt As Google.Apis.Calendar.v3.Data.Event, ByVal Interval As Integer, ByVal Count As Integer, ByVal Until As Date, ByVal ByDay() As String)
        Try
            'Anpassung über OLEDB
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New Data.OleDb.OleDbConnection
            Dim cmd As New Data.OleDb.OleDbCommand
            Dim da As New Data.OleDb.OleDbDataAdapter
            Dim ds As New Data.DataSet

            Using cn
                cn = New Data.OleDb.OleDbConnection(conString)
                cn.Open()
                cmd.Connection = cn
                ' The rows read here only drive the loop below; the values written come from the
                ' method's arguments, not from the fetched row. KalID is an Integer and is
                ' appended to the statement as a number.
                cmd.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            Dim cmdUpdateKalendertermine = New Data.OleDb.OleDbCommand

            ' Runs one pass per matching row, so with no matching row nothing is prepared.
            For Each Zeile As DataRow In ds.Tables(0).Rows


                cmdUpdateKalendertermine.Connection = cn
                ' The OLE DB provider binds parameters by position, not by name, so the Parameters
                ' calls below must follow the placeholder order of this SET list exactly;
                ' reordering either side writes values into the wrong columns.
                cmdUpdateKalendertermine.CommandText = "UPDATE KalendertermineSerie " _
                                                    & "SET RecurrenceType = @RecurrenceType, PatternStartDate = @PatternStartDate, PatternEndDate = @PatternEndDate, StartTime = @StartTime, EndTime = @EndTime, " _
                                                          & "Interval = @Interval, Duration = @Duration, " _
                                                          & " DayOfMonth = @DayOfMonth, DayOfWeekMask = @DayOfWeekMask, Instance = @Instance, MonthOfYear = @MonthOfYear, " _
                                                          & "NoEndDate = @NoEndDate, Occurrences = @Occurrences, " _
                                                          & " Serientext = @Serientext, EndOnOccurences = @EndOnOccurences, EndOnDate = @EndOnDate " _
                                        & " WHERE KalID = " & KalID


                cmdUpdateKalendertermine.Parameters.AddWithValue("@RecurrenceType", RecurrenceType)  'Art Serientermin

                ' Timed events carry Start.DateTime, while all-day events carry only Start.Date,
                ' which the Else branch uses instead.
                If evnt.Start.DateTime IsNot Nothing Then
                    'Startdatum Serientermin
                    Dim pSDatum As New Data.OleDb.OleDbParameter("@PatternStartDate", Data.OleDb.OleDbType.[DBTimeStamp])
                    ' Only the calendar day of the start is kept; its time of day is stored
                    ' separately in StartTime.
                    pSDatum.Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                    cmdUpdateKalendertermine.Parameters.Add(pSDatum)
                Else
                    ' Bei ganztägigen Terminen nicht verwenden!
                    Dim SDatum As Date = evnt.Start.Date
                    Dim pSDatum As New Data.OleDb.OleDbParameter("@PatternStartDate", Data.OleDb.OleDbType.[DBTimeStamp])
                    pSDatum.Value = SDatum
                    cmdUpdateKalendertermine.Parameters.Add(pSDatum)
                End If


                ' Date.MinValue marks a rule without UNTIL; in that case the pattern end is taken
                ' from the event's own end.
                If Until = Date.MinValue Then
                    If evnt.End.DateTime IsNot Nothing Then
                        Dim pEDatum As New Data.OleDb.OleDbParameter("@PatternEndDate", Data.OleDb.OleDbType.[DBTimeStamp])
                        pEDatum.Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                        cmdUpdateKalendertermine.Parameters.Add(pEDatum)
                    Else
                        ' Bei ganztägigen Terminen nicht verwenden!

                        Dim EDatum As Date = evnt.End.Date
                        ' Google gives an all-day event an exclusive end date, so one day is
                        ' subtracted to get the last day covered; an event on the 5th with end
                        ' date the 6th is stored as ending on the 5th.
                        EDatum = EDatum.AddDays(-1)
                        Dim pEDatum As New Data.OleDb.OleDbParameter("@PatternEndDate", Data.OleDb.OleDbType.[DBTimeStamp])
                        pEDatum.Value = EDatum
                        cmdUpdateKalendertermine.Parameters.Add(pEDatum)

                    End If

                Else
                    ' An explicit Until is stored unchanged as the pattern end.
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@PatternEndDate", Data.OleDb.OleDbType.DBDate).Value = Until
                End If

                'Startzeit Serientermin
                If evnt.Start.DateTime IsNot Nothing Then
                    Dim pSZeit As New Data.OleDb.OleDbParameter("@StartTime", Data.OleDb.OleDbType.[DBTimeStamp])
                    ' Access keeps time-only values on 1899-12-30, the zero day of OLE Automation
                    ' dates, so anchoring hour, minute and second there stores a pure time of day;
                    ' a start at 09:15 becomes 1899-12-30 09:15:00.
                    pSZeit.Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, _
                        evnt.Start.DateTime.Value.Second)
                    cmdUpdateKalendertermine.Parameters.Add(pSZeit)
                Else
                    Dim pSZeit As New Data.OleDb.OleDbParameter("@StartTime", Data.OleDb.OleDbType.[DBTimeStamp])
                    ' All-day events have no time of day, so the series gets a fixed window from
                    ' 06:00 to 22:00.
                    pSZeit.Value = New Date(1899, 12, 30, 6, 0, 0)
                    cmdUpdateKalendertermine.Parameters.Add(pSZeit)
                End If

                'Endzeit Serientermin
                If evnt.End.DateTime IsNot Nothing Then
                    Dim pEZeit As New Data.OleDb.OleDbParameter("@EndTime", Data.OleDb.OleDbType.[DBTimeStamp])
                    pEZeit.Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, _
                        evnt.End.DateTime.Value.Second)
                    cmdUpdateKalendertermine.Parameters.Add(pEZeit)

                Else
                    Dim pEZeit As New Data.OleDb.OleDbParameter("@EndTime", Data.OleDb.OleDbType.[DBTimeStamp])
                    pEZeit.Value = New Date(1899, 12, 30, 22, 0, 0)
                    cmdUpdateKalendertermine.Parameters.Add(pEZeit)
                End If

                'Intervall
                If Interval = 0 Then
                    ' An interval of 0 means the rule gave none, and 1 (every period) is stored
                    ' instead.
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@Interval", Data.OleDb.OleDbType.Integer).Value = 1
                Else
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@Interval", Data.OleDb.OleDbType.Integer).Value = Interval
                End If

                'Dauer
                If evnt.Start.DateTime IsNot Nothing And evnt.End.DateTime IsNot Nothing Then
                    ' Duration is the whole minutes from start to end: 09:00 to 10:30 gives 90.
                    ' And evaluates both operands, which is harmless here because each one only
                    ' tests for Nothing.
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@Duration", CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes))  'Value in minuten
                Else
                    ' 960 minutes matches the default all-day window: 22:00 minus 06:00 is 16
                    ' hours, and 16 × 60 = 960.
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@Duration", 960)  ' Delault 16 Stunden
                End If

                ' DayOfMonth and, further down, MonthOfYear come from the same start as
                ' PatternStartDate: DateTime for timed events, Date for all-day events.
                If evnt.Start.DateTime IsNot Nothing Then
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@DayOfMonth", evnt.Start.DateTime.Value.Day)
                Else
                    Dim SDatum As Date = evnt.Start.Date
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@DayOfMonth", SDatum.Day)
                End If

                ' RecurrenceType 3 is the only value handled separately. It passes True to
                ' ConvertByDayToDayOfWeekMask and stores the BYDAY ordinal as Instance, and it
                ' needs ByDay to hold at least one entry because ByDay(0) is read. Every other
                ' type passes False and stores Instance 0.
                Select Case RecurrenceType
                    Case 3
                        cmdUpdateKalendertermine.Parameters.AddWithValue("@DayOfWeekMask", ConvertByDayToDayOfWeekMask(ByDay, True))
                        ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                        ' instance 5, and an entry without an ordinal 0.
                        cmdUpdateKalendertermine.Parameters.AddWithValue("@Instance", If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0)))))
                    Case Else
                        cmdUpdateKalendertermine.Parameters.AddWithValue("@DayOfWeekMask", ConvertByDayToDayOfWeekMask(ByDay, False))
                        cmdUpdateKalendertermine.Parameters.AddWithValue("@Instance", 0)
                End Select

                If evnt.Start.DateTime IsNot Nothing Then
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@MonthOfYear", evnt.Start.DateTime.Value.Month)
                Else
                    Dim SDatum As Date = evnt.Start.Date
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@MonthOfYear", SDatum.Month)
                End If

                ' The three end flags follow from Count and Until. Count > 0 sets EndOnOccurences,
                ' Count 0 with an Until sets EndOnDate, and with neither only NoEndDate is True.
                ' For example, Count 10 with no Until gives NoEndDate False, EndOnOccurences True
                ' and EndOnDate False.
                If Count > 0 Or Until <> Date.MinValue Then
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@NoEndDate", False)
                Else
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@NoEndDate", True)
                End If

                ' Count is stored as given, so 0 stands for no occurrence limit.
                cmdUpdateKalendertermine.Parameters.AddWithValue("@Occurrences", Count)
                ' An event without a title gets an empty series text.
                cmdUpdateKalendertermine.Parameters.AddWithValue("@Serientext", If(evnt.Summary, ""))

                If Count > 0 Then
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@EndOnOccurences", True)
                Else
                    cmdUpdateKalendertermine.Parameters.AddWithValue("@EndOnOccurences", False)
                End If

                ' Comparing a Date with Nothing compares it with Date.MinValue, so this is the
                ' same "Until was given" test as above.
                cmdUpdateKalendertermine.Parameters.AddWithValue("@EndOnDate", Count = 0 And [Until] <> Nothing)  'Datum Ende Serientermin

            Next

            ' If executing the update fails, the message is only printed to the debug output and
            ' the method returns normally.
            Try
                cn.Open()
                cmdUpdateKalendertermine.ExecuteNonQuery()
                cn.Close()

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

        Catch ex As Exception
            ' Any earlier failure, such as a failed fill or an empty ByDay for type 3, lands here;
            ' it is only printed to the debug output and nothing is written.
            Debug.Print(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the same column values as the OLE DB variant, but edits the existing record through a
    ''' DAO recordset and logs failures with WriteErrorLog.
    ''' </summary>
    Private Sub Edit_KalenderTermineSerie_Access_DAO(ByVal RecurrenceType As Integer, ByVal KalID As Integer, ByVal evnt As Google.Apis.Calendar.v3.Data.Event, ByVal Interval As Integer, ByVal Count As Integer, ByVal Until As Date, ByVal ByDay() As String)
        Try
            'Anpassung über DAO.Recorset

            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New Data.OleDb.OleDbConnection
            Dim cmd As New Data.OleDb.OleDbCommand
            Dim da As New Data.OleDb.OleDbDataAdapter
            Dim ds As New Data.DataSet
            Dim dbKalendertermine As DAO.Database
            Dim dbEngine_Kalendertermine As DAO.DBEngine
            Dim rstKalendertermine As DAO.Recordset

            Using cn
                cn = New Data.OleDb.OleDbConnection(conString)
                cn.Open()
                cmd.Connection = cn
                ' The OLE DB read only counts the matching rows; each row triggers one DAO pass
                ' below, and no matching row means no DAO work at all.
                cmd.CommandText = "SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            Dim cmdUpdateKalendertermine = New Data.OleDb.OleDbCommand()

            For Each Zeile As DataRow In ds.Tables(0).Rows


                ' Each pass has COM create a new engine instance from this class ID, which is used
                ' as a DAO.DBEngine to open the same AccessDatenpfad file.
                Dim daoClsid As New Guid("00000100-0000-0010-8000-00AA006D2EA4")
                dbEngine_Kalendertermine = Activator.CreateInstance(Runtime.InteropServices.Marshal.GetTypeFromCLSID(daoClsid))

                ' The arguments are the file path, Nothing for the options, False for read-only
                ' and Missing.Value for the connect string, which leaves that argument to DAO's
                ' default.
                dbKalendertermine = _
                   dbEngine_Kalendertermine.OpenDatabase _
                   (AccessDatenpfad, _
                       Nothing, _
                       False, _
                       Missing.Value)


                ' Each pass reopens the recordset with the same KalID filter, so the record edited
                ' is the first one that the recordset returns.
                rstKalendertermine = _
                    dbKalendertermine.OpenRecordset _
                       ("SELECT * FROM KalenderTermineSerie WHERE KalID = " & KalID, Missing.Value, Missing.Value, Missing.Value)

                ' EOF right after opening means no record matched, and nothing is edited.
                If Not rstKalendertermine.EOF Then
                    ' Edit puts the current record into edit mode; the field assignments below are
                    ' buffered until Update writes them.
                    rstKalendertermine.Edit()

                    rstKalendertermine.Fields("RecurrenceType").Value = RecurrenceType


                    'Startdatum Serientermin
                    If evnt.Start.DateTime IsNot Nothing Then
                        rstKalendertermine.Fields("PatternStartDate").Value = New Date(evnt.Start.DateTime.Value.Year, evnt.Start.DateTime.Value.Month, evnt.Start.DateTime.Value.Day)
                    Else
                        ' Bei ganzen Tagen nicht verwenden
                        Dim SDatum As Date = evnt.Start.Date
                        rstKalendertermine.Fields("PatternStartDate").Value = SDatum
                    End If

                    If Until = Date.MinValue Then
                        If evnt.End.DateTime IsNot Nothing Then
                            rstKalendertermine.Fields("PatternEndDate").Value = New Date(evnt.End.DateTime.Value.Year, evnt.End.DateTime.Value.Month, evnt.End.DateTime.Value.Day)
                        Else
                            ' Bei ganzen Tagen nicht verwenden
                            Dim EDatum As Date = evnt.End.Date
                            EDatum = EDatum.AddDays(-1) ' Bei Ganztägigen Terminen um -1 verschieben
                            rstKalendertermine.Fields("PatternEndDate").Value = EDatum
                        End If

                    Else
                        rstKalendertermine.Fields("PatternEndDate").Value = Until
                    End If

                    ' Times use the same 1899-12-30 anchoring and the same 06:00/22:00 all-day
                    ' defaults as the OLE DB variant.
                    If evnt.Start.DateTime IsNot Nothing Then
                        'Startzeit Serientermin
                        rstKalendertermine.Fields("StartTime").Value = New Date(1899, 12, 30, evnt.Start.DateTime.Value.Hour, evnt.Start.DateTime.Value.Minute, _
                            evnt.Start.DateTime.Value.Second)
                    Else
                        'Startzeit Serientermin
                        rstKalendertermine.Fields("StartTime").Value = New Date(1899, 12, 30, 6, 0, 0)
                    End If

                    If evnt.End.DateTime IsNot Nothing Then
                        'Endzeit Serientermin
                        rstKalendertermine.Fields("EndTime").Value = New Date(1899, 12, 30, evnt.End.DateTime.Value.Hour, evnt.End.DateTime.Value.Minute, _
                            evnt.End.DateTime.Value.Second)
                    Else
                        'Endzeit Serientermin
                        rstKalendertermine.Fields("EndTime").Value = New Date(1899, 12, 30, 22, 0, 0)
                    End If

                    ' The interval, duration and BYDAY fields follow the same rules as the OLE DB
                    ' variant: 0 becomes 1, the duration is in minutes or 960 for all-day events,
                    ' and type 3 stores the ordinal.
                    If Interval = 0 Then
                        rstKalendertermine.Fields("Interval").Value = 1
                    Else
                        rstKalendertermine.Fields("Interval").Value = Interval
                    End If

                    If evnt.Start.DateTime IsNot Nothing And evnt.End.DateTime IsNot Nothing Then
                        rstKalendertermine.Fields("Duration").Value = CInt((evnt.End.DateTime.Value - evnt.Start.DateTime.Value).TotalMinutes) 'Value in minuten
                    Else
                        rstKalendertermine.Fields("Duration").Value = 960
                    End If

                    If evnt.Start.DateTime IsNot Nothing Then
                        rstKalendertermine.Fields("DayOfMonth").Value = evnt.Start.DateTime.Value.Day
                    Else
                        Dim SDatum As Date = evnt.Start.Date
                        rstKalendertermine.Fields("DayOfMonth").Value = SDatum.Day
                    End If

                    Select Case RecurrenceType
                        Case 3
                            rstKalendertermine.Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, True)
                            ' The ordinal of the first BYDAY entry: "2TU" gives 2, a last weekday ("-1FR") the
                            ' instance 5, and an entry without an ordinal 0.
                            rstKalendertermine.Fields("Instance").Value = If(Val(ByDay(0)) < 0, 5, CInt(Val(ByDay(0))))
                        Case Else
                            rstKalendertermine.Fields("DayOfWeekMask").Value = ConvertByDayToDayOfWeekMask(ByDay, False)
                            rstKalendertermine.Fields("Instance").Value = 0
                    End Select

                    If evnt.Start.DateTime IsNot Nothing Then
                        rstKalendertermine.Fields("MonthOfYear").Value = evnt.Start.DateTime.Value.Month
                    Else
                        Dim SDatum As Date = evnt.Start.Date
                        rstKalendertermine.Fields("MonthOfYear").Value = SDatum.Month
                    End If

                    If Count > 0 Or Until <> Date.MinValue Then ' Kein Ende Unbegrenzt
                        rstKalendertermine.Fields("NoEndDate").Value = False
                    Else
                        rstKalendertermine.Fields("NoEndDate").Value = True
                    End If

                    rstKalendertermine.Fields("Occurrences").Value = Count
                    ' An event without a title gets an empty series text.
                    rstKalendertermine.Fields("Serientext").Value = If(evnt.Summary, "")

                    ' The end flags follow the same rules as the OLE DB variant: Count > 0 ends on
                    ' occurrences, an Until alone ends on a date, and neither means no end.
                    If Count > 0 Then
                        rstKalendertermine.Fields("EndOnOccurences").Value = True
                    Else
                        rstKalendertermine.Fields("EndOnOccurences").Value = False
                    End If

                    rstKalendertermine.Fields("EndOnDate").Value = (Count = 0 And [Until] <> Nothing) 'Datum Ende Serientermin

                    Try
                        ' If Update fails, the error is logged and the loop goes on with the next
                        ' pass.
                        rstKalendertermine.Update()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try

                End If

            Next

        Catch ex As Exception
            ' Failures outside the Update, such as COM creation, OpenDatabase or an empty ByDay
            ' for type 3, are logged here and end the method.
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Add Remove Kalendertermine Mitarbeiter"

    ''' <summary>
    ''' Links employee MitNr to calendar entry KalID in KalenderTermineMitarbeiter. It inserts the
    ''' pair only when the lookup finds no such row, so an existing link is not added twice.
    ''' </summary>
    Private Function Add_KalenderTermineMitarbeiter_Access(ByVal MitNr As Long, ByVal KalID As Long) As Boolean
        Try
            Dim strVerbindung As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim OleDbConnection As New System.Data.OleDb.OleDbConnection(strVerbindung)
            Dim OleDbDataAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim OleDbDataTable As New DataTable

            Using OleDbConnection
                Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT KalID, MitarbeiterNr " _
                                                                           & "FROM KalenderTermineMitarbeiter " _
                                                                           & "WHERE KalID = @KalID AND MitarbeiterNr = @MitarbeiterNr ", OleDbConnection)
                Using cmd
                    ' OleDb binds parameters by position, so @KalID must be added before
                    ' @MitarbeiterNr to match the order in the WHERE clause.
                    cmd.Parameters.AddWithValue("@KalID", KalID)
                    cmd.Parameters.AddWithValue("@MitarbeiterNr", MitNr)
                    Try
                        OleDbConnection.Open()
                        OleDbDataAdapter.SelectCommand = cmd
                        OleDbDataAdapter.Fill(OleDbDataTable)
                        OleDbConnection.Close()

                    Catch ex As Exception
                        ' The connection is closed after a failure so that the insert below can
                        ' open it again; a failed lookup leaves the table empty, so the insert is
                        ' still tried.
                        If OleDbConnection.State <> ConnectionState.Closed Then
                            OleDbConnection.Close()
                        End If

                        WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    End Try
                End Using

                Dim sql As String = ""

                If OleDbDataTable.Rows.Count = 0 Then  'prüfen ob bereits vorhanden

                    ' Neuen Kalendertermin einfügen
                    sql = "INSERT INTO KalenderTermineMitarbeiter (KalID, MitarbeiterNr) " _
                        & "VALUES (@KalID, @MitarbeiterNr) "

                    ' The insert reuses the same connection object, which was closed after the
                    ' lookup and is opened again below.
                    Dim cmdInsert As New OleDb.OleDbCommand(sql, OleDbConnection)

                    Using cmdInsert
                        cmdInsert.Parameters.AddWithValue("@KalID", KalID)
                        cmdInsert.Parameters.AddWithValue("@MitarbeiterNr", MitNr)

                        Try
                            OleDbConnection.Open()
                            ' ExecuteScalar runs the INSERT, which returns no row, so its result
                            ' is ignored.
                            cmdInsert.ExecuteScalar()
                            OleDbConnection.Close()

                        Catch ex As Exception
                            If OleDbConnection.State <> ConnectionState.Closed Then
                                OleDbConnection.Close()
                            End If
                            WriteErrorLog(ex.Message & " " & ex.StackTrace)
                        End Try
                    End Using
                Else
                End If
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Removes the link between MitNr and KalID. It returns True when at least one row was deleted
    ''' and False when no row matched.
    ''' </summary>
    Private Function DEL_KalenderTermineMitarbeiter_Access(ByVal MitNr As Long, ByVal KalID As Long) As Boolean
        Try
            Dim strVerbindung As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim OleDbConnection As New System.Data.OleDb.OleDbConnection(strVerbindung)
            Dim OleDbDataAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim OleDbDataTable As New DataTable

            ' Both IDs are Long values and are appended to the statement as numbers.
            Dim sql As String = "DELETE FROM kalenderterminemitarbeiter " _
                                  & "WHERE KalID = " & KalID & " AND MitarbeiterNr = " & MitNr

            Using OleDbConnection
                OleDbConnection = New System.Data.OleDb.OleDbConnection(strVerbindung)
                OleDbConnection.Open()

                Dim ComKalTermineMitarbeiter As New OleDb.OleDbCommand(sql, OleDbConnection)

                ' ExecuteNonQuery returns the number of deleted rows, and that count decides the
                ' result below.
                Dim iResult As Integer = ComKalTermineMitarbeiter.ExecuteNonQuery
                OleDbConnection.Close()

                If iResult > 0 Then
                    Return True
                Else
                    Return False
                End If

            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Function

#End Region

#Region "Mitarbeiter"

    ''' <summary>
    ''' Returns the Nr of the first employee whose GoogleCalEmail equals Email. It returns 0 when no
    ''' row matches, when the first non-null Nr does not parse as a Long, or when the query fails.
    ''' </summary>
    Private Function GetMitarbeiterNrFromEmail_Access(ByVal Email As String) As Long
        Try
            Dim conString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AccessDatenpfad

            Dim cn As New Data.OleDb.OleDbConnection
            Dim cmd As New Data.OleDb.OleDbCommand
            Dim da As New Data.OleDb.OleDbDataAdapter
            Dim ds As New Data.DataSet

            Using cn
                cn = New Data.OleDb.OleDbConnection(conString)
                cn.Open()
                cmd.Connection = cn
                cmd.CommandText = "SELECT Nr, GoogleCalEmail FROM Mitarb WHERE GoogleCalEmail = @Email"
                ' A Nothing email is sent as an empty string, so it only matches employees whose
                ' stored address is an empty string.
                cmd.Parameters.AddWithValue("@Email", If(Email, ""))
                da.SelectCommand = cmd
                da.Fill(ds)
                cn.Close()
            End Using

            If ds.Tables(0).Rows.Count > 0 Then
                ' Rows with a null Nr are skipped, and the first row that has a value ends the
                ' search.
                For Each Zeile As DataRow In ds.Tables(0).Rows
                    If IsDBNull(Zeile.Item("Nr")) = False Then
                        Dim MitNr As Long = 0
                        ' When TryParse fails, it sets MitNr to 0, and that 0 is what the method
                        ' returns.
                        Long.TryParse(Zeile.Item("Nr").ToString, MitNr)
                        Return MitNr
                    End If

                Next
            Else
                Return 0
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return 0
        End Try
        ' Reached when every matching row has a null Nr.
        Return 0
    End Function

#End Region

End Class
