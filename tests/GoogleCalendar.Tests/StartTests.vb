''' <summary>Job 1: the window starts, reads hw2000.ini and closes by itself.</summary>
Public Class StartTests

    ''' <summary>
    ''' Runs once per part number; employee 7 has an account but no refresh token, so the run is
    ''' expected to end on its own with the executable still in place and no Error.txt beside it.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub Sync_mode_with_no_employee_token_closes_by_itself(part As Integer)
        Using host As New Host()
            host.AddEmployee(7, "alice@example.com")
            host.Run(part)
            Assert.True(File.Exists(Path.Combine(host.ExeFolder(part), "GoogleCalendar.exe")))
            Assert.False(File.Exists(Path.Combine(host.ExeFolder(part), "Error.txt")))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Without_hw2000_ini_it_closes_at_once(part As Integer)
        ' Without the ini the run must leave none behind, import nothing although the calendar
        ' holds an event, and write nothing to the error log.
        Using host As New Host(withIni:=False)
            host.AddEmployee(7, "alice@example.com", "1//token")
            host.Calendar("alice@example.com") = New JArray(Host.GoogleEvent("ev1", "alice@example.com", host.Tomorrow.AddHours(10), host.Tomorrow.AddHours(11), "Termin", Date.Now))
            host.Run(part)
            Assert.False(File.Exists(host.IniPath))
            Assert.Equal(0L, CLng(host.Execute("SELECT COUNT(*) FROM kalendertermine")))
            Assert.Equal("", host.ErrorLog(part))
        End Using
    End Sub

End Class
