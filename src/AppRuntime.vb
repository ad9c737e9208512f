''' <summary>
''' Holds the shared state for one profile: its name, path, INI and global configuration, and the
''' current radio session. Its events let any code ask for the main window or for exit, or announce
''' a donation status change. Assigning RadioSession raises RadioSessionChanged every time, even for
''' the same session or Nothing.
''' </summary>
Public Class AppRuntime
    Public Property ProfileName As String
    Public Property ProfilePath As String
    Public Property Config As IniConfig
    Public Property GlobalConf As GlobalConfig

    ' Events für globalen Zugriff
    Public Event RadioSessionChanged(newSession As RadioSession)

    Private _radioSession As RadioSession
    Public Property RadioSession As RadioSession
        Get
            Return _radioSession
        End Get
        Set(value As RadioSession)
            _radioSession = value
            RaiseEvent RadioSessionChanged(value)
        End Set
    End Property

    ' Main Window öffnen / in den Vordergrund holen
    Public Event RequestShowMain()
    ''' <summary>
    ''' This only raises the event, so if nothing has subscribed, the call has no effect.
    ''' </summary>
    Public Sub ShowMain()
        RaiseEvent RequestShowMain()
    End Sub

    ' Beenden (Exit)
    Public Event RequestExit()
    Public Sub ExitApplication()
        RaiseEvent RequestExit()
    End Sub

    Public Event DonationStatusChanged()
    Public Sub RaiseDonationStatusChanged()
        RaiseEvent DonationStatusChanged()
    End Sub

End Class
