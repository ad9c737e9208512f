' Wraps an Auth0 client to obtain an ID token (JWT), either through an interactive login window or
' by exchanging a refresh token with GetDelegationToken. The refresh token is loaded from
' SecureTokenStorage at construction, then replaced and saved after each successful interactive
' login. _jwt holds the latest ID token. TryRefreshLoginAsync turns any error into False, while
' GetFreshJwtAsync lets exceptions propagate.
Imports Auth0.Windows
Imports Newtonsoft.Json.Linq

Public Class Auth0Service
    Private Const Domain As String = "YOUR_AUTH0_DOMAIN"
    Private Const ClientId As String = "YOUR_AUTH0_CLIENT_ID"

    Private _auth0Client As Auth0Client
    Private _jwt As String
    Private _refreshToken As String

    Sub New()
        ' Initialize the Auth0 client with Domain and ClientID
        _auth0Client = New Auth0Client(Domain, ClientId, 800, 600, True, 100)
        ' Loading here lets TryRefreshLoginAsync succeed before any interactive login in this run.
        _refreshToken = SecureTokenStorage.LoadToken()
    End Sub

    Public Async Function LoginAsync(ownerHandle As IntPtr) As Task(Of Boolean)
        Dim scopes As String = "openid offline_access profile"

        ' Start interactive login and get the tokens
        Dim user = Await _auth0Client.LoginAsync(New WindowWrapper(ownerHandle), "", scopes, "WinFormsClient")

        If user IsNot Nothing Then
            _jwt = user.IdToken
            _refreshToken = user.RefreshToken

            SecureTokenStorage.SaveToken(_refreshToken)

            Return Not String.IsNullOrEmpty(_jwt)
        End If

        Return False
    End Function

    Public Async Function TryRefreshLoginAsync() As Task(Of Boolean)
        If String.IsNullOrEmpty(_refreshToken) Then Return False

        Try
            Dim payload As New Dictionary(Of String, String) From {
                {"scope", "openid profile"},
                {"refresh_token", _refreshToken}
            }

            Dim response As JObject = Await _auth0Client.GetDelegationToken(ClientId, payload)

            If response Is Nothing Then Return False

            _jwt = response("id_token").ToString()

            Return Not String.IsNullOrEmpty(_jwt)
        Catch
            ' Any failure, including a response without id_token, removes the persisted token.
            SecureTokenStorage.DeleteToken()
            Return False
        End Try
    End Function

    Public Async Function GetFreshJwtAsync() As Task(Of String)
        ' If no refresh token, maybe interactive login is needed.
        If String.IsNullOrEmpty(_refreshToken) Then
            ' Returns whatever token is cached, which is Nothing if no login has succeeded.
            Return _jwt
        End If

        Dim payload As New Dictionary(Of String, String)() From {
            {"scope", "openid profile"},
            {"refresh_token", _refreshToken}
        }

        Dim response As JObject = Await _auth0Client.GetDelegationToken(ClientId, payload)

        If response Is Nothing Then Return Nothing

        _jwt = response("id_token").ToString()

        Return _jwt
    End Function

End Class
