' Stand-in for the sign-in service's client library. It signs anybody in without a network and
' issues the tokens itself: a refresh token carries its own signature, so a token that this
' stand-in did not issue (or one altered since) is refused, as the real service refuses a revoked one.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Public Class Auth0User
    Public Property IdToken As String
    Public Property RefreshToken As String
End Class

Public Class Auth0Client
    Private Shared ReadOnly SigningKey As Byte() = Encoding.UTF8.GetBytes("sign-in stand-in")
    Private ReadOnly _clientId As String

    Public Sub New(domain As String, clientId As String, width As Integer, height As Integer, showRememberMe As Boolean, timeoutSeconds As Integer)
        _clientId = clientId
    End Sub

    Public Function LoginAsync(owner As IWin32Window, connection As String, scope As String, device As String) As Task(Of Auth0User)
        Dim user = Environment.UserName
        Dim refresh As String = Nothing
        If scope.Contains("offline_access") Then refresh = Sign(user & ":" & Guid.NewGuid().ToString("N"))
        Console.Error.WriteLine("sign-in: interactive login of " & user)
        Return Task.FromResult(New Auth0User With {.IdToken = IdTokenFor(user), .RefreshToken = refresh})
    End Function

    Public Function GetDelegationToken(clientId As String, payload As Dictionary(Of String, String)) As Task(Of JObject)
        Dim refresh As String = Nothing
        payload.TryGetValue("refresh_token", refresh)
        Dim dot = If(refresh, "").LastIndexOf("."c)
        If clientId <> _clientId OrElse dot < 0 OrElse Sign(refresh.Substring(0, dot)) <> refresh Then
            Throw New UnauthorizedAccessException("invalid_grant: unknown or revoked refresh token")
        End If
        Dim user = refresh.Substring(0, refresh.IndexOf(":"c))
        Console.Error.WriteLine("sign-in: refresh token accepted for " & user)
        Return Task.FromResult(New JObject(New JProperty("id_token", IdTokenFor(user))))
    End Function

    Private Shared Function Sign(body As String) As String
        Using hmac As New HMACSHA256(SigningKey)
            Return body & "." & Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(body)))
        End Using
    End Function

    Private Shared Function IdTokenFor(user As String) As String
        Return Sign(user & ":" & DateTime.UtcNow.ToString("o"))
    End Function
End Class
