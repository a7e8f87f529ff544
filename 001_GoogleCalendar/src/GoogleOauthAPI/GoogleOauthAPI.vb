Namespace GoogleOauthAPI

    ''' <summary>
    ''' Field names follow the JSON token keys; Issued defaults to DateTime.MinValue as text.
    ''' </summary>
    Public Class StoredResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Long?
        Public Property refresh_token As String
        Public Property Issued As String

        Public Sub New(pRefreshToken As String)
            Me.refresh_token = pRefreshToken
            Me.Issued = System.DateTime.MinValue.ToString
        End Sub

        Public Sub New()
            Me.Issued = System.DateTime.MinValue.ToString
        End Sub

    End Class

End Namespace

Public Class Token
    Public Property access_token As String
    Public Property token_type As String
    ''' <summary>
    ''' Unlike StoredResponse, expires_in here is a string.
    ''' </summary>
    Public Property expires_in As String
    Public Property refresh_token As String
    Public Property Issued As String
End Class
