' Main window that finds radios on the local network and through SmartLink, connects to one at a
' time, and keeps the per-profile and global settings behind its checkboxes. Discovery and
' connection events come from the LAN manager and the SmartLink manager, often on worker threads.
' Each handler re-posts itself to the UI thread before touching controls. OnRadioConnected is the
' one place that builds a RadioSession and publishes it on the shared runtime. Three flags
' (_connectionPending, _disconnecting, _smartLinkBusy) block overlapping operations, and
' UpdateConnectionControls rebuilds every button from them after each change. Closing either hides
' the window or unhooks all events and switches MOX, DAX and MON off before disconnecting.
Imports Flex.Smoothlake.FlexLib
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.IO

''' <summary>
''' The form owns both managers and the current session, so every connect and disconnect path has to
''' run through its methods and keep its flags consistent.
''' </summary>
Public Class Form1
    Private _smartLink As SmartLinkManager
    Private _lanManager As LanManager
    Private _radioSession As RadioSession
    ''' <summary>
    ''' Maps serial to Radio for the latest discovery list. The list box only holds display text, so
    ''' a selected row is turned back into a Radio through this map.
    ''' </summary>
    Private ReadOnly _lanRadios As New Dictionary(Of String, Radio)
    Private ReadOnly _wanRadios As New Dictionary(Of String, Radio)
    Private _capture As WasapiCapture
    Private _writer As WaveFileWriter
    Private _isRecording As Boolean = False
    Private _playbackDevice As MMDevice
    Private _wasapiOut As WasapiOut
    Private _audioFile As AudioFileReader
    Private _globalConfig As GlobalConfig
    Private _voiceKeyer As VoiceKeyerForm
    Private _currentSession As RadioSession
    ''' <summary>
    ''' Allows one automatic connect per disconnect cycle. Either discovery handler sets it, and
    ''' DisconnectRadioAsync clears it so a later list can auto-connect again.
    ''' </summary>
    Private _autoConnectAttempted As Boolean = False
    ''' <summary>
    ''' The radio the current session is attached to. Its IsWan decides whether the local or the
    ''' remote controls show the connected state.
    ''' </summary>
    Private _connectedRadio As Radio
    ''' <summary>
    ''' True while a LAN connect call is in flight. The Finally in ConnectLocalRadio clears it, and
    ''' so does OnRadioConnected when the connect event arrives.
    ''' </summary>
    Private _connectionPending As Boolean = False
    ''' <summary>
    ''' Set for the whole of DisconnectRadioAsync. Connect requests and late RadioConnected events
    ''' are ignored while it is set.
    ''' </summary>
    Private _disconnecting As Boolean
    ''' <summary>
    ''' Covers a SmartLink login or logout in progress, so a second click cannot start another one.
    ''' </summary>
    Private _smartLinkBusy As Boolean
    Private _runtime As AppRuntime
    ''' <summary>
    ''' Tells FormClosing that the close is a real exit, so hide-on-close must not turn it into a
    ''' hide.
    ''' </summary>
    Private ExitRequested As Boolean = False

    ''' <summary>
    ''' UpdateConnectionControls runs here before _runtime or either manager exists. It copes
    ''' because it tests _smartLink and _radioSession for Nothing, so every button starts in its
    ''' "connect" state.
    ''' </summary>
    Public Sub New(runtime As AppRuntime)

        ' This call is required by the designer.
        InitializeComponent()

        btnConnectLocal.Width = 116
        btnConnectWAN.Width = 116
        btnSmartLink.Width = 148
        btnDisconnect.Visible = False
        UpdateConnectionControls()

        ' Add any initialization after the InitializeComponent() call.
        _runtime = runtime
        _globalConfig = runtime.GlobalConf
        Logger.Write("Form1.New: Init done")
    End Sub
    ''' <summary>
    ''' Restores the saved settings, wires the managers and starts discovery. Assigning each
    ''' checkbox raises its CheckedChanged handler, which writes the same value back to the config.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Logger.Write("Form1.Load: Start")

        Me.Text = Application.ProductName & " - Profile: " & _runtime.ProfileName & " V " & Application.ProductVersion
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)
        MenuStrip1.Renderer = New DarkMenuRenderer()

        Logger.Write("Form1.Load: Fill audio devices")
        ' The combo boxes are filled before the saved names are applied, because a saved device
        ' can only be selected once it is in the list.
        FillAudioDevices(cbRecordAudioDevice, DataFlow.Capture)
        FillAudioDevices(cbTXAudioDevice, DataFlow.Render)
        Logger.Write("Form1.Load: Fill audio devices done")

        Dim recDev = _runtime.Config.GetValue("Audio", "RecordDevice", "")
        Logger.Write("Form1.Load: Saved record device=" & recDev)

        ' Devices are matched by friendly name. If the saved device is no longer active, nothing
        ' is selected and the stored name stays as it was.
        If Not String.IsNullOrWhiteSpace(recDev) AndAlso cbRecordAudioDevice.Items.Contains(recDev) Then
            cbRecordAudioDevice.SelectedItem = recDev
        End If
        Logger.Write("Form1.Load: Record device set")
        Dim txDev = _runtime.Config.GetValue("Audio", "TXDevice", "")
        Logger.Write("Form1.Load: Saved tx device=" & txDev)
        If Not String.IsNullOrWhiteSpace(txDev) AndAlso cbTXAudioDevice.Items.Contains(txDev) Then
            cbTXAudioDevice.SelectedItem = txDev
        End If
        Logger.Write("Form1.Load: TX device set")

        API.ProgramName = "Flex Voicekeyer"

        cbAutoStartVoicekeyer.Checked = _runtime.Config.GetBoolean("General", "AutostartVoicekeyer", False)
        Logger.Write("Form1.Load: Auto open voicekeyer form=" & cbAutoStartVoicekeyer.Checked)

        If cbAutoStartVoicekeyer.Checked Then
            Logger.Write("Form1.Load: Opening voicekeyer form")
            OpenVoicekeyer()
        End If

        ' AutoLan and AutoWan uncheck each other in their handlers. If both were saved as True,
        ' this line unchecks AutoWan (saving False), and then the next line checks AutoWan again,
        ' which unchecks AutoLan. AutoWan wins.
        cbAutoLan.Checked = _runtime.Config.GetBoolean("Radio", "AutoLan", False)
        Logger.Write("Form1.Load: Auto connect first local radio=" & cbAutoLan.Checked)
        cbAutoWan.Checked = _runtime.Config.GetBoolean("Radio", "AutoWan", False)
        Logger.Write("Form1.Load: Auto connect first wan radio=" & cbAutoWan.Checked)
        cbAutoSmartLink.Checked = _runtime.Config.GetBoolean("Radio", "AutoSmartLink", False)
        Logger.Write("Form1.Load: Auto connect SmartLink=" & cbAutoSmartLink.Checked)
        cbHideMain.Checked = _runtime.Config.GetBoolean("General", "HideMain", False)
        Logger.Write("Form1.Load: Hide main=" & cbHideMain.Checked)
        cbHideOnClose.Checked = _runtime.Config.GetBoolean("General", "HideOnClose", False)
        Logger.Write("Form1.Load: Hide main on close=" & cbHideOnClose.Checked)
        cbMON.Checked = _runtime.Config.GetBoolean("Radio", "UseMON", False)
        Logger.Write("Form1.Load: use MON=" & cbMON.Checked)
        cbMonNoAutoOff.Checked = _runtime.Config.GetBoolean("Radio", "MONNoAutoOff", False)
        Logger.Write("Form1.Load:  MON no auto off=" & cbMonNoAutoOff.Checked)
        cbDaxNoAutoOff.Checked = _runtime.Config.GetBoolean("Radio", "DAXNoAutoOff", False)
        Logger.Write("Form1.Load:  DAX no auto off=" & cbDaxNoAutoOff.Checked)
        ' The DebugLog setting lives in the global config rather than the profile config. Checking
        ' the box here runs its handler, which starts the logger if it is not running.
        cbDebugLog.Checked = _runtime.GlobalConf.GetBoolean("General", "DebugLog", False)
        Logger.Write("Form1.Load: DebugLog=" & cbDebugLog.Checked)
        ' Handlers are attached before StartDiscovery, so the first list update already reaches
        ' Lan_LocalRadiosUpdated.
        _lanManager = New LanManager()
        AddHandler _lanManager.LocalRadiosUpdated, AddressOf Lan_LocalRadiosUpdated
        AddHandler _lanManager.RadioConnected, AddressOf OnRadioConnected
        AddHandler _lanManager.DebugMessage, AddressOf WriteOutput
        _lanManager.StartDiscovery()


        ' Both managers report a finished connection to the same OnRadioConnected, which is why
        ' that method has to handle either kind of radio.
        _smartLink = New SmartLinkManager()
        AddHandler _smartLink.WanRadiosReceived, AddressOf SmartLink_WanRadiosReceived
        AddHandler _smartLink.RadioConnected, AddressOf OnRadioConnected
        AddHandler _smartLink.DebugMessage, AddressOf WriteOutput
        AddHandler _smartLink.ConnectionStateChanged, AddressOf SmartLinkConnectionChanged
        UpdateConnectionControls()

        RestoreWindowPosition("Window_Form1")
        AddHandler _runtime.RequestShowMain, AddressOf OnRequestShowMain
        AddHandler _runtime.RequestExit, AddressOf OnRequestExit

        ' Posting the call puts the automatic SmartLink login in the message queue. It runs after
        ' Load returns, so the login gets the form's window handle from a form that is processing
        ' messages.
        Me.BeginInvoke(Sub()
                           StartAutoSmartLinkIfNeeded()
                       End Sub)
        Logger.Write("Form1.Load: Finished")
        Dim updateTask = Updater.CheckVersionAsync()

    End Sub
    ''' <summary>
    ''' Can be raised from another thread, so it re-posts itself first. It then sets ExitRequested
    ''' before Close so hide-on-close does not cancel the exit.
    ''' </summary>
    Private Sub OnRequestExit()

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub()
                               OnRequestExit()
                           End Sub)
            Return
        End If

        ExitRequested = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Shows, restores and activates the window. The tray menu's centre item and the runtime's show
    ''' request both use it.
    ''' </summary>
    Private Sub OnRequestShowMain()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnRequestShowMain())
            Return
        End If

        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Activate()

    End Sub
    ''' <summary>
    ''' Takes the event from either manager and turns the radio into the current session. Calls
    ''' during a disconnect are dropped, and so is a repeat event for the radio that is already
    ''' connected, which leaves the existing session untouched.
    ''' </summary>
    Private Sub OnRadioConnected(r As Radio)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Radio)(AddressOf OnRadioConnected), r)
            Return
        End If

        If _disconnecting Then Exit Sub

        If _connectedRadio Is r AndAlso _radioSession IsNot Nothing AndAlso _radioSession.IsConnected Then
            Return
        End If

        ' The connect has now succeeded, so the pending flag is cleared even if the LAN connect
        ' task has not finished yet.
        _connectionPending = False
        _connectedRadio = r

        WriteOutput($"Radio connected: {r.Serial}")
        Logger.Write("Form1.OnRadioConnected: Connected to " & r.Serial)

        ' The serial is stored under a different key for each kind of radio, so the last local and
        ' the last remote radio are remembered separately.
        If r.IsWan Then
            _runtime.Config.SetValue("Radio", "LastConnectedWan", r.Serial)
        Else
            _runtime.Config.SetValue("Radio", "LastConnectedLocal", r.Serial)
        End If

        ' An older session is unhooked before it is disconnected. Otherwise its disconnect events
        ' would reach the form and refresh the controls against the new session.
        If _radioSession IsNot Nothing Then
            RemoveHandler _radioSession.ConnectionStateChanged, AddressOf MainRadioConnectionChanged
            RemoveHandler _radioSession.DebugMessage, AddressOf WriteOutput
            _radioSession.Disconnect(False)
        End If

        _radioSession = New RadioSession()
        ' Publishing the session on the runtime gives other forms the same RadioSession this form
        ' drives.
        _runtime.RadioSession = _radioSession
        ' The toggles start off for each session, so a state left from the last one does not
        ' carry over.
        _moxState = False
        _daxState = False
        AddHandler _radioSession.DebugMessage, AddressOf WriteOutput
        _radioSession.Attach(r)

        ' The state handler is attached only after Attach. UpdateConnectionControls at the end
        ' covers whatever state the session already has.
        AddHandler _radioSession.ConnectionStateChanged, AddressOf MainRadioConnectionChanged
        _runtime.RadioSession = _radioSession

        UpdateConnectionControls()

    End Sub
    ''' <summary>
    ''' Rebuilds the local list from scratch on every update. While searching, or when no radios are
    ''' found, a single placeholder row is shown and the serial map stays empty, so the connect
    ''' button finds no radio to connect to.
    ''' </summary>
    Private Sub Lan_LocalRadiosUpdated(radios As List(Of Radio), searching As Boolean)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of List(Of Radio), Boolean)(AddressOf Lan_LocalRadiosUpdated), radios, searching)
            Return
        End If

        lbLocalRadios.Items.Clear()
        _lanRadios.Clear()

        If searching Then
            lbLocalRadios.Items.Add("-- searching for radios --")
            Exit Sub
        End If

        If radios.Count = 0 Then
            lbLocalRadios.Items.Add("-- no radios found --")
            Exit Sub
        End If

        For Each r In radios
            _lanRadios(r.Serial) = r
            lbLocalRadios.Items.Add($"{r.Model} | {r.IP} | {r.Serial}")
        Next

        ' Auto-connect takes the first radio in discovery order, only when no session exists and
        ' only once per cycle.
        If cbAutoLan.Checked AndAlso radios IsNot Nothing AndAlso radios.Count > 0 AndAlso Not _autoConnectAttempted AndAlso _radioSession Is Nothing Then
            _autoConnectAttempted = True
            ConnectLocalRadio(radios(0))
        End If


    End Sub
    ''' <summary>
    ''' Rebuilds the remote list from SmartLink's radio list. Nothing or an empty list shows a
    ''' placeholder row and leaves the map empty.
    ''' </summary>
    Private Sub SmartLink_WanRadiosReceived(radios As List(Of Radio))

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of List(Of Radio))(AddressOf SmartLink_WanRadiosReceived), radios)
            Return
        End If

        lbWANRadios.Items.Clear()
        _wanRadios.Clear()

        If radios Is Nothing OrElse radios.Count = 0 Then
            lbWANRadios.Items.Add("-- no radios found --")
            Return
        End If

        For Each r In radios
            _wanRadios(r.Serial) = r
            lbWANRadios.Items.Add($"{r.Model} | {r.Serial}")
        Next

        ' Mirrors the LAN rule and shares the same _autoConnectAttempted flag, so only one
        ' automatic connect happens per cycle whichever list arrives first.
        If cbAutoWan.Checked AndAlso radios IsNot Nothing AndAlso radios.Count > 0 AndAlso Not _autoConnectAttempted AndAlso _radioSession Is Nothing Then
            _autoConnectAttempted = True
            ConnectWanRadio(radios(0))
        End If

    End Sub

    ''' <summary>
    ''' Works as a toggle. With a local radio connected it disconnects. With a remote radio
    ''' connected it does nothing. Otherwise it connects the selected row, falling back to the first
    ''' row.
    ''' </summary>
    Private Sub btnConnectLocal_Click(sender As Object, e As EventArgs) Handles btnConnectLocal.Click

        If _disconnecting OrElse _connectionPending Then Exit Sub

        If _radioSession IsNot Nothing AndAlso _radioSession.IsConnected Then

            If _connectedRadio IsNot Nothing AndAlso Not _connectedRadio.IsWan Then
                btnDisconnect_Click(sender, e)
            End If

            Exit Sub

        End If

        If lbLocalRadios.Items.Count = 0 Then Exit Sub

        Dim idx = lbLocalRadios.SelectedIndex
        If idx < 0 Then
            idx = 0
            lbLocalRadios.SelectedIndex = 0
        End If

        ' Rows read "Model | IP | Serial", so the text after the last '|' is the serial. For "A |
        ' B | S" this gives "S". A placeholder row has no '|', so its whole text comes back, and
        ' that text is never a key in the map.
        Dim serial = lbLocalRadios.Items(idx).ToString().Split("|"c).Last.Trim()

        If _lanRadios.ContainsKey(serial) Then
            ConnectLocalRadio(_lanRadios(serial))
        End If

    End Sub

    ''' <summary>
    ''' Same toggle as the local button, using the remote list. Rows read "Model | Serial".
    ''' </summary>
    Private Sub btnConnectWAN_Click(sender As Object, e As EventArgs) Handles btnConnectWAN.Click

        If _disconnecting OrElse _connectionPending Then Exit Sub

        If _radioSession IsNot Nothing AndAlso _radioSession.IsConnected Then

            If _connectedRadio IsNot Nothing AndAlso _connectedRadio.IsWan Then
                btnDisconnect_Click(sender, e)
            End If

            Exit Sub

        End If

        If lbWANRadios.Items.Count = 0 Then Exit Sub

        Dim idx = lbWANRadios.SelectedIndex
        If idx < 0 Then
            idx = 0
            lbWANRadios.SelectedIndex = 0
        End If

        Dim serial = lbWANRadios.Items(idx).ToString().Split("|"c).Last.Trim()

        If _wanRadios.ContainsKey(serial) Then
            ConnectWanRadio(_wanRadios(serial))
        End If

    End Sub

    ''' <summary>
    ''' Logs in when SmartLink is not connected. When it is connected, a remote radio session is
    ''' closed first, then the SmartLink connection is closed on a worker thread so the UI stays
    ''' responsive.
    ''' </summary>
    Private Async Sub btnSmartLink_Click(sender As Object, e As EventArgs) Handles btnSmartLink.Click

        If _smartLinkBusy OrElse _disconnecting OrElse _connectionPending Then Exit Sub

        If Not _smartLink.IsConnected Then
            Await ConnectSmartLinkAsync()
            Exit Sub
        End If

        ' The busy flag is set only on the logout path. ConnectSmartLinkAsync sets and clears its
        ' own flag for the login path.
        _smartLinkBusy = True
        UpdateConnectionControls()

        Try
            If _radioSession IsNot Nothing AndAlso _connectedRadio IsNot Nothing AndAlso _connectedRadio.IsWan Then
                Await DisconnectRadioAsync()
            End If

            Await Task.Run(Sub() _smartLink.Disconnect(True))
        Catch ex As Exception
            WriteOutput("SmartLink disconnect error: " & ex.Message)
        Finally
            _smartLinkBusy = False
            ' The form can be disposed while the await is pending, for example when the app exits
            ' during logout. In that case the controls are left alone.
            If Not Me.IsDisposed Then UpdateConnectionControls()
        End Try

    End Sub

    ''' <summary>
    ''' The form's window handle is passed to the SmartLink login. Errors are written to the output
    ''' box rather than thrown, so callers only need to await.
    ''' </summary>
    Private Async Function ConnectSmartLinkAsync() As Task

        If _smartLinkBusy OrElse _smartLink.IsConnected Then Return

        _smartLinkBusy = True
        UpdateConnectionControls()

        Try
            Await _smartLink.LoginAndConnectAsync(Me.Handle)
        Catch ex As Exception
            WriteOutput("SmartLink connection error: " & ex.Message)
        Finally
            _smartLinkBusy = False
            If Not Me.IsDisposed Then UpdateConnectionControls()
        End Try

    End Function

    ''' <summary>
    ''' The dedicated disconnect button only ever closes a remote session. The connect buttons call
    ''' this with their own sender, so a local disconnect passes the sender test.
    ''' </summary>
    Private Async Sub btnDisconnect_Click(sender As Object, e As EventArgs) Handles btnDisconnect.Click

        If _disconnecting OrElse _radioSession Is Nothing Then Exit Sub

        If sender Is btnDisconnect AndAlso (_connectedRadio Is Nothing OrElse Not _connectedRadio.IsWan) Then Exit Sub

        Await DisconnectRadioAsync()

    End Sub

    ''' <summary>
    ''' Tears down the current session in a fixed order. First the voice keyer is stopped, then the
    ''' fields are cleared, then the session is disconnected, and finally the transport is closed:
    ''' through SmartLink for a remote radio, through the LAN manager otherwise.
    ''' </summary>
    Private Async Function DisconnectRadioAsync() As Task

        If _disconnecting OrElse _radioSession Is Nothing Then Return

        _disconnecting = True
        UpdateConnectionControls()

        ' Captured before the Finally clears _connectedRadio, because the transport choice below
        ' depends on it.
        Dim wasWan As Boolean = _connectedRadio IsNot Nothing AndAlso _connectedRadio.IsWan

        Try
            If _voiceKeyer IsNot Nothing AndAlso Not _voiceKeyer.IsDisposed Then
                Await _voiceKeyer.StopForDisconnectAsync()
            End If

            ' The fields are cleared before Disconnect, so any event raised during teardown finds
            ' no current session.
            Dim session = _radioSession
            _radioSession = Nothing
            _runtime.RadioSession = Nothing

            RemoveHandler session.ConnectionStateChanged, AddressOf MainRadioConnectionChanged
            RemoveHandler session.DebugMessage, AddressOf WriteOutput
            session.Disconnect(False)

            ' The transport disconnect runs on a worker thread, which keeps the UI thread free
            ' while it completes.
            Await Task.Run(Sub()
                               If wasWan Then
                                   _smartLink.Disconnect(False)
                               Else
                                   _lanManager.Disconnect()
                               End If
                           End Sub)

            WriteOutput("Disconnected")
        Catch ex As Exception
            WriteOutput("Disconnect error: " & ex.Message)
        Finally
            ' All flags are reset even after an exception, so a failed disconnect cannot leave the
            ' buttons locked.
            _connectedRadio = Nothing
            _connectionPending = False
            _disconnecting = False
            _autoConnectAttempted = False
            If Not Me.IsDisposed Then UpdateConnectionControls()
        End Try

    End Function


    ''' <summary>
    ''' When SmartLink drops, the remote list and its map are emptied, because those radios can no
    ''' longer be reached.
    ''' </summary>
    Private Sub SmartLinkConnectionChanged(connected As Boolean)

        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() SmartLinkConnectionChanged(connected))
            Exit Sub
        End If

        If Not connected Then
            _wanRadios.Clear()
            lbWANRadios.Items.Clear()
            lbWANRadios.Items.Add("-- SmartLink disconnected --")
        End If

        UpdateConnectionControls()

    End Sub

    ''' <summary>
    ''' Both values are kept by the form alone. Each click flips the value and sends the new state
    ''' to the session; the radio's actual state is never read back.
    ''' </summary>
    Private _moxState As Boolean
    Private _daxState As Boolean
    Private Sub btnMOX_Click(sender As Object, e As EventArgs) Handles btnMOX.Click

        If _radioSession Is Nothing Then Return

        _moxState = Not _moxState
        _radioSession.SetMox(_moxState)

    End Sub
    Private Sub btnDAX_Click(sender As Object, e As EventArgs) Handles btnDAX.Click

        If _radioSession Is Nothing Then Return

        _daxState = Not _daxState
        _radioSession.SetDax(_daxState)

    End Sub
    ''' <summary>
    ''' Only refreshes the buttons, on the UI thread. The session itself stays in place when the
    ''' radio reports a disconnect.
    ''' </summary>
    Private Sub MainRadioConnectionChanged(connected As Boolean)

        If Me.IsDisposed OrElse Me.Disposing Then Exit Sub

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() MainRadioConnectionChanged(connected))
            Exit Sub
        End If

        UpdateConnectionControls()

    End Sub
    ''' <summary>
    ''' Derives every button and label from the session, the flags and SmartLink's state. Local and
    ''' remote are mutually exclusive. For example, with a remote radio connected and nothing busy,
    ''' the local button is disabled, the remote button reads "disconnect", and the separate
    ''' disconnect button is enabled.
    ''' </summary>
    Private Sub UpdateConnectionControls()

        Dim hasSession = _radioSession IsNot Nothing AndAlso _radioSession.IsConnected AndAlso _connectedRadio IsNot Nothing

        Dim localConnected = hasSession AndAlso Not _connectedRadio.IsWan
        Dim wanConnected = hasSession AndAlso _connectedRadio.IsWan

        Dim busy = _disconnecting OrElse _connectionPending OrElse _smartLinkBusy
        Dim smartLinkConnected = _smartLink IsNot Nothing AndAlso _smartLink.IsConnected

        ' Local

        btnConnectLocal.Text = If(_disconnecting AndAlso localConnected, "disconnecting...", If(localConnected, "disconnect", "connect"))

        btnConnectLocal.BackColor =
            If(localConnected, Color.DarkGreen, Color.SteelBlue)

        ' The local button stays enabled while a local radio is connected, so it can act as the
        ' disconnect.
        btnConnectLocal.Enabled = Not busy AndAlso Not wanConnected

        ' WAN

        btnConnectWAN.Text =
            If(_disconnecting AndAlso wanConnected, "disconnecting...",
               If(wanConnected, "disconnect", "connect"))

        ' Connecting a remote radio needs a SmartLink login. Once a remote radio is connected, the
        ' button stays enabled so it can disconnect.
        btnConnectWAN.Enabled =
            Not busy AndAlso Not localConnected AndAlso (wanConnected OrElse smartLinkConnected)
        btnConnectWAN.BackColor =
            If(wanConnected, Color.DarkGreen, Color.SteelBlue)

        ' Disconnect

        btnDisconnect.Enabled = If(busy, False, wanConnected)

        ' SmartLink

        btnSmartLink.Enabled = Not busy

        btnSmartLink.Text = If(_smartLinkBusy, "SmartLink...", If(smartLinkConnected, "disconnect SmartLink", "connect SmartLink"))

        btnSmartLink.BackColor =
            If(smartLinkConnected, Color.DarkGreen, Color.SteelBlue)

        ' Labels
        Label1.Text = If(localConnected, "Local connected", "Local radios")

        Label1.ForeColor =
            If(localConnected, Color.LightGreen, Color.WhiteSmoke)

        Label2.Text = If(wanConnected, "Remote connected", "Remote radios")

        Label2.ForeColor =
            If(wanConnected, Color.LightGreen, Color.WhiteSmoke)

    End Sub

    ''' <summary>
    ''' Runs the LAN connect call on a worker thread. The session is not created here; that happens
    ''' when the manager raises RadioConnected.
    ''' </summary>
    Private Async Sub ConnectLocalRadio(localRadio As Radio)

        If _connectionPending OrElse _disconnecting Then Exit Sub

        If _radioSession IsNot Nothing AndAlso _radioSession.IsConnected Then
            Exit Sub
        End If

        _connectionPending = True
        UpdateConnectionControls()

        Try
            Await Task.Run(Sub() _lanManager.ConnectToRadio(localRadio))
        Catch ex As Exception
            WriteOutput("LAN connect error: " & ex.Message)
        Finally
            ' Clears the pending flag even if no RadioConnected event came, so a failed connect
            ' does not leave the buttons disabled.
            _connectionPending = False
            If Not Me.IsDisposed Then UpdateConnectionControls()
        End Try

    End Sub

    ''' <summary>
    ''' Sets no pending flag. The SmartLink manager reports success through its RadioConnected
    ''' event.
    ''' </summary>
    Private Sub ConnectWanRadio(wanRadio As Radio)

        If _connectionPending OrElse _disconnecting Then Exit Sub

        If _radioSession IsNot Nothing AndAlso _radioSession.IsConnected Then
            Exit Sub
        End If

        _smartLink.ConnectToWanRadio(wanRadio)

    End Sub
    ''' <summary>
    ''' Callable from any thread. It does nothing until the form has a window handle and after it is
    ''' disposed, because BeginInvoke needs a live handle.
    ''' </summary>
    Private Sub WriteOutput(message As String)

        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated Then Exit Sub

        If rtOutput.InvokeRequired Then
            rtOutput.BeginInvoke(Sub() WriteOutput(message))
            Exit Sub
        End If

        rtOutput.AppendText(message & Environment.NewLine)
        rtOutput.ScrollToCaret()

    End Sub
    ''' <summary>
    ''' Lists the friendly names of active endpoints in alphabetical order. Each device object is
    ''' disposed right after its name is read, and only the names are kept.
    ''' </summary>
    Private Sub FillAudioDevices(cb As ComboBox, flow As DataFlow)
        cb.Sorted = True
        cb.Items.Clear()

        Dim devEnum = New MMDeviceEnumerator()
        Dim devs = devEnum.EnumerateAudioEndPoints(flow, DeviceState.Active)

        For Each d In devs
            cb.Items.Add(d.FriendlyName)
            d.Dispose()
        Next
        devEnum.Dispose()

    End Sub

    Private Sub btnVoicekeyer_Click(sender As Object, e As EventArgs) Handles btnVoicekeyer.Click
        OpenVoicekeyer()
    End Sub

    ''' <summary>
    ''' Keeps at most one voice keyer window. A closed (disposed) one is replaced, and an open one
    ''' is brought to the front.
    ''' </summary>
    Private Sub OpenVoicekeyer()

        If _voiceKeyer Is Nothing OrElse _voiceKeyer.IsDisposed Then

            _voiceKeyer = New VoiceKeyerForm(_runtime)
            _voiceKeyer.Show()
        Else
            _voiceKeyer.BringToFront()
        End If

    End Sub
    ''' <summary>
    ''' Both runtime checks are needed because clearing or filling the list can raise this event
    ''' before the constructor has set _runtime.
    ''' </summary>
    Private Sub cbRecordAudioDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbRecordAudioDevice.SelectedIndexChanged
        If _runtime Is Nothing Then Exit Sub
        If _runtime.Config Is Nothing Then Exit Sub
        If cbRecordAudioDevice.SelectedItem Is Nothing Then Exit Sub

        Dim val = cbRecordAudioDevice.SelectedItem.ToString()
        _runtime.Config.SetValue("Audio", "RecordDevice", val)

    End Sub

    Private Sub cbTXAudioDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbTXAudioDevice.SelectedIndexChanged
        If _runtime Is Nothing Then Exit Sub
        If _runtime.Config Is Nothing Then Exit Sub
        If cbTXAudioDevice.SelectedItem Is Nothing Then Exit Sub

        Dim val = cbTXAudioDevice.SelectedItem.ToString()
        _runtime.Config.SetValue("Audio", "TXDevice", val)

    End Sub
    ''' <summary>
    ''' A different profile is written as NextProfile to the global config, and then the application
    ''' restarts. Choosing the current profile, or cancelling, changes nothing.
    ''' </summary>
    Private Sub ToolStripMenuItemManageProfiles_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemManageProfiles.Click

        Dim profileMgr As New ProfileManager
        Dim profiles As List(Of String) = profileMgr.GetProfiles()
        Dim currentProfile As String = _runtime.ProfileName

        Dim selectedProfile As String = ShowProfileManagementDialog(profiles, currentProfile)

        If String.IsNullOrWhiteSpace(selectedProfile) Then Exit Sub
        If selectedProfile = currentProfile Then Exit Sub

        _runtime.GlobalConf.SetValue("General", "NextProfile", selectedProfile)

        Application.Restart()

    End Sub
    ''' <summary>
    ''' Builds the dialog in code. New and Delete change profiles through ProfileManager
    ''' immediately, even if the dialog is then cancelled. Returns the selected name only when it is
    ''' closed with Activate and a row is selected; otherwise it returns Nothing.
    ''' </summary>
    Private Function ShowProfileManagementDialog(profiles As List(Of String), currentProfile As String) As String

        Dim profileMgr As New ProfileManager

        Using f As New Form()

            f.Text = "Manage Profiles"
            f.StartPosition = FormStartPosition.CenterParent
            f.Size = New Size(420, 450)
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.MinimizeBox = False
            f.MaximizeBox = False
            f.ShowInTaskbar = False
            f.BackColor = Color.FromArgb(64, 64, 64)

            Dim lb As New ListBox With {
    .Dock = DockStyle.Top,
    .Height = 320,
    .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)}

            ' The active profile is preselected only if it is in the list, so an OK with no other
            ' choice returns the current name, which the caller ignores.
            lb.Items.AddRange(profiles.ToArray())

            If profiles.Contains(currentProfile) Then
                lb.SelectedItem = currentProfile
            End If

            Dim btnOK As New Button With {
            .Text = "Activate",
            .Width = 90,
            .DialogResult = DialogResult.OK,
            .BackColor = Color.Green,
            .ForeColor = Color.WhiteSmoke,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat
    }

            Dim btnNew As New Button With {
            .Text = "New",
            .Width = 90,
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.WhiteSmoke,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat
    }

            Dim btnDelete As New Button With {
            .Text = "Delete",
            .Width = 90,
            .BackColor = Color.Red,
            .ForeColor = Color.WhiteSmoke,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat
    }

            Dim btnCancel As New Button With {
            .Text = "Cancel",
            .Width = 90,
            .BackColor = Color.LightGray,
            .ForeColor = Color.Black,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .DialogResult = DialogResult.Cancel
    }

            AddHandler btnNew.Click, Sub()

                                         Dim profileName = InputBox("Enter new profile name:", "Create Profile")

                                         If String.IsNullOrWhiteSpace(profileName) Then Exit Sub

                                         profileName = profileName.Trim()

                                         ' The name is trimmed before the existence check, so " A
                                         ' " and "A" count as the same profile.
                                         If profileMgr.ProfileExists(profileName) Then
                                             MessageBox.Show("Profile already exists.")
                                             Exit Sub
                                         End If

                                         If profileMgr.CreateProfile(profileName) Then
                                             lb.Items.Add(profileName)
                                             lb.SelectedItem = profileName
                                         Else
                                             MessageBox.Show("Failed to create profile.")
                                         End If

                                     End Sub

            AddHandler btnDelete.Click, Sub()

                                            If lb.SelectedItem Is Nothing Then Exit Sub

                                            Dim profileName = lb.SelectedItem.ToString()

                                            ' Deleting the active profile is refused before the
                                            ' confirmation dialog appears.
                                            If profileName = currentProfile Then
                                                MessageBox.Show(
                                                    "You cannot delete the currently active profile.",
                                                    "Not allowed",
                                                    MessageBoxButtons.OK,
                                                    MessageBoxIcon.Warning)
                                                Exit Sub
                                            End If

                                            Dim result = MessageBox.Show(
                                                "Delete profile '" & profileName & "' ?",
                                                "Confirm delete",
                                                MessageBoxButtons.YesNo,
                                                MessageBoxIcon.Question)

                                            If result <> DialogResult.Yes Then Exit Sub

                                            If profileMgr.DeleteProfile(profileName) Then
                                                lb.Items.Remove(profileName)
                                            Else
                                                MessageBox.Show("Failed to delete profile.")
                                            End If

                                        End Sub

            Dim buttonPanel As New Panel With {
    .Dock = DockStyle.Bottom,
    .Height = 70
}

            ' Buttons nebeneinander
            btnOK.Left = 20
            ' Buttons are 90 wide and placed in steps of 95, leaving 5-pixel gaps. The last one
            ' ends at 395, inside the 420-wide dialog.
            btnNew.Left = 115
            btnDelete.Left = 210
            btnCancel.Left = 305

            btnOK.Top = 20
            btnNew.Top = 20
            btnDelete.Top = 20
            btnCancel.Top = 20

            buttonPanel.Controls.Add(btnOK)
            buttonPanel.Controls.Add(btnNew)
            buttonPanel.Controls.Add(btnDelete)
            buttonPanel.Controls.Add(btnCancel)

            f.Controls.Add(lb)
            f.Controls.Add(buttonPanel)

            ' Enter activates the selected profile and Escape cancels, through AcceptButton and
            ' CancelButton.
            f.AcceptButton = btnOK
            f.CancelButton = btnCancel

            DarkModeHelper.UseImmersiveDarkMode(f.Handle, True)

            If f.ShowDialog(Me) = DialogResult.OK Then
                If lb.SelectedItem IsNot Nothing Then
                    Return lb.SelectedItem.ToString()
                End If
            End If

        End Using

        Return Nothing

    End Function
    ''' <summary>
    ''' Setting ExitRequested first makes FormClosing close the window rather than hide it.
    ''' FormClosing then runs CloseApplicationCleanly again, after the session field has already
    ''' been cleared here.
    ''' </summary>
    Private Sub ToolStripMenuItemExit_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemExit.Click
        ExitRequested = True
        CloseApplicationCleanly()
        Close()
    End Sub
    ''' <summary>
    ''' Unhooks all manager events before teardown, so disconnect events do not reach a closing
    ''' form. It then turns MOX, DAX and MON off one at a time, each in its own Try so one failure
    ''' does not skip the rest. The logger is shut down last so the earlier steps can still log.
    ''' </summary>
    Private Sub CloseApplicationCleanly()

        If _lanManager IsNot Nothing Then
            RemoveHandler _lanManager.LocalRadiosUpdated, AddressOf Lan_LocalRadiosUpdated
            RemoveHandler _lanManager.RadioConnected, AddressOf OnRadioConnected
            RemoveHandler _lanManager.DebugMessage, AddressOf WriteOutput
        End If

        If _smartLink IsNot Nothing Then
            RemoveHandler _smartLink.WanRadiosReceived, AddressOf SmartLink_WanRadiosReceived
            RemoveHandler _smartLink.RadioConnected, AddressOf OnRadioConnected
            RemoveHandler _smartLink.DebugMessage, AddressOf WriteOutput
            RemoveHandler _smartLink.ConnectionStateChanged, AddressOf SmartLinkConnectionChanged
        End If

        If _radioSession IsNot Nothing Then

            Try
                _radioSession.SetMox(False)
            Catch
            End Try

            Try
                _radioSession.SetDax(False)
            Catch
            End Try

            Try
                _radioSession.SetMon(False)
            Catch
            End Try

            RemoveHandler _radioSession.DebugMessage, AddressOf WriteOutput
            _radioSession.Disconnect(True)
            _radioSession = Nothing

        End If

        ' Both transports are closed whatever kind of radio was connected.
        _smartLink?.Disconnect(True)
        _lanManager?.Disconnect()

        If _runtime IsNot Nothing Then
            _runtime.RadioSession = Nothing
        End If

        Logger.Shutdown()

    End Sub
    ''' <summary>
    ''' The -1 defaults mark missing values. Position and size are applied only when both saved
    ''' width and height are positive. Maximized is set after the bounds, so restoring the window
    ''' returns it to the saved size.
    ''' </summary>
    Private Sub RestoreWindowPosition(sectionName As String)

        If _runtime?.Config Is Nothing Then Exit Sub

        Dim savedLeft As Integer = _runtime.Config.GetInteger(sectionName, "Left", -1)
        Dim savedTop As Integer = _runtime.Config.GetInteger(sectionName, "Top", -1)
        Dim savedWidth As Integer = _runtime.Config.GetInteger(sectionName, "Width", -1)
        Dim savedHeight As Integer = _runtime.Config.GetInteger(sectionName, "Height", -1)
        Dim state As String = _runtime.Config.GetValue(sectionName, "State", "Normal")

        If savedWidth > 0 AndAlso savedHeight > 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Left = savedLeft
            Me.Top = savedTop
            Me.Width = savedWidth
            Me.Height = savedHeight
        End If

        If state = "Maximized" Then
            Me.WindowState = FormWindowState.Maximized
        End If

    End Sub

    ''' <summary>
    ''' When the window is not in the normal state, RestoreBounds is saved instead of the current
    ''' bounds, so the normal size is what gets stored. A minimized window is saved with State
    ''' "Normal".
    ''' </summary>
    Private Sub SaveWindowPosition(sectionName As String)

        If _runtime?.Config Is Nothing Then Exit Sub

        Dim windowBounds As Rectangle

        If Me.WindowState = FormWindowState.Normal Then
            windowBounds = Me.Bounds
        Else
            windowBounds = Me.RestoreBounds
        End If

        _runtime.Config.SetInteger(sectionName, "Left", windowBounds.Left)
        _runtime.Config.SetInteger(sectionName, "Top", windowBounds.Top)
        _runtime.Config.SetInteger(sectionName, "Width", windowBounds.Width)
        _runtime.Config.SetInteger(sectionName, "Height", windowBounds.Height)
        _runtime.Config.SetValue(sectionName, "State", If(Me.WindowState = FormWindowState.Maximized, "Maximized", "Normal"))

    End Sub
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Closing only hides the window when hide-on-close is set, no explicit exit was requested
        ' and the user closes it; a shutdown or the profile switch's restart still closes. Exit
        ' from either menu or from RequestExit sets ExitRequested.
        If Not ExitRequested Then
            If cbHideOnClose.Checked AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Me.Hide()
                Exit Sub
            End If
        End If

        ' Mono's NotifyIcon(IContainer) does not join the container, so components.Dispose would
        ' never remove the tray icon, and the process would not end.
        NotifyIcon1.Dispose()

        ' Runs only when the window is really closing, not when it is hidden. The voice keyer is
        ' closed before the window position is saved and the session is torn down.
        If _voiceKeyer IsNot Nothing AndAlso Not _voiceKeyer.IsDisposed Then
            _voiceKeyer.Close() ' close voicekeyer form first to avoid handle exception
        End If
        SaveWindowPosition("Window_Form1")
        CloseApplicationCleanly()

    End Sub

    Private Sub cbAutoStartVoicekeyer_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoStartVoicekeyer.CheckedChanged
        _runtime.Config.SetBoolean("General", "AutostartVoicekeyer", cbAutoStartVoicekeyer.Checked)
    End Sub

    ''' <summary>
    ''' Unchecking AutoWan here raises its handler, which saves AutoWan as False, so at most one
    ''' auto-connect mode is stored as on.
    ''' </summary>
    Private Sub cbAutoLan_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoLan.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "AutoLan", cbAutoLan.Checked)

        If cbAutoLan.Checked Then cbAutoWan.Checked = False
    End Sub

    Private Sub cbAutoWan_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoWan.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "AutoWan", cbAutoWan.Checked)
        If cbAutoWan.Checked Then cbAutoLan.Checked = False
    End Sub

    ''' <summary>
    ''' Logs in to SmartLink automatically only when the option is on and no radio session exists
    ''' yet. Failures go to the output box and the log.
    ''' </summary>
    Private Async Sub StartAutoSmartLinkIfNeeded()

        If cbAutoSmartLink.Checked AndAlso _radioSession Is Nothing Then
            Try
                Logger.Write("Form1.StartAutoSmartLinkIfNeeded: trying to login & connect to SmartLink")
                Await ConnectSmartLinkAsync()
            Catch ex As Exception
                WriteOutput("Auto SmartLink failed: " & ex.Message)
                Logger.Write("Form1.StartAutoSmartLinkIfNeeded: failed=>" & ex.Message)
            End Try
        End If

    End Sub

    Private Sub cbAutoSmartLink_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoSmartLink.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "AutoSmartLink", cbAutoSmartLink.Checked)
    End Sub

    Private Sub cbHideMain_CheckedChanged(sender As Object, e As EventArgs) Handles cbHideMain.CheckedChanged
        _runtime.Config.SetBoolean("General", "HideMain", cbHideMain.Checked)
    End Sub

    Private Sub ToolStripMenuItemExit1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemExit1.Click
        ExitRequested = True
        CloseApplicationCleanly()
        Close()
    End Sub

    ''' <summary>
    ''' Hides the window right after it is first shown when "hide main" is set. The tray icon and
    ''' the runtime's show request can bring it back.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If cbHideMain.Checked Then
            Me.Hide()
        End If
    End Sub

    Private Sub ToolStripMenuItemVoicekeyer_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemVoicekeyer.Click
        OpenVoicekeyer()
    End Sub

    Private Sub ToolStripMenuItemCenter_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCenter.Click
        OnRequestShowMain()
        Me.CenterToScreen()
    End Sub

    ''' <summary>
    ''' Unlike OnRequestShowMain, this only shows the window: a minimized window stays minimized and
    ''' is not activated.
    ''' </summary>
    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick
        Me.Show()
    End Sub

    Private Sub cbHideOnClose_CheckedChanged(sender As Object, e As EventArgs) Handles cbHideOnClose.CheckedChanged
        _runtime.Config.SetBoolean("General", "HideOnClose", cbHideOnClose.Checked)
    End Sub
    ''' <summary>
    ''' The about dialog returns the callsign in its Tag. A key is generated from that callsign and
    ''' the product name, both are stored in the global config, and the runtime raises its
    ''' donation-status event.
    ''' </summary>
    Private Sub ToolStripMenuItemAbout_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemAbout.Click

        Using aboutForm As New about()

            If aboutForm.ShowDialog(Me) = DialogResult.OK Then

                Dim callsign As String = aboutForm.Tag.ToString

                Dim donation As New DonationService()
                Dim key As String = donation.GenerateKey(callsign, Application.ProductName)

                _runtime.GlobalConf.SetValue("General", "KeyCallsign", callsign)
                _runtime.GlobalConf.SetValue("General", "KeyValue", key)

                _runtime.RaiseDonationStatusChanged()

            End If

        End Using

    End Sub

    Private Sub cbMON_CheckedChanged(sender As Object, e As EventArgs) Handles cbMON.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "UseMON", cbMON.Checked)
    End Sub

    ''' <summary>
    ''' Starts or stops the logger immediately, as well as saving the choice. Load's assignment of
    ''' the saved value also goes through here, which is how logging is switched on at startup.
    ''' </summary>
    Private Sub cbDebugLog_CheckedChanged(sender As Object, e As EventArgs) Handles cbDebugLog.CheckedChanged
        _runtime.GlobalConf.SetBoolean("General", "DebugLog", cbDebugLog.Checked)

        If cbDebugLog.Checked Then
            If Not Logger.IsRunning Then
                Logger.Initialize(_runtime.GlobalConf.BasePath, True)
            End If
        Else
            If Logger.IsRunning Then
                Logger.Shutdown()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the global base folder in Explorer, but only if the path is set and the folder exists.
    ''' A failure is shown in a message box.
    ''' </summary>
    Private Sub pbFolderOpen_Click(sender As Object, e As EventArgs) Handles pbFolderOpen.Click
        Dim basePath = _runtime?.GlobalConf?.BasePath

        If String.IsNullOrWhiteSpace(basePath) Then Exit Sub
        If Not Directory.Exists(basePath) Then Exit Sub

        Try
            Process.Start("explorer.exe", basePath)
        Catch ex As Exception
            MessageBox.Show("Unable to open folder." & Environment.NewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only the setting is stored here. The MON and DAX no-auto-off flags are read from config
    ''' wherever they are applied.
    ''' </summary>
    Private Sub cbMonNoAutoOff_CheckedChanged(sender As Object, e As EventArgs) Handles cbMonNoAutoOff.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "MONNoAutoOff", cbMonNoAutoOff.Checked)
    End Sub

    Private Sub cbDaxNoAutoOff_CheckedChanged(sender As Object, e As EventArgs) Handles cbDaxNoAutoOff.CheckedChanged
        _runtime.Config.SetBoolean("Radio", "DAXNoAutoOff", cbDaxNoAutoOff.Checked)
    End Sub
End Class
