Imports System.Diagnostics
Imports System.Threading

''' <summary>Job 2: token mode saves the refresh token of a finished Google sign-in.</summary>
Public Class TokenTests

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Job2_token_mode_saves_the_refresh_token_in_mitarb(part As Integer)
        Using host As New Host()
            host.AddEmployee(7, "alice@example.com")
            ' SignIn returns the refresh token printed by the sign-in helper; it is expected to be
            ' stored in mitarb for employee 7.
            Dim refresh = SignIn(host, part, "7")
            Assert.StartsWith("1//", refresh)
            Assert.Equal(refresh, CStr(host.Execute("SELECT GoogleCalReToken FROM mitarb WHERE Nr = 7")))
        End Using
    End Sub

    <Fact>
    Public Sub Employee_number_not_in_mitarb_saves_nothing()
        Using host As New Host()
            host.AddEmployee(7, "alice@example.com")
            ' Employee 99 has no mitarb row, so the sign-in completes but no token may be stored
            ' for anyone.
            SignIn(host, 1, "99")
            Assert.Equal(0L, CLng(host.Execute("SELECT COUNT(*) FROM mitarb WHERE GoogleCalReToken IS NOT NULL")))
        End Using
    End Sub

    ''' <summary>Starts token mode, finishes the sign-in with the stand-in and waits until the program has taken the token file.</summary>
    Private Shared Function SignIn(host As Host, part As Integer, mitNr As String) As String
        ' Token mode gets the employee number and the account as extra arguments.
        Dim program = host.Start(part, mitNr, "alice@example.com")
        Try
            Dim authFolder = Path.Combine(host.Home, ".config", "Google.Apis.Auth")
            Dim tokenFile = Path.Combine(authFolder, "Google.Apis.Auth.OAuth2.Responses.TokenResponse-alice@example.com")
            ' The program writes google-signin-url.txt under HOME when it opens the sign-in page;
            ' up to 60 seconds are allowed.
            Assert.True(SpinWait.SpinUntil(Function() File.Exists(Path.Combine(host.Home, "google-signin-url.txt")), 60000), "no sign-in page opened")
            Thread.Sleep(1000)
            Dim info As New ProcessStartInfo(Path.Combine(Host.Root, "stubs", "google-signin"), "alice@example.com") With {.RedirectStandardOutput = True}
            ' With HOME set and XDG_CONFIG_HOME removed, the helper works from the same home
            ' folder that authFolder is built on.
            info.Environment("HOME") = host.Home
            info.Environment.Remove("XDG_CONFIG_HOME")
            Dim signInProcess = Process.Start(info)
            Dim refresh = signInProcess.StandardOutput.ReadToEnd().Trim()
            signInProcess.WaitForExit()
            ' The token file vanishing within 30 seconds shows the program has read and removed
            ' it.
            Assert.True(SpinWait.SpinUntil(Function() Not File.Exists(tokenFile), 30000), "token file not taken")
            Return refresh
        Finally
            ' Killed in Finally so a failed assert cannot leave the process running.
            program.Kill(True)
        End Try
    End Function

End Class
