Imports System.IO

''' <summary>
''' Manages profile directories in AppData
''' Each profile is a folder containing config.ini, audio files, etc.
''' </summary>
Public Class ProfileManager
    ''' <summary>
    ''' Base path for all profiles
    ''' </summary>
    Private ReadOnly _basePath As String

    Public Sub New()
        ' Program.GetProfilesRootDirectory builds the same path; both must stay in step or
        ' profiles will not be found.
        _basePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FlexVoiceKeyer", "Profiles")
        EnsureBasePathExists()
    End Sub

    ''' <summary>
    ''' Ensure the base profiles directory exists
    ''' </summary>
    Private Sub EnsureBasePathExists()
        If Not Directory.Exists(_basePath) Then
            Directory.CreateDirectory(_basePath)
        End If
    End Sub

    ''' <summary>
    ''' Get the base path for all profiles
    ''' </summary>
    Public Function GetBasePath() As String
        Return _basePath
    End Function

    ''' <summary>
    ''' Get full path to a specific profile
    ''' </summary>
    Public Function GetProfilePath(profileName As String) As String
        ' The name is combined as given and is not sanitized here.
        Return Path.Combine(_basePath, profileName)
    End Function

    ''' <summary>
    ''' Get list of available profile names (directories)
    ''' </summary>
    Public Function GetProfiles() As List(Of String)
        EnsureBasePathExists()
        ' Re-checks the folder so a root deleted while running gives an empty list, not an
        ' exception. Returns folder names only, sorted.
        Return Directory.GetDirectories(_basePath) _
                        .Select(Function(d) Path.GetFileName(d)) _
                        .OrderBy(Function(n) n) _
                        .ToList()
    End Function

    ''' <summary>
    ''' Check if a profile exists
    ''' </summary>
    Public Function ProfileExists(profileName As String) As Boolean
        ' Blank names are rejected before Path.Combine, which would otherwise return the base path
        ' itself.
        If String.IsNullOrWhiteSpace(profileName) Then Return False
        Dim profilePath As String = GetProfilePath(profileName)
        Return Directory.Exists(profilePath)
    End Function

    ''' <summary>
    ''' Create a new profile directory with default config.ini
    ''' </summary>
    Public Function CreateProfile(profileName As String) As Boolean
        ' The blank check runs before sanitizing, so a name made only of invalid characters still
        ' passes, e.g. "<>" becomes "__".
        If String.IsNullOrWhiteSpace(profileName) Then Return False

        ' Sanitize profile name
        profileName = SanitizeName(profileName)

        Dim profilePath As String = GetProfilePath(profileName)
        ' An existing profile is never overwritten. Distinct inputs can sanitize to the same name
        ' and then hit this check.
        If Directory.Exists(profilePath) Then Return False

        Directory.CreateDirectory(profilePath)

        ' Create default config.ini
        Dim settingsPath As String = Path.Combine(profilePath, "config.ini")
        If Not File.Exists(settingsPath) Then
            ' Writes the empty sections General, Radio and Audio.
            File.WriteAllText(settingsPath, "[General]" & Environment.NewLine _
                              & "[Radio]" & Environment.NewLine _
                              & "[Audio]" & Environment.NewLine)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Delete a profile directory completely
    ''' </summary>
    Public Function DeleteProfile(profileName As String) As Boolean
        If String.IsNullOrWhiteSpace(profileName) Then Return False

        Dim profilePath As String = GetProfilePath(profileName)
        If Not Directory.Exists(profilePath) Then Return False

        ' Recursive delete, so recorded audio in the profile is removed as well.
        Directory.Delete(profilePath, True)
        Return True
    End Function

    ''' <summary>
    ''' Clone a profile to a new name
    ''' </summary>
    Public Function CloneProfile(sourceProfile As String, newProfileName As String) As Boolean
        ' The source name is not sanitized and must match an existing folder exactly.
        If Not ProfileExists(sourceProfile) Then Return False
        If String.IsNullOrWhiteSpace(newProfileName) Then Return False

        ' Sanitize profile name
        newProfileName = SanitizeName(newProfileName)

        Dim sourcePath As String = GetProfilePath(sourceProfile)
        Dim targetPath As String = GetProfilePath(newProfileName)

        ' Refuses to clone onto an existing profile, so File.Copy's overwrite never touches
        ' another profile.
        If Directory.Exists(targetPath) Then Return False

        ' Copy directory recursively
        CopyDirectory(sourcePath, targetPath)
        Return True
    End Function

    ''' <summary>
    ''' Sanitize profile name to be filesystem-safe
    ''' </summary>
    Friend Shared Function SanitizeName(name As String) As String
        ' Remove invalid filename characters
        name = name.Trim()
        ' Path separators are among these characters, so a name stays one folder level: "a/b:c"
        ' becomes "a_b_c".
        Dim invalidChars = Path.GetInvalidFileNameChars()
        For Each c In invalidChars
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    ''' <summary>
    ''' Recursively copy a directory
    ''' </summary>
    Private Sub CopyDirectory(sourceDir As String, targetDir As String)
        ' Also succeeds when the folder already exists.
        Directory.CreateDirectory(targetDir)

        ' Copy all files
        For Each sourceFile In Directory.GetFiles(sourceDir)
            Dim targetFile = Path.Combine(targetDir, Path.GetFileName(sourceFile))
            File.Copy(sourceFile, targetFile, True)
        Next

        ' Copy all subdirectories
        For Each dir As String In Directory.GetDirectories(sourceDir)
            Dim targetSubDir = Path.Combine(targetDir, Path.GetFileName(dir))
            ' Recursion depth follows the folder nesting of the source profile.
            CopyDirectory(dir, targetSubDir)
        Next
    End Sub
End Class
