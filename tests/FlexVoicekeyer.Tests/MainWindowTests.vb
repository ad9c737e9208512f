Imports System.IO
Imports Flex.Smoothlake.FlexLib

''' <summary>The start and the main window (Form1) with the radio, sound and sign-in stand-ins.</summary>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Made in Open and disposed in Dispose, so message boxes that the window shows while the test
    ''' runs are closed on a 50 ms timer, and their text is kept.
    ''' </summary>
    Private _dialogs As Dialogs
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random profile name and
    ''' its own settings under the shared base path.
    ''' </summary>
    Private ReadOnly _runtime As AppRuntime = NewRuntime()
    Private _form As Form1

    ''' <summary>
    ''' Each test starts with the ready local and remote radios in the radio file and with no stored
    ''' refresh token, so the window does not sign in to SmartLink unless the test signs in first.
    ''' </summary>
    Public Sub New()
        WriteRadios(ReadyRadio)
        SecureTokenStorage.DeleteToken()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread that made the form. Hide-on-close is turned off first because, with it
    ''' on, Close only hides the window, which would leave it running into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RunUi(Sub()
                  If _form IsNot Nothing AndAlso Not _form.IsDisposed Then
                      _form.cbHideOnClose.Checked = False
                      _form.Close()
                  End If
                  ' _dialogs stays Nothing in a test that never calls Open.
                  _dialogs?.Dispose()
              End Sub)
    End Sub

    ''' <summary>
    ''' Must be called inside RunUi. Dialogs comes before the form so boxes shown at startup are
    ''' closed. Rediscover comes after Show so that the discovery the window has started hears the
    ''' local radio announced again.
    ''' </summary>
    Private Function Open() As Form1
        _dialogs = New Dialogs()
        _form = New Form1(_runtime)
        _form.Show()
        Rediscover()
        Return _form
    End Function

    ''' <summary>
    ''' Runs Program.Main twice. The first start must take the pending NextProfile and clear it, and
    ''' the second must open the same profile through LastProfile.
    ''' </summary>
    <Fact>
    Public Sub StartTakesNextProfileOnceThenLastProfile()
        Dim conf As New GlobalConfig()
        Dim profiles = Path.Combine(conf.BasePath, "Profiles")
        Directory.CreateDirectory(Path.Combine(profiles, "Next"))
        ' Only the folder exists, so the passing assert on config.ini shows that the start writes
        ' that file itself.
        conf.SetValue("General", "NextProfile", "Next")
        ' Keyed by window: a window that the update message box keeps open for another tick counts once.
        Dim titles As New Dictionary(Of Form, String)
        ' The program runs on a thread of its own, as it would in its own process.
        Dim start As New Threading.Thread(
            Sub()
                ' Every 200 ms this closes every open form, so each Program.Main returns. Form1
                ' titles are recorded before the close.
                Using closer As New Timer With {.Interval = 200}
                    AddHandler closer.Tick, Sub()
                                                For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
                                                    If TypeOf openForm Is Form1 Then titles(openForm) = openForm.Text
                                                    openForm.Close()
                                                Next
                                            End Sub
                    closer.Start()
                    Program.Main()
                    Assert.Equal("", New GlobalConfig().GetValue("General", "NextProfile"))
                    Program.Main()
                End Using
            End Sub)
        ' WinForms needs an STA thread. The 20 s Join below gives up on a start that never
        ' returns.
        start.SetApartmentState(Threading.ApartmentState.STA)
        start.Start()
        Assert.True(start.Join(20000))
        Assert.Equal("Next", New GlobalConfig().GetValue("General", "LastProfile"))
        ' Two entries means two separate Form1 windows, one for each start, and both carry the
        ' Next profile.
        Assert.Equal(2, titles.Count)
        Assert.All(titles.Values, Sub(t) Assert.Contains("Profile: Next V", t))
        Assert.True(File.Exists(Path.Combine(profiles, "Next", "config.ini")))

        ' The first start's profile prompt makes one folder of the name, as the profile manager does.
        Dim firstRoot = Path.Combine(Root, "first")
        RunUi(Sub()
                  ' The handler types a name with a slash into the prompt's first text box and
                  ' accepts it. The expected "Club_Contest" shows the slash replaced by an
                  ' underscore.
                  Using prompt As New Dialogs(Sub(box)
                                                  box.Controls.OfType(Of TextBox)().First().Text = "Club/Contest"
                                                  box.AcceptButton.PerformClick()
                                              End Sub)
                      Assert.Equal("Club_Contest", CallShared(GetType(Program), "CreateInitialProfile", firstRoot))
                  End Using
              End Sub)
        Assert.Equal({"Club_Contest"}, Directory.GetDirectories(firstRoot).Select(AddressOf Path.GetFileName))
    End Sub

    ''' <summary>
    ''' Connects the discovered local radio by button, then exits by menu and checks the radio is
    ''' unkeyed, DAX is off and the connection is closed.
    ''' </summary>
    <Fact>
    Public Sub ConnectsLocalRadioAndSwitchesItOffAtExit()
        RunUi(Sub()
                  ' Set before Open so the device list is filled with this entry already selected.
                  _runtime.Config.SetValue("Audio", "TXDevice", "DAX TX")
                  Dim f = Open()
                  Assert.Equal({"DAX TX", "Speakers"}, f.cbTXAudioDevice.Items.Cast(Of String)())
                  Assert.Equal("DAX TX", f.cbTXAudioDevice.SelectedItem)
                  Assert.Equal("-- searching for radios --", f.lbLocalRadios.Items(0))
                  ' List entries read model | ip | serial.
                  Assert.True(WaitFor(Function() f.lbLocalRadios.Items.Contains("FLEX-6600 | 127.0.0.1 | LAN-1")))

                  f.btnConnectLocal.PerformClick()
                  Assert.True(WaitFor(Function() f.Label1.Text = "Local connected"))
                  Assert.Equal("disconnect", f.btnConnectLocal.Text)
                  Assert.False(f.btnConnectWAN.Enabled)
                  Assert.Equal("LAN-1", _runtime.Config.GetValue("Radio", "LastConnectedLocal"))
                  Assert.True(WaitFor(Function() f.rtOutput.Text.Contains("DAXChannel: 1")))
                  Assert.Contains("Radio connected: LAN-1", f.rtOutput.Text)

                  ' Taken before exit because the form is disposed afterwards.
                  Dim radio = DirectCast(GetPrivate(f, "_connectedRadio"), Radio)
                  ' MOX and DAX are turned on so the exit has something to switch off.
                  _runtime.RadioSession.SetDax(True)
                  _runtime.RadioSession.SetMox(True)
                  f.ToolStripMenuItemExit.PerformClick()
                  Assert.True(f.IsDisposed)
                  Assert.False(radio.Mox OrElse radio.DAXOn OrElse radio.Connected)
                  Assert.Equal(f.Width, _runtime.Config.GetInteger("Window_Form1", "Width"))
              End Sub)
    End Sub

    <Fact>
    Public Sub TogglesPersistAndAutoLanConnectsTheFirstRadio()
        RunUi(Sub()
                  ' Set before Open so the window connects the first local radio without a click.
                  _runtime.Config.SetBoolean("Radio", "AutoLan", True)
                  Dim f = Open()
                  Assert.True(WaitFor(Function() f.Label1.Text = "Local connected"))

                  ' Checking AutoWan clears AutoLan, and both values are saved at once.
                  f.cbAutoWan.Checked = True
                  Assert.False(f.cbAutoLan.Checked)
                  Assert.False(_runtime.Config.GetBoolean("Radio", "AutoLan"))
                  Assert.True(_runtime.Config.GetBoolean("Radio", "AutoWan"))

                  ' Turned on while the program runs, the debug log starts at once.
                  f.cbDebugLog.Checked = False
                  ' Resets the logger with False first, so the passing IsRunning check shows that
                  ' checking the box starts the log.
                  Logger.Initialize(_runtime.GlobalConf.BasePath, False)
                  f.cbDebugLog.Checked = True
                  Assert.True(Logger.IsRunning)
                  Assert.True(_runtime.GlobalConf.GetBoolean("General", "DebugLog"))
                  Assert.NotEmpty(Directory.GetFiles(Path.Combine(_runtime.GlobalConf.BasePath, "Logs")))

                  f.cbHideOnClose.Checked = True
                  ' With hide-on-close on, Close only hides the window; it is not disposed.
                  f.Close()
                  Assert.False(f.IsDisposed OrElse f.Visible)
                  CallPrivate(f, "ToolStripMenuItemCenter_Click", Nothing, EventArgs.Empty)
                  Assert.True(f.Visible)
                  Dim screenCenter = Screen.FromControl(f).WorkingArea
                  ' A tolerance of ±2 px allows for the integer halving of odd widths.
                  Assert.InRange(f.Left + f.Width \ 2, screenCenter.Left + screenCenter.Width \ 2 - 2, screenCenter.Left + screenCenter.Width \ 2 + 2)

                  ' A shutdown closes the window although hide-on-close is on.
                  Dim shutdown As New FormClosingEventArgs(CloseReason.WindowsShutDown, False)
                  CallPrivate(f, "Form1_FormClosing", f, shutdown)
                  Assert.False(shutdown.Cancel)
              End Sub)
    End Sub

    <Fact>
    Public Sub SmartLinkSignsInAtStartAndConnectsRemoteRadios()
        RunUi(Sub()
                  ' Both flags make the window sign in with the stored token and connect the first
                  ' remote radio by itself.
                  _runtime.Config.SetBoolean("Radio", "AutoSmartLink", True)
                  _runtime.Config.SetBoolean("Radio", "AutoWan", True)
                  ' Signs in first so that a refresh token is stored for the window's start.
                  Assert.True(New Auth0Service().LoginAsync(IntPtr.Zero).Result)
                  Dim stored = SecureTokenStorage.LoadToken()
                  Assert.NotNull(stored)
                  Dim f = Open()
                  Assert.True(WaitFor(Function() f.Label2.Text = "Remote connected" AndAlso f.btnSmartLink.Text = "disconnect SmartLink"))
                  ' The start signed in with the stored refresh token; a new sign-in would have replaced it.
                  Assert.Equal(stored, SecureTokenStorage.LoadToken())
                  Assert.Equal("FLEX-8600 | WAN-1", f.lbWANRadios.Items(0))
                  ' Local connect is disabled while a remote radio is connected.
                  Assert.False(f.btnConnectLocal.Enabled)
                  Assert.Equal("WAN-1", _runtime.Config.GetValue("Radio", "LastConnectedWan"))

                  ' The first click disconnects the remote radio and the second connects it again.
                  f.btnConnectWAN.PerformClick()
                  Assert.True(WaitFor(Function() f.Label2.Text = "Remote radios"))
                  f.btnConnectWAN.PerformClick()
                  Assert.True(WaitFor(Function() f.Label2.Text = "Remote connected"))
                  Dim radio = DirectCast(GetPrivate(f, "_connectedRadio"), Radio)

                  ' Ending SmartLink also ends the remote radio's connection, as the final assert
                  ' shows.
                  f.btnSmartLink.PerformClick()
                  Assert.True(WaitFor(Function() f.btnSmartLink.Text = "connect SmartLink"))
                  Assert.True(WaitFor(Function() f.lbWANRadios.Items(0).ToString() = "-- SmartLink disconnected --"))
                  Assert.False(radio.Connected)
              End Sub)
    End Sub

    <Fact>
    Public Sub DisconnectStopsTheTransmittingSlotFirst()
        RunUi(Sub()
                  ' A 3 s tone, long enough to still be playing when the radio is disconnected.
                  WriteWav(Path.Combine(_runtime.ProfilePath, "slot1.wav"), 0.5F, 3)
                  _runtime.Config.SetValue("Audio", "TXDevice", "DAX TX")
                  _runtime.Config.SetBoolean("Radio", "AutoLan", True)
                  Dim f = Open()
                  Assert.True(WaitFor(Function() f.Label1.Text = "Local connected"))
                  Dim radio = DirectCast(GetPrivate(f, "_connectedRadio"), Radio)
                  f.btnVoicekeyer.PerformClick()
                  Dim keyer = DirectCast(GetPrivate(f, "_voiceKeyer"), VoiceKeyerForm)
                  ' Slot 1 is the slot whose file was just written.
                  Dim slot = keyer.TableLayoutPanel1.Controls.OfType(Of VoiceKeyerSlotButton)().First(Function(b) b.SlotIndex = 1)
                  Assert.True(WaitFor(Function() keyer.lblRadioState.Text = "RADIO CONNECTED"))

                  slot.PerformClick()
                  ' Playback has keyed the radio before the disconnect is clicked.
                  Assert.True(WaitFor(Function() radio.Mox))
                  f.btnConnectLocal.PerformClick()
                  ' The output text is given as the failure message.
                  Assert.True(WaitFor(Function() f.rtOutput.Text.Contains("Disconnected")), f.rtOutput.Text)
                  Assert.Equal("Local radios", f.Label1.Text)
                  Assert.Equal(SlotState.Idle, slot.State)
                  Assert.False(radio.Mox OrElse radio.Connected)
              End Sub)
    End Sub
End Class
