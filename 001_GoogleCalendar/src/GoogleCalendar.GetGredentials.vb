Imports System.IO
Imports System.Threading
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Services
Imports Newtonsoft.Json

Partial Public Class GoogleCalendar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With no refresh token, this either moves a token file left by an earlier sign-in into the
    ''' database and returns without creating a service, or starts an interactive sign-in.
    ''' </summary>
    Private Async Function GetGredentials() As Task
        Try
            If Me.RefreshToken = "" Then

                If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth") Then
                    Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth")

                    ' Raises WatcherOnCreated once the sign-in below writes the token file for
                    ' this Cal_ID.
                    Dim watcher As New FileSystemWatcher
                    watcher.Path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth"
                    watcher.NotifyFilter = (IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess)

                    ' The filter is an exact file name, so only this calendar's token file
                    ' triggers the handler.
                    watcher.Filter = "Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Me.Cal_ID
                    AddHandler watcher.Created, AddressOf WatcherOnCreated
                    watcher.EnableRaisingEvents = True

                Else
                    Dim r_directory = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google.Apis.Auth")
                    Dim r_filenames = New FileInfo(r_directory.FullName & "\Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Me.Cal_ID)

                    If Not r_filenames.Exists Then

                        Dim watcher As New FileSystemWatcher
                        watcher.Path = r_directory.FullName
                        watcher.NotifyFilter = (IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess)

                        watcher.Filter = "Google.Apis.Auth.OAuth2.Responses.TokenResponse-" & Me.Cal_ID
                        AddHandler watcher.Created, AddressOf WatcherOnCreated
                        watcher.EnableRaisingEvents = True
                    Else
                        Dim reader As TextReader = New StreamReader(r_filenames.FullName)
                        Dim reader2 As JsonTextReader = New JsonTextReader(reader)
                        ' The token is read from the whole file text; only its refresh_token field
                        ' is used.
                        Dim tok As Token = JsonConvert.DeserializeObject(Of Token)(reader.ReadToEnd())

                        If Me.AccessDB Then SetRefreshToken_Access(MitNr, tok.refresh_token)
                        If Me.MySqlDB Then SetRefreshToken_MySQL(MitNr, tok.refresh_token)

                        ' The reader is closed first because the file cannot be deleted while it
                        ' is still open.
                        reader.Close()
                        r_filenames.Delete()

                        ' Returns before the sign-in and before Me.service is set; the saved token
                        ' is used on a later call.
                        Exit Function
                    End If

                End If

                ' With Nothing as the data store, the library saves the token under
                ' AppData\Google.Apis.Auth as TokenResponse-<user>, which is the file the watchers
                ' look for.
                Me.OAUth2Credential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(New ClientSecrets With {.ClientId = "YOUR_CLIENT_ID.apps.googleusercontent.com", .ClientSecret = "YOUR_CLIENT_SECRET"}, {CalendarService.Scope.Calendar}, Me.Cal_ID, CancellationToken.None, Nothing)
            Else
                Me.Msg = "Authentifizierung für " & Me.Cal_ID & " wird initialisiert ..."
                ' Only the refresh token is known here.
                Dim savedResponse As New GoogleOauthAPI.StoredResponse(Me.RefreshToken)

                Me.OAUth2Credential = Await GoogleWebAuthorizationBroker.AuthorizeAsync(New ClientSecrets With {.ClientId = "YOUR_CLIENT_ID.apps.googleusercontent.com", .ClientSecret = "YOUR_CLIENT_SECRET"}, {CalendarService.Scope.Calendar}, Me.Cal_ID, CancellationToken.None, New GoogleOauthAPI.SavedDataStore(savedResponse))
                Me.Msg = ""

            End If

            ' Me.service is only replaced when a credential with a token came back; otherwise it
            ' keeps its earlier value.
            If Me.OAUth2Credential IsNot Nothing Then
                If Me.OAUth2Credential.Token IsNot Nothing Then
                    Dim initializer As New BaseClientService.Initializer
                    initializer.HttpClientInitializer = Me.OAUth2Credential
                    initializer.ApplicationName = "VB.NET Calendar"
                    Me.service = New CalendarService(initializer)
                End If
            End If

        Catch ex As Exception
            ' Errors are shown and logged but not rethrown, so a caller sees failure only as an
            ' unset service.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            Me.WriteErrorLog(ex.Message & "_" & ex.StackTrace)
        End Try

    End Function

End Class
