Imports System.IO

Module Program
    <STAThread()>
    Public Sub Main()
        ' Needed for Windows XP and above (see MessageBox/CommonDialog documentation)
        Application.EnableVisualStyles()
        ' Must run before any window is created.
        Application.SetCompatibleTextRenderingDefault(False)


        ' Load global config
        Dim globalConf As New GlobalConfig()

        ' Determine profiles root directory
        Dim profilesRootDirectory As String = GetProfilesRootDirectory()

        ' Ensure profiles root exists
        If Not Directory.Exists(profilesRootDirectory) Then
            Directory.CreateDirectory(profilesRootDirectory)
        End If

        ' Enumerate available profiles
        Dim availableProfiles As List(Of String) = Directory.GetDirectories(profilesRootDirectory) _
                        .Select(Function(directoryEntry) Path.GetFileName(directoryEntry)) _
                        .ToList()

        ' Determine which profile to use
        Dim selectedProfileName As String = Nothing

        ' 1. Check NextProfile (highest priority - restart request)
        Dim nextProfile As String = globalConf.GetValue("General", "NextProfile", "")
        ' Both values are read before NextProfile is cleared below.
        Dim lastProfile As String = globalConf.GetValue("General", "LastProfile", "")

        ' NextProfile is used once: it is cleared here, so the following start falls back to
        ' LastProfile.
        If Not String.IsNullOrWhiteSpace(nextProfile) Then
            selectedProfileName = nextProfile
            globalConf.SetValue("General", "LastProfile", nextProfile)
            globalConf.SetValue("General", "NextProfile", "")
        ElseIf Not String.IsNullOrWhiteSpace(lastProfile) _
               AndAlso Directory.Exists(Path.Combine(profilesRootDirectory, lastProfile)) Then
            ' 2. Use LastProfile if it exists
            selectedProfileName = lastProfile
        ElseIf availableProfiles.Count > 0 Then
            ' 3. Use first available profile
            selectedProfileName = availableProfiles(0)
        Else
            ' 4. No profiles exist - create initial one
            selectedProfileName = CreateInitialProfile(profilesRootDirectory)
            If selectedProfileName Is Nothing Then
                ' Cancelling the first-profile prompt ends the program before any form or logger
                ' is set up.
                Return ' User cancelled
            End If
        End If



        ' Build unified runtime context
        Dim appRuntime As New AppRuntime()
        appRuntime.ProfileName = selectedProfileName
        ' The name is joined to the root as stored, without sanitizing.
        appRuntime.ProfilePath = Path.Combine(profilesRootDirectory, selectedProfileName)

        ' Load debug setting
        Dim debugLog As Boolean = globalConf.GetBoolean("General", "DebugLog", False)

        ' Initialize global logger
        Logger.Initialize(globalConf.BasePath, debugLog)

        ' Load profile config
        appRuntime.Config = New IniConfig(appRuntime.ProfilePath)
        appRuntime.GlobalConf = globalConf

        ' Save LastProfile
        globalConf.SetValue("General", "LastProfile", selectedProfileName)

        ' Start application with context
        Application.Run(New Form1(appRuntime))
    End Sub

    ''' <summary>
    ''' Must match the base path in ProfileManager.
    ''' </summary>
    Private Function GetProfilesRootDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FlexVoiceKeyer",
                            "Profiles")
    End Function


    ''' <summary>
    ''' Trims the name and replaces invalid filename characters, as the profile manager does.
    ''' </summary>
    Private Function CreateInitialProfile(rootDirectory As String) As String
        ' Prompt user for profile name
        Dim profileName As String = InputBox("Enter new profile name:", "Create Profile", "")

        ' InputBox returns an empty string on Cancel, so cancel and a blank entry are treated the
        ' same.
        If String.IsNullOrWhiteSpace(profileName) Then
            Return Nothing ' User cancelled
        End If

        profileName = ProfileManager.SanitizeName(profileName)

        Dim profilePath As String = Path.Combine(rootDirectory, profileName)

        ' Create profile directory
        If Not Directory.Exists(profilePath) Then
            ' A folder of the same name is reused rather than rejected.
            Directory.CreateDirectory(profilePath)
        End If

        ' Create default config file
        Dim configIni As New IniConfig(profilePath)

        Return profileName
    End Function

End Module
