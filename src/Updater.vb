' Checks a remote text file for a newer release and, if there is one, shows this form as a topmost
' popup that closes itself after a countdown. CheckVersionAsync downloads the version string and
' ranks it against the running product version with CompareVersions. It then fills the labels and
' starts TimerAutoClose on the UI thread. The popup setup and the tick handler share closecounter
' and timerCount, so the setup resets both before it restarts the timer.
Imports System.Net.Http
Imports System.Runtime.InteropServices

Public Class Updater
    Private mainTopMost As Boolean
    ''' <summary>
    ''' Win32 shell call that opens the project page with the program registered for the link.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ShellExecute", CharSet:=CharSet.Auto)>
    Private Shared Function ShellExecute(hWnd As IntPtr, lpOperation As String, lpFile As String, lpParameters As String, lpDirectory As String, nShowCmd As Integer) As Int32
    End Function
    Private Const SW_SHOWNORMAL = 1

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_Click(sender As Object, e As EventArgs) Handles LinkLabel1.Click
        ShellExecute(Me.Handle, "open", "https://www.voicekeyer.example/flexvoicekeyer/", vbNullString, vbNullString, SW_SHOWNORMAL)
    End Sub

    Private Sub Updater_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)
    End Sub

    ''' <summary>
    ''' Compares dot-separated numeric versions part by part and pads the shorter one with zeros:
    ''' "1.2" against "1.2.0" gives 0, and "1.10" against "1.9" gives 1 because the parts compare as
    ''' integers, not as text. A non-numeric part makes Integer.Parse throw.
    ''' </summary>
    Public Function CompareVersions(version1 As String, version2 As String) As Integer
        Dim parts1 As String() = version1.Split("."c)
        Dim parts2 As String() = version2.Split("."c)
        For i As Integer = 0 To Math.Max(parts1.Length, parts2.Length) - 1
            Dim part1 As Integer = If(i < parts1.Length, Integer.Parse(parts1(i)), 0)
            Dim part2 As Integer = If(i < parts2.Length, Integer.Parse(parts2(i)), 0)
            If part1 < part2 Then
                Return -1
            ElseIf part1 > part2 Then
                Return 1
            End If
        Next
        Return 0
    End Function
    Dim closecounter As Integer
    Dim timerCount As Integer
    ''' <summary>
    ''' Each tick shows the current count and then lowers it. With closecounter starting at 6, the
    ''' button reads 6 down to 1 on ticks one to six, and the seventh tick stops the timer, resets
    ''' the text and closes the form.
    ''' </summary>
    Private Sub TimerAutoClose_Tick(sender As Object, e As EventArgs) Handles TimerAutoClose.Tick
        timerCount += 1
        Button1.Text = "OK (" & closecounter & ")"
        closecounter -= 1
        If timerCount >= 7 Then
            timerCount = 0
            TimerAutoClose.Stop()
            Button1.Text = "OK"
            Me.Close()
        End If
    End Sub


    Public Async Function CheckVersionAsync() As Task
        Try
            Dim currentVersion As String = Application.ProductVersion
            Dim versionInfoUrl As String = "https://www.voicekeyer.example/wordp/wp-content/uploads/flexvoicekeyer-version.txt"

            Using httpClient As New HttpClient()
                ' Sets the process-wide protocol before the request is sent.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                ' URL der Version-Info-Datei
                Dim versionInfo As String = Await httpClient.GetStringAsync(versionInfoUrl)
                ' A negative result means the downloaded version is higher than the running one,
                ' and only that case shows the form.
                Dim CompareResult As Integer = CompareVersions(Application.ProductVersion, versionInfo)

                If CompareResult < 0 Then
                    ' After the Await, the continuation may not run on the UI thread, so control
                    ' access is marshalled through Invoke.
                    If Me.InvokeRequired Then
                        ' anzeige im UI-Thread aufrufen
                        Me.Invoke(Sub()
                                      Me.lblThisVersion.Text = currentVersion
                                      Me.lblLatestVersion.Text = versionInfo
                                      Dim centerX As Integer
                                      Dim centerY As Integer


                                      ' "/" yields a Double that is rounded on assignment, so a
                                      ' 1920-pixel-wide screen gives 960, and the form's top-left
                                      ' corner is placed there.
                                      centerX = (My.Computer.Screen.Bounds.Width / 2)
                                      centerY = (My.Computer.Screen.Bounds.Height / 2)

                                      Me.lblTitle.Text = Application.ProductName & " - Update available"
                                      closecounter = 6
                                      timerCount = 0
                                      Me.Button1.Text = "OK (" & closecounter & ")"
                                      ' Stopping before starting restarts the interval, so a
                                      ' countdown already running does not shorten the new one.
                                      Me.TimerAutoClose.Stop()
                                      Me.TimerAutoClose.Start()
                                      Me.TopMost = True
                                      Me.Show()
                                      Me.Location = New Point(centerX, centerY)
                                      Me.BringToFront()
                                  End Sub)
                    Else
                        Me.lblThisVersion.Text = currentVersion
                        Me.lblLatestVersion.Text = versionInfo
                        Dim centerX As Integer
                        Dim centerY As Integer
                        Dim popupX As Integer
                        Dim popupY As Integer


                        centerX = (My.Computer.Screen.Bounds.Width / 2)
                        centerY = (My.Computer.Screen.Bounds.Height / 2)
                        ' In this branch the corner goes to a quarter of the screen, for example
                        ' 480 on a 1920-pixel width.
                        popupX = (centerX / 2)
                        popupY = (centerY / 2)

                        Me.lblTitle.Text = Application.ProductName & " - Update available"
                        closecounter = 6
                        timerCount = 0
                        Me.Button1.Text = "OK (" & closecounter & ")"
                        Me.TimerAutoClose.Stop()
                        Me.TimerAutoClose.Start()
                        Me.TopMost = True
                        Me.Show()
                        Me.Location = New Point(popupX, popupY)
                        Me.BringToFront()
                    End If
                ElseIf CompareResult > 0 Then
                    ' Your version is newer than the latest

                End If
            End Using
        Catch ex As Exception
            ' Network failures and malformed version text both end here before the form is shown.
            MessageBox.Show("Fehler beim Überprüfen der Version: " & ex.Message)
        End Try
    End Function
End Class
