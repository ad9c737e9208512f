' Switches a window's title bar to or from dark mode through the DWM window attribute API. The
' attribute number is chosen from the Windows build read from the registry. UseImmersiveDarkMode
' returns False when the build is below 17763 or cannot be read, or when DWM returns a nonzero
' result.
Imports System.Runtime.InteropServices

Public Class DarkModeHelper

    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE_BEFORE_20H1 As Integer = 19
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function

    Public Shared Function UseImmersiveDarkMode(handle As IntPtr, enabled As Boolean) As Boolean
        Dim buildNumber = GetWindowsBuildNumber()
        ' An unreadable build comes back as -1 and lands here too. For example, build 17763 uses
        ' attribute 19 and build 19041 uses 20.
        If buildNumber < 17763 Then
            Return False
        End If

        Dim attribute As Integer = DWMWA_USE_IMMERSIVE_DARK_MODE_BEFORE_20H1
        If buildNumber >= 18985 Then
            attribute = DWMWA_USE_IMMERSIVE_DARK_MODE
        End If

        Dim darkModeValue As Integer = If(enabled, 1, 0)
        ' Len of an Integer is 4, the byte size of the value passed by reference.
        Dim result = DwmSetWindowAttribute(handle, attribute, darkModeValue, Len(darkModeValue))

        If result = 0 Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function GetWindowsBuildNumber() As Integer
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If key IsNot Nothing Then
                    ' If CurrentBuild is missing, GetValue returns Nothing and ToString throws.
                    ' Text that is not numeric makes Convert throw. The empty Catch turns both
                    ' cases into -1.
                    Dim buildString = key.GetValue("CurrentBuild").ToString()
                    Return Convert.ToInt32(buildString)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return -1
    End Function
End Class
