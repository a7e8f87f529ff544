Option Explicit On
Imports System.IO
Imports System.Threading
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports Google.Apis.Auth.OAuth2
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Net.Mail ' damit ist MailMessage gemeint
Imports Google.Apis.Auth.OAuth2.Responses ' damit ist TokenResponse gemeint
Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    Private Function ConvertByDayToDayOfWeekMask(ByVal ByDay() As String, Optional ByVal WithInstance As Boolean = False) As Integer
        ' alles eingabewerte aufspalten. der wert kann sein: TH, -1TH, 2TU
        'TH=Donnerstag ; -1SA=letzter Samstag ; 2TU=zweiter Dienstag
        'könnte auch mehrfach angegeben sein. groß Handhabt der anbieter: letzter Dienstag oder erster Donnerstag
        'Rückgabewert ist ein Integer was je nach wochentag hochgezählt wird unabhängig von -1 oder 2 ..., nur wochentage ohne instance
        Dim Weekday As Integer = 0 ' Sonntag
        Dim DayName As String = String.Empty
        ' A Nothing array returns 0, the same result as an array in which no entry matches a day
        ' code.
        If ByDay Is Nothing Then
            Return Weekday
        End If
        For tmp As Integer = 0 To ByDay.Length - 1
            If WithInstance = True Then
                DayName = ByDay(tmp).ToString
                ' Strips every digit and every minus sign so that only the day code is left,
                ' turning "-1SA" into "SA" and "2TU" into "TU".
                DayName = DayName.Replace("1", "")
                DayName = DayName.Replace("2", "")
                DayName = DayName.Replace("3", "")
                DayName = DayName.Replace("4", "")
                DayName = DayName.Replace("5", "")
                DayName = DayName.Replace("6", "")
                DayName = DayName.Replace("7", "")
                DayName = DayName.Replace("8", "")
                DayName = DayName.Replace("9", "")
                DayName = DayName.Replace("0", "")
                DayName = DayName.Replace("-", "")
            Else
                ' Without WithInstance the entry is compared as it stands, so a prefixed value
                ' such as "2TU" falls into Case Else and adds nothing.
                DayName = ByDay(tmp).ToString
            End If
            Select Case DayName
                Case "MO"
                    ' Builds a weekday bitmask by adding one bit per entry, SU=1, MO=2, TU=4,
                    ' WE=8, TH=16, FR=32, SA=64. For example {"TH","-1SA"} with WithInstance gives
                    ' 16+64=80, but without WithInstance it gives only 16. The bits are added
                    ' rather than ORed, so a day listed twice adds its value twice.
                    Weekday = Weekday + 2
                Case "TU"
                    Weekday = Weekday + 4
                Case "WE"
                    Weekday = Weekday + 8
                Case "TH"
                    Weekday = Weekday + 16
                Case "FR"
                    Weekday = Weekday + 32
                Case "SA"
                    Weekday = Weekday + 64
                Case "SU"
                    Weekday = Weekday + 1
                Case Else

            End Select
        Next
        Return Weekday
    End Function
    ''' <summary>
    ''' Finds the first list entry that starts with "RRULE", splits it at ";" and returns the index
    ''' of the first part that starts with Key. For example, "RRULE:FREQ=WEEKLY;BYDAY=TH" with Key
    ''' "BYDAY" returns 1. The returned index is meant to be passed to Recurrence_GetValue.
    ''' </summary>
    Private Function Recurrence_HasValue(Arr As List(Of String), Key As String) As Integer
        ' Angabe als Liste von String (entstanden durch Split bei ";")
        'prüfen ob "Arr" den "Key" enthält.
        '-1= kein Vorkommen
        '>-1= Eintrag vorhanden. Rückgabewert ist Index
        '"Key" max-Länge = 7 = "UNTIL="
        'BYDAY=TH,-1SA?
        'Da Key auch noch weitere Zeichen enthält muss hier bis zum "=" gesucht werden und der Anfang von "Arr" mit Key also StartsWith geprüft werden
        Try
            Dim SplitChars() As String = {";"}
            ' If no entry starts with "RRULE", Find returns Nothing and ToString throws. The Catch
            ' turns that into -1, the same result as a missing key.
            Dim tmpArray() As String = Arr.Find(Function(line) line.StartsWith("RRULE")).ToString.Split(SplitChars, StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To tmpArray.Length - 1
                If tmpArray(i).ToString.StartsWith(Key) Then
                    Return i
                End If
            Next
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Repeats the split done in Recurrence_HasValue, so an index from that function points to the
    ''' same part here. It returns the text after the first "=", so "BYDAY=TH,-1SA" gives "TH,-1SA".
    ''' There is no Try, so a missing RRULE entry or an index out of range throws to the caller.
    ''' </summary>
    Private Function Recurrence_GetValue(Arr As List(Of String), index As Integer) As String
        ' Angabe als Liste von String (entstanden durch Split bei ";") und index des Key der gewünscht wird
        Dim SplitChars() As String = {";"}
        Dim tmpArray() As String = Arr.Find(Function(line) line.StartsWith("RRULE")).ToString.Split(SplitChars, StringSplitOptions.RemoveEmptyEntries)
        ' A part without "=" gives IndexOf -1, then +1 gives 0, so the whole part is returned
        ' unchanged.
        Return tmpArray(index).ToString.Substring(tmpArray(index).ToString.IndexOf("=") + 1)
    End Function
    ''' <summary>
    ''' Goes two directory levels above the startup path and appends "\Temp". A startup path
    ''' C:\A\B\C gives C:\A\Temp. If a parent is missing, for example near a drive root, the
    ''' exception yields "".
    ''' </summary>
    Private Function getTempDirectory() As String ' G:\Testordner\Temp\Handwerk den 2x parent hoch 
        Dim retval As String
        Try
            Dim di = New DirectoryInfo(Application.StartupPath)
            Dim parent = New DirectoryInfo(di.Parent.FullName)
            Dim grandparent = New DirectoryInfo(parent.Parent.FullName)
            retval = grandparent.ToString + "\Temp"
        Catch ex As Exception
            retval = ""
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Returns the directory one level above the startup path, or "" if it has no parent.
    ''' </summary>
    Private Function getHandwerkDirectory() As String ' G:\Testordner\Handwerk bis parent
        Dim retval As String
        Try
            Dim di = New DirectoryInfo(Application.StartupPath)
            Dim parent = New DirectoryInfo(di.Parent.FullName)
            retval = parent.ToString
        Catch ex As Exception
            retval = ""
        End Try
        Return retval
    End Function
    Private Sub ExitTimer_Tick(sender As Object, e As EventArgs) Handles ExitTimer.Tick
        ' The timer is stopped before Close so that Tick cannot fire again while the form is
        ' closing.
        ExitTimer.Stop()
        Me.Close()
    End Sub
    ''' <summary>
    ''' First checks with a parameterized SELECT that an employee row with number MitNr exists. Only
    ''' then does it write the token with an UPDATE on the same open connection. It returns True
    ''' only after the UPDATE runs. A missing row returns False without any message, while errors
    ''' are shown and logged.
    ''' </summary>
    Private Function SetRefreshToken_MySQL(MitNr As Integer, _RefreshToken As String) As Boolean
        Dim con As MySqlConnection = Nothing
        Try
            Dim ds As New DataSet
            'Cal_ID : Konto für kalender raussuchen
            Dim MysqlConString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            con = New MySqlConnection(MysqlConString)
            con.Open()

            Dim SelectCommandSQLConnection As New MySqlCommand
            Dim myDataAdapter As New MySqlDataAdapter

            SelectCommandSQLConnection.Connection = con
            SelectCommandSQLConnection.CommandText = "Select Nr,GoogleCalReToken From mitarb where Nr = @MitNr"

            myDataAdapter.SelectCommand = SelectCommandSQLConnection
            myDataAdapter.SelectCommand.Parameters.Add("@MitNr", MySqlDbType.Int32).Value = MitNr
            myDataAdapter.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then

                ' Msg is a shared status text that is overwritten again after the update succeeds.
                Msg = "Speichere Token für Mitarbeiter: " & MitNr

                Dim cmdToken As New MySqlCommand
                cmdToken.Connection = con
                cmdToken.CommandText = "UPDATE mitarb SET GoogleCalReToken = @GoogleCalReToken WHERE Nr = @MitNr"
                cmdToken.Parameters.AddWithValue("@GoogleCalReToken", _RefreshToken)
                cmdToken.Parameters.AddWithValue("@MitNr", MitNr)
                Try
                    cmdToken.ExecuteNonQuery()
                    con.Close()
                    Msg = "Token für Mitarbeiter: " & MitNr & " erfolgreich gespeichert"
                    Return True
                Catch ex As Exception
                    con.Close()
                    MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
                    WriteErrorLog(ex.Message & "_" & ex.StackTrace)
                    Return False
                End Try
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Syncs every employee whose GoogleCalReToken is set, and both NULL and empty tokens are
    ''' excluded. For each row it fills the shared fields RefreshToken, Cal_ID and MitNr, which
    ''' GetGredentials and the sync methods read. The calendar is then synced in a fixed order: read
    ''' events, add, delete, and delete orphans.
    ''' </summary>
    Private Sub GetRefreshToken_MySQL()
        Dim con As MySqlConnection = Nothing
        Try
            Dim ds As New DataSet
            'Cal_ID : Konto für kalender raussuchen
            Dim MysqlConString As String = "server=" & MySqlServer & ";uid=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySqlAdressen & ";Persist Security Info=True;Connect Timeout=120;Default Command Timeout=120;Use Compression = True;"
            con = New MySqlConnection(MysqlConString)
            con.Open()

            Dim SelectCommandSQLConnection As New MySqlCommand
            Dim myDataAdapter As New MySqlDataAdapter

            SelectCommandSQLConnection.Connection = con
            ' Select * is needed because GoogleCalEmail is read from the row as well as the token.
            SelectCommandSQLConnection.CommandText = "Select * From Mitarb where not GoogleCalReToken is Null and GoogleCalReToken <> ''"

            myDataAdapter.SelectCommand = SelectCommandSQLConnection
            myDataAdapter.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                For Each MitRow As DataRow In ds.Tables(0).Rows
                    'Mitarbeiter durchlaufen und alle Kalender Events eintragen
                    RefreshToken = MitRow.Item("GoogleCalReToken").ToString()
                    Cal_ID = MitRow.Item("GoogleCalEmail").ToString()
                    MitNr = CInt(MitRow.Item("Nr"))
                    scopes.Add(CalendarService.Scope.Calendar)
                    ' Cleared before each employee so that a credential from the previous employee
                    ' is not reused. If GetGredentials leaves it Nothing, this employee is
                    ' skipped.
                    OAUth2Credential = Nothing
                    'skipGoogleAccount = True : wird gesetzt wenn der token abgelaufen ist (zum abmelden)
                    GetGredentials().Wait()
                    If OAUth2Credential IsNot Nothing Then
                        ' The same sync timestamp is passed to all four steps for this employee.
                        ' The deletion timestamp lies one day before it.
                        Dim CalenderLastSyncTimestamp = Now()
                        Dim CalenderLastDelTimestamp = (Now.AddDays(-1))
                        Msg = "Mitarbeiter: " & MitNr & " mit dem Konto: " & Cal_ID & " wird synchronisiert"
                        GetEvents_MySql(MitNr, Cal_ID, CalenderLastSyncTimestamp, CalenderLastDelTimestamp)
                        ' wenn der token wegen dem passwortwechsel abgelaufen ist, dann gibt es kein cal_id. 
                        If skipGoogleAccount = False Then
                            AddEventFromPN_Calendar_MySql(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                        End If
                        If skipGoogleAccount = False Then
                            DeleteEventFromPN_Calendar_MySql(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                        End If
                        If skipGoogleAccount = False Then
                            DeleteLonleyPN_Calendar_MySQL(MitNr, Cal_ID, CalenderLastSyncTimestamp)
                        End If

                    End If
                Next
            End If
            con.Close()
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the SELECT by joining Field, Table and Filter as plain text, so the caller must pass
    ''' valid SQL pieces, for example Filter "feld = 'X'". Returns the Field value of the first row,
    ''' or "" when there are no rows or an error occurs.
    ''' </summary>
    Private Function GetValueFromTable_MySQL(Table As String, Field As String, Filter As String, MySQL_DB As String) As String
        Try
            ' Unlike the connection strings above, this one uses "user=" and the database named by
            ' MySQL_DB.
            Dim MysqlConString As String = "server=" & MySqlServer & ";user=" & MySqlUser & ";pwd=" & MySqlPW & ";database=" & MySQL_DB & ";"
            Dim MySQLConn As New MySqlConnection(MysqlConString)
            Dim Table_DT As New DataTable
            Dim MySelectQuery As String = "SELECT " & Field & " FROM " & Table & " WHERE " & Filter

            ' The Using blocks dispose the connection and command even when the inner Catch
            ' returns early.
            Using MySQLConn
                Using MySQLCmd As New MySqlCommand(MySelectQuery, MySQLConn)
                    Try
                        MySQLConn.Open()
                        Dim MySQL_DA As New MySqlDataAdapter(MySQLCmd)
                        MySQL_DA.Fill(Table_DT)
                        MySQL_DA.Dispose()
                        MySQLConn.Close()
                        MySQLConn.Dispose()
                    Catch ex As Exception
                        WriteErrorLog(ex.Message & " " & ex.StackTrace)
                        Return ""
                    End Try
                End Using
            End Using
            If Table_DT.Rows.Count > 0 Then
                For Each row As DataRow In Table_DT.Rows
                    ' Backticks are removed because the DataTable column is named without them, so
                    ' "`Wert`" is read as column Wert.
                    Dim _Field As String = Field.Replace("`", "")
                    ' Returns on the first row, so any further rows are ignored.
                    Return row(_Field).ToString

                Next
            Else
                Return ""
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Return ""
        End Try
        Return Nothing
    End Function


End Class
