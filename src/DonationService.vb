Imports System.Text
Imports System.Security.Cryptography

Public Class DonationService

    ' Dein Geheimschlüssel für die Keygen-Logik.
    ' WICHTIG: Dieser muss identisch zu dem sein, der im Keygen verwendet wird!
    Private Const SecretSalt As String = "YOUR_SECRET_SALT"

    ''' <summary>
    ''' Generiert einen gültigen Schlüssel für ein gegebenes Rufzeichen.
    ''' Diese Methode ist identisch zu der Logik, die du in deinem Keygen-Tool verwendest.
    ''' </summary>
    ''' <param name="callsign">Das Rufzeichen des Spenders.</param>
    ''' <param name="appName">Name der Applikation</param>
    ''' <returns>Der berechnete Schlüssel als String.</returns>
    Public Function GenerateKey(callsign As String, appName As String) As String
        ' The callsign is upper-cased with the current culture, so case differences give the same
        ' key; a null callsign throws.
        Dim data As String = $"{callsign.ToUpper()}|{appName}|{SecretSalt}"
        Using sha As SHA256 = SHA256.Create()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(data)
            Dim hash As Byte() = sha.ComputeHash(bytes)
            ' The key is the first 8 hex digits, that is, the first 4 bytes of the hash.
            Return BitConverter.ToString(hash).Replace("-", "").Substring(0, 8).ToUpper()
        End Using
    End Function

    ''' <summary>
    ''' Validiert einen eingegebenen Schlüssel für ein Rufzeichen.
    ''' </summary>
    ''' <param name="callsign">Das Rufzeichen des Spenders.</param>
    ''' <param name="key">Der vom Benutzer eingegebene Schlüssel.</param>
    ''' <returns>True, wenn der Schlüssel gültig ist, sonst False.</returns>
    Public Function ValidateKey(callsign As String, key As String, appName As String) As Boolean
        Dim expectedKey As String = GenerateKey(callsign, appName)
        ' The comparison is ordinal and case-sensitive, and the expected key is upper-case, so the
        ' entered key must match exactly.
        Return expectedKey = key
    End Function

End Class
