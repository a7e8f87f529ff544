' Holds OAuth token data and hands it to the Google auth library through an IDataStore.
' SavedDataStore keeps a single StoredResponse in memory. GetAsync returns it converted to
' whatever type the library asks for. StoreAsync replaces it with the converted value the library
' writes back, so a token saved during the run stays in this instance. Keys are ignored, and
' delete and clear do nothing.
Namespace GoogleOauthAPI

    Public Class StoredResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Long?
        Public Property refresh_token As String
        Public Property Issued As String

        ''' <summary>
        ''' Used when only a refresh token is known; the access token and the expiry stay Nothing.
        ''' </summary>
        Public Sub New(pRefreshToken As String)
            Me.refresh_token = pRefreshToken
            Me.Issued = System.DateTime.MinValue.ToString
        End Sub

        Public Sub New()
            Me.Issued = System.DateTime.MinValue.ToString
        End Sub

    End Class

    ''' <summary>
    ''' Hands the auth library the employee's stored token, so that AuthorizeAsync loads it as the
    ''' user's TokenResponse instead of asking for a sign-in.
    ''' </summary>
    Public Class SavedDataStore
        Implements Google.Apis.Util.Store.IDataStore

        Private _storedResponse As StoredResponse

        Public Sub New(pStoredResponse As StoredResponse)
            _storedResponse = pStoredResponse
        End Sub

        Public Function StoreAsync(Of T)(key As String, value As T) As Task Implements Google.Apis.Util.Store.IDataStore.StoreAsync
            ' The key is ignored, so each write overwrites the one stored response.
            _storedResponse = ConvertTo(Of StoredResponse)(value)
            Return Task.CompletedTask
        End Function

        Public Function DeleteAsync(Of T)(key As String) As Task Implements Google.Apis.Util.Store.IDataStore.DeleteAsync
            Return Task.CompletedTask
        End Function

        Public Function GetAsync(Of T)(key As String) As Task(Of T) Implements Google.Apis.Util.Store.IDataStore.GetAsync
            ' Every key reads the same response; properties of T with no matching name keep their
            ' defaults.
            Return Task.FromResult(ConvertTo(Of T)(_storedResponse))
        End Function

        Public Function ClearAsync() As Task Implements Google.Apis.Util.Store.IDataStore.ClearAsync
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Copies by property name through a JSON round trip: serialize the value, then deserialize
        ''' the text as T.
        ''' </summary>
        Private Shared Function ConvertTo(Of T)(value As Object) As T
            Dim serializer = Google.Apis.Json.NewtonsoftJsonSerializer.Instance
            Return serializer.Deserialize(Of T)(serializer.Serialize(value))
        End Function

    End Class

End Namespace

Public Class Token
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As String
    Public Property refresh_token As String
    Public Property Issued As String
End Class
