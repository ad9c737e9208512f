''' <summary>
''' Stores one token per Windows user in a file under local application data, encrypted with DPAPI
''' at current-user scope so only that account can decrypt it; saving, loading and deleting all use
''' the same path.
''' </summary>
Public Class SecureTokenStorage
    Private Const AppFolder As String = "FlexVoicekeyer"
    Private Const FileName As String = "refresh.dat"

    Private Shared Function GetStoragePath() As String
        Dim folder = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            AppFolder
        )

        If Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If

        Return IO.Path.Combine(folder, FileName)
    End Function

    Public Shared Sub SaveToken(token As String)
        ' Null or empty tokens are ignored, which leaves any earlier file in place.
        If String.IsNullOrEmpty(token) Then Return

        Dim plaintext = System.Text.Encoding.UTF8.GetBytes(token)
        Dim encrypted = Security.Cryptography.ProtectedData.Protect(
            plaintext,
            Nothing,
            Security.Cryptography.DataProtectionScope.CurrentUser
        )

        ' WriteAllBytes replaces the whole file, so only the latest token is kept.
        IO.File.WriteAllBytes(GetStoragePath(), encrypted)
    End Sub

    Public Shared Function LoadToken() As String
        Dim path = GetStoragePath()

        If Not IO.File.Exists(path) Then
            Return Nothing
        End If

        Try
            Dim encrypted = IO.File.ReadAllBytes(path)
            Dim plaintext = Security.Cryptography.ProtectedData.Unprotect(
                encrypted,
                Nothing,
                Security.Cryptography.DataProtectionScope.CurrentUser
            )

            Return System.Text.Encoding.UTF8.GetString(plaintext)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Sub DeleteToken()
        Dim path = GetStoragePath()
        If IO.File.Exists(path) Then
            IO.File.Delete(path)
        End If
    End Sub
End Class
