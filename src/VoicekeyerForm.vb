' Implements the voice keyer window: a 2-by-10 grid of slot buttons. Each slot can record, import,
' preview on the PC or transmit a WAV file kept in the profile folder, with optional timed
' auto-repeat. SlotButton_Click, hotkeys and SlotRepeat_Click all lead into PlaySlotAsync, which
' keys the radio session around a WASAPI stream to the configured TX device; StopAllActivity is
' the common way out. Global hotkeys per slot are registered with the OS against the window
' handle, and local hotkeys are matched in ProcessCmdKey; both are loaded from and saved to the
' slot's config section. Shared fields such as _repeatCts, _audioOutputDevice,
' _activeRecordingSlot and the buttons' State values act as busy flags that the entry points check
' before starting anything. Radio session events and a 250 ms timer keep the status label current
' and stop transmission when the radio is no longer ready.
Imports System.ComponentModel
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class VoiceKeyerForm
    ''' <summary>
    ''' Builds the modifier mask passed to RegisterHotKey. It starts from a fixed &amp;H4000 bit and
    ''' adds 2 for Ctrl, 1 for Alt and 4 for Shift, so Ctrl+Shift+F5 yields &amp;H4006.
    ''' </summary>
    Private Shared Function HotkeyModifiers(ByVal value As Keys) As UInteger
        Dim modifiers As UInteger = &H4000
        If (value And Keys.Control) <> 0 Then modifiers = modifiers Or 2UI
        If (value And Keys.Alt) <> 0 Then modifiers = modifiers Or 1UI
        If (value And Keys.Shift) <> 0 Then modifiers = modifiers Or 4UI
        Return modifiers
    End Function

    ''' <summary>
    ''' Gives "None" for an unassigned key, so the tooltips can always show both a global and a
    ''' local line; other values are formatted by HotkeyFormatter.
    ''' </summary>
    Private Shared Function HotkeyText(ByVal value As Keys) As String
        Return If(value = Keys.None, "None", HotkeyFormatter.Format(value))
    End Function

    ''' <summary>
    ''' Returns Nothing when a key combination is acceptable, including Keys.None, which means
    ''' "clear the hotkey"; otherwise it returns a reason for the user. It is used for both global
    ''' and local keys, and again by RegisterSlotHotkeys, so stored values that fail it are reported
    ''' rather than registered.
    ''' </summary>
    Private Shared Function ValidateHotkey(ByVal value As Keys) As String
        If value = Keys.None Then Return Nothing
        ' Strips the modifier bits so the checks below look at the key alone; Ctrl+Alt+F12, for
        ' example, still hits the F12 rule.
        Dim baseKey As Keys = value And Keys.KeyCode
        If baseKey = Keys.F12 Then Return "F12 is reserved by Windows for debuggers."
        If baseKey = Keys.LWin OrElse baseKey = Keys.RWin Then Return "Windows key shortcuts are reserved for Windows."
        Select Case baseKey
            ' A value whose key part is empty or is itself a modifier key (Ctrl, Shift, Alt) has
            ' nothing to press together with the modifiers.
            Case Keys.None, Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                Return "Choose a key together with the modifiers."
        End Select
        ' Without any modifier, only F1 through F24 are allowed, which relies on those keys being
        ' consecutive in the Keys enum. A bare A is refused, while Shift+A passes.
        If (value And Keys.Modifiers) = Keys.None AndAlso (baseKey < Keys.F1 OrElse baseKey > Keys.F24) Then
            Return "Use Ctrl, Alt or Shift, or choose a function key."
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Global hotkeys by slot index, holding only slots with a key other than None; these are the
    ''' ones registered with the OS.
    ''' </summary>
    Private ReadOnly _slotHotkeys As New Dictionary(Of Integer, Keys)()
    ''' <summary>
    ''' Local hotkeys by slot index, matched only while this window has focus and never registered
    ''' with the OS.
    ''' </summary>
    Private ReadOnly _localHotkeys As New Dictionary(Of Integer, Keys)()
    ''' <summary>
    ''' Slot ids currently registered against this window's handle. WndProc acts only on ids in this
    ''' set, and each unregister path walks it and then clears it.
    ''' </summary>
    Private ReadOnly _registeredHotkeys As New HashSet(Of Integer)()
    ''' <summary>
    ''' Set while the hotkey dialog or the import dialogs are open. It blocks TriggerSlotHotkey and
    ''' local key handling so keys pressed in a dialog don't start playback.
    ''' </summary>
    Private _editingHotkey As Boolean
    ''' <summary>
    ''' Keeps OnHandleCreated from registering before LoadSlotHotkeys has filled _slotHotkeys.
    ''' </summary>
    Private _hotkeysLoaded As Boolean

    Private Declare Function RegisterHotKey Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal modifiers As UInteger, ByVal key As UInteger) As Boolean
    Private Declare Function UnregisterHotKey Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal id As Integer) As Boolean

    ''' <summary>
    ''' Must run after CreateSlotButtons, because it walks _buttons to read each slot's "Hotkey" and
    ''' "LocalHotkey" integers from its "Slot&lt;n&gt;" section; 0 means no key. It registers the
    ''' global keys, then hooks activation changes so the captions switch between local and global
    ''' keys as focus moves.
    ''' </summary>
    Private Sub LoadSlotHotkeys()
        For Each button As VoiceKeyerSlotButton In _buttons
            Dim hotkey As Keys = CType(_runtime.Config.GetInteger("Slot" & button.SlotIndex, "Hotkey", 0), Keys)
            If hotkey <> Keys.None Then _slotHotkeys(button.SlotIndex) = hotkey
            Dim localHotkey As Keys = CType(_runtime.Config.GetInteger("Slot" & button.SlotIndex, "LocalHotkey", 0), Keys)
            If localHotkey <> Keys.None Then _localHotkeys(button.SlotIndex) = localHotkey
        Next
        _hotkeysLoaded = True
        RegisterSlotHotkeys()
        ' Activated shows the local keys and Deactivate shows the global ones, since only global
        ' keys work while another window has focus.
        AddHandler Me.Activated, Sub() RefreshSlotHotkeyLabels(True)
        AddHandler Me.Deactivate, Sub() RefreshSlotHotkeyLabels(False)
        AddHandler Me.Disposed, Sub() _hotkeyTooltips.Dispose()
        RefreshSlotHotkeyLabels(Me.ContainsFocus)
    End Sub

    ''' <summary>
    ''' Chooses each button's caption: the local key when the window is focused and the slot has
    ''' one, otherwise the global key, otherwise empty. For example, slot 2 with global Ctrl+1 and
    ''' local F3 shows F3 while focused and Ctrl+1 after switching to another window. The tooltip
    ''' lists both keys, with "None" for a missing one.
    ''' </summary>
    Private Sub RefreshSlotHotkeyLabels(ByVal focused As Boolean)
        ' Deactivate can fire while the form is closing; the buttons are not touched then.
        If Me.IsDisposed OrElse Me.Disposing Then Return
        For Each button As VoiceKeyerSlotButton In _buttons
            Dim globalHotkey As Keys = Keys.None
            Dim localHotkey As Keys = Keys.None
            _slotHotkeys.TryGetValue(button.SlotIndex, globalHotkey)
            _localHotkeys.TryGetValue(button.SlotIndex, localHotkey)
            Dim displayHotkey As Keys = If(focused AndAlso localHotkey <> Keys.None, localHotkey, globalHotkey)
            button.HotkeyCaption = If(displayHotkey = Keys.None, "", HotkeyText(displayHotkey))

            Dim toolTipText As String = "Global: " & HotkeyText(globalHotkey) _
                & Environment.NewLine & "Local: " & HotkeyText(localHotkey)
            _hotkeyTooltips.SetToolTip(button, toolTipText)
        Next
    End Sub

    ''' <summary>
    ''' Disposed through the Disposed handler added in LoadSlotHotkeys.
    ''' </summary>
    Private ReadOnly _hotkeyTooltips As New ToolTip()

    ''' <summary>
    ''' Registers each entry in _slotHotkeys, using its slot index as the id, and records successes
    ''' in _registeredHotkeys. It does not unregister first, so earlier registrations are released
    ''' before it runs again, as ContextAssignHotkey_Click and OnHandleDestroyed do.
    ''' </summary>
    Private Sub RegisterSlotHotkeys()
        Dim failed As New List(Of String)()
        For Each entry As KeyValuePair(Of Integer, Keys) In _slotHotkeys
            ' ValidateHotkey runs first, so a stored key that is no longer allowed is never passed
            ' to RegisterHotKey; it lands in the failure list instead.
            If ValidateHotkey(entry.Value) Is Nothing AndAlso RegisterHotKey(Me.Handle, entry.Key, HotkeyModifiers(entry.Value), CUInt(entry.Value And Keys.KeyCode)) Then
                _registeredHotkeys.Add(entry.Key)
            Else
                failed.Add("Slot " & entry.Key & ": " & HotkeyText(entry.Value))
            End If
        Next

        ' All failures are collected and shown in one warning rather than one box per slot.
        If failed.Count > 0 Then
            MessageBox.Show(Me, "These hotkeys could not be registered (reserved or already in use):" & Environment.NewLine & String.Join(Environment.NewLine, failed), "Slot hotkeys", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Registrations belong to a window handle, so when the handle is recreated the keys are
    ''' registered again. Before LoadSlotHotkeys has run there is nothing to register.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        If _hotkeysLoaded Then RegisterSlotHotkeys()
    End Sub

    ''' <summary>
    ''' Unregisters before calling the base, so Me.Handle still refers to the handle the keys were
    ''' registered with.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        For Each id As Integer In _registeredHotkeys
            UnregisterHotKey(Me.Handle, id)
        Next
        _registeredHotkeys.Clear()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Only messages of this number are taken here. Their WParam is read as the id given to
        ' RegisterHotKey, and an id not in _registeredHotkeys, such as the probe id 1000 used by
        ' CheckHotkey, is ignored; these messages are not passed on to the base handler.
        If m.Msg = 786 Then
            Dim id As Integer = m.WParam.ToInt32()
            If _registeredHotkeys.Contains(id) Then TriggerSlotHotkey(id)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Shared by global hotkeys and local key presses. Nothing happens while a dialog is editing,
    ''' the form is disabled or the radio isn't ready for playback. The key of a slot that is
    ''' transmitting stops everything. A slot key pressed while all slots are idle and nothing
    ''' records starts that slot through SlotButton_Click. Any other case, such as another slot
    ''' playing, is ignored.
    ''' </summary>
    Private Sub TriggerSlotHotkey(ByVal slot As Integer)
        If _editingHotkey OrElse Not Me.Enabled OrElse _runtime?.RadioSession Is Nothing OrElse Not _runtime.RadioSession.IsReadyForPlayback Then Return
        Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(candidate) candidate.SlotIndex = slot)
        If button IsNot Nothing AndAlso button.State = SlotState.TxPlaying Then
            StopAllActivity()
            Return
        End If
        If button IsNot Nothing AndAlso Not _activeRecordingSlot.HasValue AndAlso Not _buttons.Any(Function(b) b.State <> SlotState.Idle) Then
            SlotButton_Click(button, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Checks a global key for one slot and, when commit is True, saves and registers it; it
    ''' returns Nothing on success or a message. Availability is tested by registering the key under
    ''' the spare id 1000, which cannot clash with slot ids 1 to 20. Example: moving slot 3 from
    ''' Ctrl+F5 to Alt+A probes Alt+A; on commit it drops the old slot-3 registration, releases the
    ''' probe and registers Alt+A under id 3.
    ''' </summary>
    Private Function CheckHotkey(ByVal slot As Integer, ByVal value As Keys, ByVal commit As Boolean) As String
        Dim validationError As String = ValidateHotkey(value)
        If validationError IsNot Nothing Then Return validationError

        ' Duplicates are checked against the stored map, not the registrations, so a key held by
        ' another slot is refused even while that slot's registration is cleared.
        For Each entry As KeyValuePair(Of Integer, Keys) In _slotHotkeys
            If value <> Keys.None AndAlso entry.Key <> slot AndAlso entry.Value = value Then
                Return "Already assigned to slot " & entry.Key & "."
            End If
        Next

        ' A slot keeping a key it already has registered needs no probe, because this window
        ' already holds that combination.
        Dim alreadyRegistered As Boolean = _slotHotkeys.ContainsKey(slot) AndAlso _slotHotkeys(slot) = value AndAlso _registeredHotkeys.Contains(slot)
        Dim probing As Boolean = False
        If value <> Keys.None AndAlso Not alreadyRegistered Then
            ' probing stays True only while id 1000 holds the key. The Finally block releases it
            ' on every path that leaves it set, including checks with commit=False and exceptions.
            probing = RegisterHotKey(Me.Handle, 1000, HotkeyModifiers(value), CUInt(value And Keys.KeyCode))
            If Not probing Then
                ' Read right after the failed call, before other API calls can overwrite the
                ' thread's last error.
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                Return "Unavailable: reserved by Windows or another application." & Environment.NewLine & New Win32Exception(lastError).Message
            End If
        End If

        Try
            If commit Then
                ' The config is written first, so even when registration below fails the key is
                ' kept and registered again by the next RegisterSlotHotkeys. Keys.None is stored
                ' as 0, which LoadSlotHotkeys treats as unassigned.
                _runtime.Config.SetInteger("Slot" & slot, "Hotkey", CInt(value))

                If Not alreadyRegistered Then
                    ' Unregisters only when the slot had an active registration, then forgets the
                    ' old key; for Keys.None that is the whole change.
                    If _registeredHotkeys.Remove(slot) Then UnregisterHotKey(Me.Handle, slot)
                    _slotHotkeys.Remove(slot)

                    If value <> Keys.None Then
                        _slotHotkeys(slot) = value
                        ' The probe must be released before the same combination can be registered
                        ' under the slot id. probing is cleared so Finally doesn't unregister id
                        ' 1000 a second time.
                        UnregisterHotKey(Me.Handle, 1000)
                        probing = False
                        If RegisterHotKey(Me.Handle, slot, HotkeyModifiers(value), CUInt(value And Keys.KeyCode)) Then
                            _registeredHotkeys.Add(slot)
                        Else
                            Return "Saved, but registration failed. Reopen this dialog to retry."
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return "Could not save hotkey: " & ex.Message
        Finally
            If probing Then UnregisterHotKey(Me.Handle, 1000)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Local hotkeys are compared with keyData exactly, modifiers included, so a slot set to F3 is
    ''' not triggered by Shift+F3. A match is consumed (True) even when no playback starts, so the
    ''' key never reaches the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If Me.ContainsFocus AndAlso Me.Enabled AndAlso Not _editingHotkey Then
            For Each entry As KeyValuePair(Of Integer, Keys) In _localHotkeys
                If entry.Value = keyData Then
                    ' Bit 30 of the key message LParam is the previous key state. It is set on
                    ' auto-repeat, so holding the key starts playback only once. Mono sets it on
                    ' every press, so a key also counts as new after a key was released. The
                    ' repeats are still swallowed by returning True.
                    If (msg.LParam.ToInt64() And &H40000000L) = 0 OrElse Not _localKeyHeld Then TriggerSlotHotkey(entry.Key)
                    _localKeyHeld = True
                    Return True
                End If
            Next
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' True from the first matched local key press until any key-up seen by OnKeyUp.
    ''' </summary>
    Private _localKeyHeld As Boolean

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        _localKeyHeld = False
        MyBase.OnKeyUp(e)
    End Sub

    ''' <summary>
    ''' Checks a slot's global and local keys together for SlotHotkeyDialog, and saves them when
    ''' commit is True. The local key is checked first: it must pass ValidateHotkey, must not equal
    ''' another slot's local key and must not equal another slot's global key. The global key also
    ''' may not equal another slot's local key. Only then is the global key checked and committed
    ''' through CheckHotkey; if that fails, the local key is not saved. The "Local: " or "Global: "
    ''' prefix tells which key caused a message.
    ''' </summary>
    Private Function CheckBothHotkeys(ByVal slot As Integer, ByVal globalValue As Keys, ByVal localValue As Keys, ByVal commit As Boolean) As String
        Dim validationError As String = ValidateHotkey(localValue)
        If validationError IsNot Nothing Then Return "Local: " & validationError

        For Each entry As KeyValuePair(Of Integer, Keys) In _localHotkeys
            ' The same loop catches the global value colliding with another slot's local key,
            ' since that key would trigger the other slot while the window is focused.
            If entry.Key <> slot AndAlso entry.Value <> Keys.None AndAlso (entry.Value = localValue OrElse entry.Value = globalValue) Then
                Return "Already assigned locally to slot " & entry.Key & "."
            End If
        Next

        ' Catches a local key equal to another slot's global key; a slot's own local and global
        ' keys may be equal.
        For Each entry As KeyValuePair(Of Integer, Keys) In _slotHotkeys
            If entry.Key <> slot AndAlso localValue <> Keys.None AndAlso entry.Value = localValue Then
                Return "Already assigned globally to slot " & entry.Key & "."
            End If
        Next

        validationError = CheckHotkey(slot, globalValue, commit)
        If validationError IsNot Nothing Then Return "Global: " & validationError

        If commit Then
            Try
                ' Written after CheckHotkey has committed the global key, so a save error here
                ' leaves the global change in place and reports only the local one.
                _runtime.Config.SetInteger("Slot" & slot, "LocalHotkey", CInt(localValue))
                _localHotkeys.Remove(slot)
                If localValue <> Keys.None Then _localHotkeys(slot) = localValue
            Catch ex As Exception
                Return "Could not save local hotkey: " & ex.Message
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the hotkey dialog for the right-clicked slot. All global registrations are released
    ''' first, so CheckHotkey probes even the slot's current key and existing hotkeys pressed in the
    ''' dialog trigger nothing. The Finally block releases whatever commits registered, rebuilds the
    ''' registrations from _slotHotkeys and refreshes the captions, even when the dialog throws.
    ''' </summary>
    Private Sub ContextAssignHotkey_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim slot As Integer = _contextSlotIndex
        Dim current As Keys = Keys.None
        _slotHotkeys.TryGetValue(slot, current)
        Dim currentLocal As Keys = Keys.None
        _localHotkeys.TryGetValue(slot, currentLocal)
        _editingHotkey = True
        For Each id As Integer In _registeredHotkeys
            UnregisterHotKey(Me.Handle, id)
        Next
        _registeredHotkeys.Clear()
        Try
            Using dialog As New SlotHotkeyDialog(slot, current, currentLocal, Function(globalValue As Keys, localValue As Keys, commit As Boolean) CheckBothHotkeys(slot, globalValue, localValue, commit))
                dialog.ShowDialog(Me)
            End Using
        Finally
            ' Commits in the dialog may have registered keys under their slot ids. Releasing them
            ' here lets RegisterSlotHotkeys start from an empty set without reporting those keys
            ' as already in use.
            For Each id As Integer In _registeredHotkeys
                UnregisterHotKey(Me.Handle, id)
            Next
            _registeredHotkeys.Clear()
            RegisterSlotHotkeys()
            _editingHotkey = False
            RefreshSlotHotkeyLabels(Me.ContainsFocus)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the session's TransmitStateChanged while an auto-repeat runs. It cancels the
    ''' repeat only when transmission starts during the pause between plays (_repeatWaiting True),
    ''' so a transmission started elsewhere ends the sequence; transitions during the repeat's own
    ''' plays are ignored. The flag is read with Volatile.Read to pair with the Volatile.Write calls
    ''' in SlotRepeat_Click.
    ''' </summary>
    Private Sub RepeatTransmitStateChanged(ByVal isTransmitting As Boolean)
        If Not isTransmitting OrElse Not Volatile.Read(_repeatWaiting) Then Return

        ' Copied to a local so that resetting _repeatCts to Nothing between the check and Cancel
        ' cannot cause a null dereference.
        Dim cts As CancellationTokenSource = _repeatCts
        If cts Is Nothing Then Return

        Try
            cts.Cancel()
        Catch ex As ObjectDisposedException
            ' The repeat worker disposed the token source after observing transmission.
        End Try
    End Sub

    ''' <summary>
    ''' Shows AutoRepeatDialog filled with the slot's stored count and pause, or 3 plays and 5
    ''' seconds when unset, and saves both on OK. It returns False without showing a dialog while a
    ''' repeat is running, and also when the dialog is cancelled. On success it sets
    ''' RepeatConfigured on the slot's button.
    ''' </summary>
    Private Function ConfigureAutoRepeat(ByVal slot As Integer) As Boolean
        If _repeatCts IsNot Nothing Then Return False

        Using dialog As New AutoRepeatDialog(_runtime.Config.GetInteger("Slot" & slot, "RepeatCount", 3), _runtime.Config.GetInteger("Slot" & slot, "RepeatPauseSeconds", 5))
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False

            _runtime.Config.SetInteger("Slot" & slot, "RepeatCount", dialog.PlayCount)
            _runtime.Config.SetInteger("Slot" & slot, "RepeatPauseSeconds", dialog.PauseSeconds)

            Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(candidate) candidate.SlotIndex = slot)
            If button IsNot Nothing Then button.RepeatConfigured = True
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Gives access to the config, the profile folder and the current radio session; set once in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly _runtime As AppRuntime
    Private ReadOnly _buttons As New List(Of VoiceKeyerSlotButton)()
    Private _contextMenu As ContextMenuStrip
    Private _contextSlotIndex As Integer
    ''' <summary>
    ''' The slot currently recording, or Nothing; only one slot records at a time.
    ''' </summary>
    Private _activeRecordingSlot As Integer? = Nothing
    Private _audioCaptureDevice As WasapiCapture
    Private _waveWriter As WaveFileWriter
    ''' <summary>
    ''' WASAPI output to the TX device while PlaySlotAsync runs, otherwise Nothing. Several entry
    ''' points treat a value here as busy transmitting.
    ''' </summary>
    Private _audioOutputDevice As WasapiOut
    ''' <summary>
    ''' Reader for PC preview playback, released by StopPlayback.
    ''' </summary>
    Private _audioFileReader As AudioFileReader
    Private _currentSession As RadioSession
    ''' <summary>
    ''' These three are read from the "Radio" section at the start of each PlaySlotAsync call. They
    ''' decide which radio functions its Finally block switches off again.
    ''' </summary>
    Private useMON As Boolean
    Private MONNoAutoOff As Boolean
    Private DAXNoAutoOff As Boolean
    Private _playbackCts As CancellationTokenSource = Nothing

    ''' <summary>
    ''' TX render device, looked up by name for each transmission and released after it.
    ''' </summary>
    Private _cachedTxDevice As MMDevice
    ''' <summary>
    ''' Output to the default PC device for preview, kept apart from _audioOutputDevice so
    ''' StopPlayback can dispose it.
    ''' </summary>
    Private _pcOutputDevice As WasapiOut
    ''' <summary>
    ''' Polls the connection state every 250 ms in addition to the session events; started in Load
    ''' and stopped on closing.
    ''' </summary>
    Private ReadOnly _radioStateTimer As New System.Windows.Forms.Timer With {.Interval = 250}


    ''' <summary>
    ''' Throws on a missing runtime, since the handlers dereference _runtime.
    ''' </summary>
    Public Sub New(runtime As AppRuntime)
        Logger.Write("VoicekeyerForm.New")
        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))

        InitializeComponent()
        ' Key releases reach OnKeyUp from every control, for the local hotkeys.
        KeyPreview = True

        _runtime = runtime
    End Sub
    ''' <summary>
    ''' Shuts down in order. It stops the status timer so it can't act during teardown, then
    ''' finishes any recording so the WAV file is closed. It then cancels an auto-repeat, stops
    ''' playback and saves the window bounds, and finally detaches from the runtime and session
    ''' events.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Logger.Write("VoicekeyerForm.OnFormClosing")
        _radioStateTimer.Stop()
        _radioStateTimer.Dispose()
        StopRecording()
        ' After cancelling, the repeat loop's next ThrowIfCancellationRequested or Task.Delay ends
        ' it, and its Finally cleans up.
        _repeatCts?.Cancel()
        StopPlayback()
        SaveWindowPosition("Window_VoiceKeyer")
        ' The runtime and its session outlive this window, so it stops following the radio.
        RemoveHandler _runtime.RadioSessionChanged, AddressOf OnRadioSessionChanged
        If _currentSession IsNot Nothing Then RemoveHandler _currentSession.ConnectionStateChanged, AddressOf OnRadioConnectionChanged

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Setup order matters. The context menu must exist before CreateSlotButtons assigns it to each
    ''' button, and names and hotkeys need the buttons. The direct call to OnRadioSessionChanged
    ''' attaches to any session the runtime already has, so the label is right before the first
    ''' event.
    ''' </summary>
    Private Sub VoiceKeyerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Logger.Write("VoicekeyerForm.Load")
        InitializeContextMenu()
        CreateSlotButtons()
        LoadSlotNames()
        LoadSlotHotkeys()

        ' Each tick reads the connection from the current session, so UpdateRadioState also stops
        ' activity if the radio stops being ready without raising an event.
        AddHandler _radioStateTimer.Tick, Sub() UpdateRadioState(_currentSession IsNot Nothing AndAlso _currentSession.IsConnected)
        _radioStateTimer.Start()

        MenuStrip1.Renderer = New DarkMenuRenderer()
        Me.Text = Application.ProductName & " Profile: " & _runtime.ProfileName

        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)

        cbOnTop.BackColor = Color.SteelBlue
        cbOnTop.TrackOnColor = Color.LimeGreen
        cbOnTop.TrackOffColor = Color.DimGray
        cbOnTop.KnobColor = Color.White
        cbOnTop.BorderColor = Color.Black
        cbOnTop.BorderThickness = 0

        Logger.Write("VoicekeyerForm.Load: Restore size & position")
        RestoreWindowPosition("Window_VoiceKeyer")

        cbOnTop.Checked = _runtime.Config.GetBoolean("VoiceKeyer", "OnTop", False)
        Logger.Write("VoicekeyerForm.Load: OnTop=" & cbOnTop.Checked)
        If cbOnTop.Checked Then
            Me.TopMost = True
        Else
            Me.TopMost = False
        End If

        AddHandler _runtime.DonationStatusChanged, AddressOf OnDonationStatusChanged
        AddHandler _runtime.RadioSessionChanged, AddressOf OnRadioSessionChanged
        OnRadioSessionChanged(_runtime.RadioSession)

        CheckStoredDonationKey()
        Logger.Write("VoicekeyerForm.Load: Done")

    End Sub

    ''' <summary>
    ''' Finds the active render endpoint whose FriendlyName equals the "TxDevice" setting, taking
    ''' the first match if several share a name. The previous device is disposed first.
    ''' _cachedTxDevice stays Nothing when the setting is empty or no device matches, which
    ''' PlaySlotAsync turns into an error message.
    ''' </summary>
    Private Sub CacheTxDevice()
        _cachedTxDevice?.Dispose()
        _cachedTxDevice = Nothing
        Dim txName As String = _runtime.Config.GetValue("Audio", "TxDevice", "")
        If String.IsNullOrWhiteSpace(txName) Then
            Logger.Write("CacheTxDevice: no TxDevice configured")
            Exit Sub
        End If
        Using enumerator As New MMDeviceEnumerator()
            Dim devices = enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
            _cachedTxDevice = devices.FirstOrDefault(Function(device) device.FriendlyName = txName)
            If _cachedTxDevice Is Nothing Then
                Logger.Write("CacheTxDevice: device not found")
            Else
                Logger.Write("CacheTxDevice: " & _cachedTxDevice.FriendlyName & " [" & _cachedTxDevice.ID & "]")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads the stored callsign and key from the global config and checks them with
    ''' DonationService for this product name. A valid pair shows the upper-cased callsign instead
    ''' of the donation picture, and an incomplete pair shows the picture. An invalid pair is
    ''' erased, KeyValid is set to "0" and the picture is shown.
    ''' </summary>
    Private Sub CheckStoredDonationKey()
        Dim storedCallsign As String = _runtime.GlobalConf.GetValue("General", "KeyCallsign", "")
        Dim storedKeyValue As String = _runtime.GlobalConf.GetValue("General", "KeyValue", "")

        If String.IsNullOrWhiteSpace(storedCallsign) OrElse String.IsNullOrWhiteSpace(storedKeyValue) Then
            UpdateDonationUI(Nothing)
        Else
            Dim donationService As New DonationService()
            If donationService.ValidateKey(storedCallsign, storedKeyValue, Application.ProductName) Then
                UpdateDonationUI(storedCallsign)
            Else
                ' Key is invalid: clear it
                _runtime.GlobalConf.SetValue("General", "KeyCallsign", "")
                _runtime.GlobalConf.SetValue("General", "KeyValue", "")
                _runtime.GlobalConf.SetValue("General", "KeyValid", "0")
                UpdateDonationUI(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The runtime event may be raised off the UI thread, so the handler re-enters itself through
    ''' BeginInvoke before touching controls.
    ''' </summary>
    Private Sub OnDonationStatusChanged()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnDonationStatusChanged())
            Exit Sub
        End If

        CheckStoredDonationKey()
    End Sub

    Private Sub UpdateDonationUI(callsign As String)
        If String.IsNullOrEmpty(callsign) Then
            pbPaypal.Visible = True
            lblCallsign.Visible = False
        Else
            pbPaypal.Visible = False
            lblCallsign.Visible = True
            lblCallsign.Text = callsign.ToUpper()
        End If
    End Sub

    ''' <summary>
    ''' Moves the ConnectionStateChanged subscription from the old session to the new one, so only
    ''' the current session drives the label; a Nothing session shows disconnected. Runs on load for
    ''' the initial session and whenever the runtime swaps sessions, after being moved onto the UI
    ''' thread.
    ''' </summary>
    Private Sub OnRadioSessionChanged(newSession As RadioSession)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnRadioSessionChanged(newSession))
            Exit Sub
        End If
        If _currentSession IsNot Nothing Then RemoveHandler _currentSession.ConnectionStateChanged, AddressOf OnRadioConnectionChanged
        _currentSession = newSession
        If _currentSession IsNot Nothing Then
            AddHandler _currentSession.ConnectionStateChanged, AddressOf OnRadioConnectionChanged
            UpdateRadioState(_currentSession.IsConnected)
        Else
            UpdateRadioState(False)
        End If
    End Sub

    Private Sub OnRadioConnectionChanged(isConnected As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() UpdateRadioState(isConnected))
        Else
            UpdateRadioState(isConnected)
        End If
    End Sub

    ''' <summary>
    ''' Shows one of three states: ready for playback (green), connected but not ready, shown as
    ''' waiting for a TX slice (orange), and disconnected (red).
    ''' </summary>
    Private Sub UpdateRadioState(ByVal isConnected As Boolean)
        Dim isReadyForTx As Boolean = isConnected AndAlso _currentSession IsNot Nothing AndAlso _currentSession.IsReadyForPlayback

        ' A PC preview alone does not count here, so losing the radio doesn't interrupt playback
        ' on the PC.
        If Not isReadyForTx AndAlso (_repeatCts IsNot Nothing OrElse _audioOutputDevice IsNot Nothing) Then
            StopAllActivity()
        End If

        If isReadyForTx Then
            lblRadioState.BackColor = Color.DarkGreen
            lblRadioState.Text = "RADIO CONNECTED"
            lblRadioState.ForeColor = Color.White
        ElseIf isConnected Then
            lblRadioState.BackColor = Color.DarkOrange
            lblRadioState.Text = "WAITING FOR TX SLICE"
            lblRadioState.ForeColor = Color.Black
        Else
            lblRadioState.BackColor = Color.DarkRed
            lblRadioState.Text = "RADIO DISCONNECTED"
            lblRadioState.ForeColor = Color.White
        End If
    End Sub


    ''' <summary>
    ''' One menu shared by all slot buttons. Its handlers act on _contextSlotIndex, which
    ''' ContextMenu_Opening sets to the button that opened the menu.
    ''' </summary>
    Private Sub InitializeContextMenu()
        _contextMenu = New ContextMenuStrip()
        _contextMenu.Renderer = New DarkMenuRenderer()
        _contextMenu.BackColor = Color.FromArgb(64, 64, 64)
        _contextMenu.ForeColor = Color.WhiteSmoke

        Dim renameItem As New ToolStripMenuItem("Rename")
        Dim recordItem As New ToolStripMenuItem("Record")
        Dim playPcItem As New ToolStripMenuItem("Play on PC")
        Dim folderOpen As New ToolStripMenuItem("Open folder")

        Dim assignHotkeyItem As New ToolStripMenuItem("Assign hot-key...")
        assignHotkeyItem.Image = My.Resources.Keyboard50
        Dim audioImportItem As New ToolStripMenuItem("Audio import...")
        Dim autoRepeatConfigItem, autoRepeatPlayItem As ToolStripMenuItem
        autoRepeatConfigItem = New ToolStripMenuItem("Configure auto-repeat...")
        autoRepeatConfigItem.Image = My.Resources.AutoRepeat
        autoRepeatPlayItem = New ToolStripMenuItem("Play repeat")
        autoRepeatPlayItem.Image = My.Resources.AutoRepeat
        ' The Name lets ContextMenu_Opening find this item and load the slot's saved state; a
        ' click writes the checked state back to that slot's section.
        Dim normalizeVolumeItem As New ToolStripMenuItem("Normalize volume (-3 dBFS)") With {
            .Name = "NormalizeVolume",
            .CheckOnClick = True,
            .ToolTipText = "Peak normalization for PC and TX playback; maximum boost +12 dB. Applies on next playback."
        }
        AddHandler normalizeVolumeItem.Click, Sub() _runtime.Config.SetBoolean("Slot" & _contextSlotIndex, "NormalizeVolume", normalizeVolumeItem.Checked)

        AddHandler autoRepeatConfigItem.Click, Sub() ConfigureAutoRepeat(_contextSlotIndex)
        AddHandler autoRepeatPlayItem.Click, Sub()
                                                 Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(candidate) candidate.SlotIndex = _contextSlotIndex)
                                                 If button IsNot Nothing Then SlotRepeat_Click(button, EventArgs.Empty)
                                             End Sub

        audioImportItem.Image = My.Resources.AudioImport
        AddHandler audioImportItem.Click, AddressOf ContextAudioImport_Click
        AddHandler assignHotkeyItem.Click, AddressOf ContextAssignHotkey_Click
        playPcItem.Image = My.Resources.play
        recordItem.Image = My.Resources.record
        renameItem.Image = My.Resources.rename
        folderOpen.Image = My.Resources.folderopen

        AddHandler renameItem.Click, AddressOf ContextRename_Click
        AddHandler recordItem.Click, AddressOf ContextRecord_Click
        AddHandler playPcItem.Click, AddressOf ContextPlay_Click
        AddHandler folderOpen.Click, AddressOf ContextFolderOpen_Click
        AddHandler _contextMenu.Opening, AddressOf ContextMenu_Opening

        _contextMenu.Items.Add(renameItem)
        _contextMenu.Items.Add(recordItem)
        _contextMenu.Items.Add(playPcItem)
        _contextMenu.Items.Add(audioImportItem)
        _contextMenu.Items.Add(folderOpen)
        _contextMenu.Items.Add(assignHotkeyItem)
        _contextMenu.Items.Add(autoRepeatPlayItem)
        _contextMenu.Items.Add(autoRepeatConfigItem)
        _contextMenu.Items.Add(normalizeVolumeItem)
    End Sub

    ''' <summary>
    ''' Builds 20 buttons in a 2-by-10 grid, numbered row by row from 1: row 0, column 0 is slot 1,
    ''' and row 1, column 0 is slot 11. The list order matches slot order, which LoadSlotNames
    ''' relies on. Each button opens the shared context menu and goes through SlotButton_Click on a
    ''' click.
    ''' </summary>
    Private Sub CreateSlotButtons()
        TableLayoutPanel1.Controls.Clear()
        _buttons.Clear()

        Dim slotIndex As Integer = 1

        For row As Integer = 0 To 1
            For col As Integer = 0 To 9

                Dim button As New VoiceKeyerSlotButton() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(2),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(45, 45, 48),
            .ForeColor = Color.White,
            .ContextMenuStrip = _contextMenu,
            .SlotIndex = slotIndex
        }
                button.SetIdleText("Slot " & slotIndex)
                ' A stored RepeatCount above 0 marks the slot as already set up for auto-repeat.
                button.RepeatConfigured = _runtime.Config.GetInteger("Slot" & slotIndex, "RepeatCount", 0) > 0
                AddHandler button.RepeatClicked, AddressOf SlotRepeat_Click

                button.FlatAppearance.BorderSize = 0

                button.FlatAppearance.MouseOverBackColor = Color.Empty
                button.FlatAppearance.MouseDownBackColor = Color.Empty
                button.Cursor = Cursors.Hand

                ToolTip1.SetToolTip(button, "Right click for options")

                AddHandler button.Click, AddressOf SlotButton_Click

                TableLayoutPanel1.Controls.Add(button, col, row)
                _buttons.Add(button)

                slotIndex += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Index slotIndex - 1 works because CreateSlotButtons adds the buttons in slot order starting
    ''' at 1.
    ''' </summary>
    Private Sub LoadSlotNames()
        Dim slotCount As Integer = _buttons.Count
        If _runtime?.Config Is Nothing Then Return
        For slotIndex As Integer = 1 To slotCount
            Dim slotName As String = _runtime.Config.GetSlotName(slotIndex)
            _buttons(slotIndex - 1).SetIdleText(slotName)
        Next
    End Sub

    ''' <summary>
    ''' Imports a WAV file as the right-clicked slot's recording. It refuses while anything records
    ''' or plays, checks that the file has data and yields samples, and asks for a title. It then
    ''' copies the file into the profile folder as slot&lt;n&gt;.wav and updates the slot's file
    ''' entry and name. Every exit, including cancelled dialogs, runs the Finally block.
    ''' </summary>
    Private Sub ContextAudioImport_Click(sender As Object, e As EventArgs)
        Dim slot As Integer = _contextSlotIndex
        Dim target As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(b) b.SlotIndex = slot)
        If target Is Nothing Then Return

        If _activeRecordingSlot.HasValue OrElse _buttons.Any(Function(b) b.State <> SlotState.Idle) Then
            MessageBox.Show(Me, "Please stop recording or playback before importing audio.", "Audio import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Blocks hotkeys while the file and title dialogs are open.
        _editingHotkey = True
        Dim stagedFile As String = Nothing
        Try
            Using dialog As New OpenFileDialog()
                dialog.Title = "Import audio into slot " & slot
                dialog.Filter = "WAV audio (*.wav)|*.wav"
                dialog.CheckFileExists = True
                dialog.Multiselect = False
                dialog.RestoreDirectory = True
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                ' Two checks run here. The data chunk must not be empty, and a first read of up to
                ' 1024 sample frames through AudioFileReader must return samples. A file that
                ' opens but yields nothing is therefore rejected here, not at playback.
                Using header As New WaveFileReader(dialog.FileName)
                    If header.Length = 0 Then Throw New InvalidDataException("The WAV file contains no audio.")
                End Using
                Using reader As New AudioFileReader(dialog.FileName)
                    ' Sized for 1024 frames across all channels, for example 2048 floats for
                    ' stereo.
                    Dim sample(reader.WaveFormat.Channels * 1024 - 1) As Single
                    If reader.Read(sample, 0, sample.Length) = 0 Then Throw New InvalidDataException("The WAV file contains no playable audio.")
                End Using

                Using dlg As New RenameSlotDialog(Path.GetFileNameWithoutExtension(dialog.FileName))
                    dlg.Text = "Import audio - Slot " & slot & " title"
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                    Dim slotName As String = dlg.SlotName
                    If String.IsNullOrWhiteSpace(slotName) Then Exit Sub

                    Dim targetFile As String = "slot" & slot & ".wav"
                    Dim destinationPath As String = Path.Combine(_runtime.ProfilePath, targetFile)
                    ' When the chosen file already is the slot file, the copy is skipped, but the
                    ' name and config are still updated.
                    If Not String.Equals(Path.GetFullPath(dialog.FileName), Path.GetFullPath(destinationPath), StringComparison.OrdinalIgnoreCase) Then
                        ' The copy first goes to a temporary file in the same folder, so the
                        ' existing slot file is replaced only after the whole copy has succeeded.
                        ' File.Replace swaps it in when a destination exists, and File.Move is
                        ' used otherwise.
                        stagedFile = Path.Combine(_runtime.ProfilePath, Guid.NewGuid().ToString("N") & ".tmp")
                        File.Copy(dialog.FileName, stagedFile)
                        If File.Exists(destinationPath) Then
                            File.Replace(stagedFile, destinationPath, Nothing)
                        Else
                            File.Move(stagedFile, destinationPath)
                        End If
                        ' Cleared after the move so the Finally block doesn't delete a file that
                        ' is now the slot's audio.
                        stagedFile = Nothing
                    End If

                    _runtime.Config.SetValue("Slot" & slot, "File", targetFile)
                    _runtime.Config.SetSlotName(slot, dlg.SlotName)
                    target.SetIdleText(dlg.SlotName)
                    Logger.Write("Audio import: slot " & slot & " -> " & destinationPath)
                End Using
            End Using
        Catch ex As Exception
            Logger.Write("Audio import ERROR: " & ex.ToString())
            MessageBox.Show(Me, "Audio import failed: " & ex.Message, "Audio import", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _editingHotkey = False
            ' A staged copy left behind by a failure is removed; errors while deleting it are
            ' ignored so they don't hide the original error.
            If stagedFile IsNot Nothing Then
                Try
                    File.Delete(stagedFile)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Records which slot button opened the menu and loads that slot's normalize setting into its
    ''' check item; opening from any other control is cancelled.
    ''' </summary>
    Private Sub ContextMenu_Opening(sender As Object, e As CancelEventArgs)
        Dim ctx = CType(sender, ContextMenuStrip)
        Dim slotBtn As VoiceKeyerSlotButton = TryCast(ctx.SourceControl, VoiceKeyerSlotButton)
        If slotBtn Is Nothing Then
            e.Cancel = True
        Else
            _contextSlotIndex = slotBtn.SlotIndex
            DirectCast(_contextMenu.Items("NormalizeVolume"), ToolStripMenuItem).Checked = _runtime.Config.GetBoolean("Slot" & _contextSlotIndex, "NormalizeVolume", False)
        End If
    End Sub
    ''' <summary>
    ''' Name and config change only after OK with a name that is not blank.
    ''' </summary>
    Private Sub ContextRename_Click(sender As Object, e As EventArgs)
        Dim buttonControl = _buttons.FirstOrDefault(Function(b) b.SlotIndex = _contextSlotIndex)
        If buttonControl Is Nothing Then Exit Sub

        Using dlg As New RenameSlotDialog(_runtime.Config.GetSlotName(_contextSlotIndex))
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim newText As String = dlg.SlotName
            If String.IsNullOrWhiteSpace(newText) Then Exit Sub
            buttonControl.SetIdleText(newText)
            _runtime.Config?.SetSlotName(_contextSlotIndex, newText)
        End Using
    End Sub

    Private Sub ContextRecord_Click(sender As Object, e As EventArgs)
        ToggleRecording(_contextSlotIndex)
    End Sub

    ''' <summary>
    ''' Works as a toggle: if any slot is busy it stops everything instead of starting a preview.
    ''' Slot indexes start at 1, so 0 means no slot was picked from the menu.
    ''' </summary>
    Private Sub ContextPlay_Click(sender As Object, e As EventArgs)
        If _contextSlotIndex <= 0 Then Exit Sub
        If _buttons.Any(Function(b) b.State <> SlotState.Idle) Then
            StopAllActivity()
            Exit Sub
        End If
        PlaySlotOnPC(_contextSlotIndex)
    End Sub
    ''' <summary>
    ''' Opens the profile folder with the slot's file selected, or just the folder when the file
    ''' doesn't exist yet.
    ''' </summary>
    Private Sub ContextFolderOpen_Click(sender As Object, e As EventArgs)
        If _contextSlotIndex <= 0 Then Exit Sub
        Dim relativeFilePath As String = _runtime.Config.GetSlotFile(_contextSlotIndex)
        Dim fullPath As String = Path.Combine(_runtime.ProfilePath, relativeFilePath)
        If File.Exists(fullPath) Then
            Process.Start("explorer.exe", "/select,""" & fullPath & """")
        Else
            Process.Start("explorer.exe", _runtime.ProfilePath)
        End If
    End Sub
    ''' <summary>
    ''' Previews a slot on the default multimedia output; a preview already running is stopped and
    ''' replaced. Peak normalisation is applied when the slot's NormalizeVolume is set. Errors stop
    ''' playback and are logged and shown.
    ''' </summary>
    Private Sub PlaySlotOnPC(slotIndex As Integer)
        If _runtime?.Config Is Nothing Then Return
        Dim fileName As String = _runtime.Config.GetSlotFile(slotIndex)
        Dim slotFile As String = Path.Combine(_runtime.ProfilePath, fileName)
        If Not File.Exists(slotFile) Then Exit Sub

        Try
            Dim enumerator As New MMDeviceEnumerator()
            Dim defaultDevice As MMDevice = enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            enumerator.Dispose()
            If defaultDevice Is Nothing Then Exit Sub

            If _pcOutputDevice IsNot Nothing Then
                Try
                    _pcOutputDevice.Stop()
                    _pcOutputDevice.Dispose()
                Catch
                End Try
                _pcOutputDevice = Nothing
            End If

            _audioFileReader = New AudioFileReader(slotFile)
            _pcOutputDevice = New WasapiOut(defaultDevice, AudioClientShareMode.Shared, False, 100)
            _pcOutputDevice.Init(PeakNormalizer.Prepare(_audioFileReader, _runtime.Config.GetBoolean("Slot" & slotIndex, "NormalizeVolume", False)))

            ' PlaybackStopped may arrive off the UI thread, so cleanup is posted with BeginInvoke.
            ' When StopPlayback itself raised the event, the queued call finds the fields already
            ' Nothing and only resets PcPlaying buttons.
            AddHandler _pcOutputDevice.PlaybackStopped, Sub()
                                                            Me.BeginInvoke(Sub() StopPlayback())
                                                        End Sub

            Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(b) b.SlotIndex = slotIndex)
            If button IsNot Nothing Then button.State = SlotState.PcPlaying
            _pcOutputDevice.Play()
        Catch ex As Exception
            StopPlayback()
            Logger.Write("PC playback ERROR: " & ex.ToString())
            MessageBox.Show(Me, "PC audio playback failed: " & ex.Message, "PC audio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Recording on the slot that is already recording stops it. On another slot the current
    ''' recording is finished before the new one starts, so only one recording exists at a time.
    ''' </summary>
    Private Sub ToggleRecording(slotIndex As Integer)
        If _activeRecordingSlot.HasValue Then
            If _activeRecordingSlot.Value = slotIndex Then
                StopRecording()
                Exit Sub
            Else
                StopRecording()
            End If
        End If

        StartRecording(slotIndex)
    End Sub

    ''' <summary>
    ''' Records from the configured capture device, matched by FriendlyName among active capture
    ''' endpoints, into the slot's file as 48 kHz 16-bit mono. Any existing file is deleted first.
    ''' The DataAvailable handler appends each captured buffer until StopRecording runs.
    ''' </summary>
    Private Sub StartRecording(slotIndex As Integer)
        If _runtime?.Config Is Nothing Then Return

        Dim deviceName As String = _runtime.Config.GetValue("Audio", "RecordDevice", "")
        If String.IsNullOrWhiteSpace(deviceName) Then
            MessageBox.Show("No recording device configured.")
            Exit Sub
        End If

        Dim enumerator As New MMDeviceEnumerator()
        Dim devices = enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
        Dim targetDevice As MMDevice = devices.FirstOrDefault(Function(dev) dev.FriendlyName = deviceName)
        enumerator.Dispose()

        If targetDevice Is Nothing Then
            MessageBox.Show("Configured recording device not found.")
            Exit Sub
        End If

        Dim fileName As String = _runtime.Config.GetSlotFile(slotIndex)
        Dim slotFile As String = Path.Combine(_runtime.ProfilePath, fileName)
        If File.Exists(slotFile) Then
            File.Delete(slotFile)
        End If

        Dim format As New WaveFormat(48000, 16, 1)
        _audioCaptureDevice = New WasapiCapture(targetDevice)
        ' The capture is asked for the writer's format because the handler copies buffers to the
        ' file without converting them.
        _audioCaptureDevice.WaveFormat = format
        _waveWriter = New WaveFileWriter(slotFile, format)

        AddHandler _audioCaptureDevice.DataAvailable, Sub(s, args)
                                                          _waveWriter.Write(args.Buffer, 0, args.BytesRecorded)
                                                      End Sub

        ' Set before starting, so the error path can call StopRecording, which does nothing when
        ' no slot is marked.
        _activeRecordingSlot = slotIndex
        Try
            _audioCaptureDevice.StartRecording()
        Catch ex As Exception
            ' A device that does not start is closed again, with the slot's file.
            StopRecording()
            MessageBox.Show(Me, "Recording failed: " & ex.Message, "Recording", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(b) b.SlotIndex = slotIndex)
        If button IsNot Nothing Then
            button.State = SlotState.Recording
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no recording is active. Otherwise it marks the button idle and clears the
    ''' slot. It then stops and disposes the capture before the writer, so no further buffers are
    ''' written; disposing the writer completes the WAV file.
    ''' </summary>
    Private Sub StopRecording()
        If Not _activeRecordingSlot.HasValue Then Exit Sub
        Dim slotIndex As Integer = _activeRecordingSlot.Value

        Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(b) b.SlotIndex = slotIndex)
        If button IsNot Nothing Then
            button.State = SlotState.Idle
        End If

        _activeRecordingSlot = Nothing
        If _audioCaptureDevice IsNot Nothing Then
            Try
                _audioCaptureDevice.StopRecording()
            Catch
            End Try
            _audioCaptureDevice.Dispose()
            _audioCaptureDevice = Nothing
        End If

        If _waveWriter IsNot Nothing Then
            _waveWriter.Dispose()
            _waveWriter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops the TX output without disposing it: stopping raises PlaybackStopped in PlaySlotAsync,
    ''' which ends its wait, and its Finally disposes the device. The PC output and reader are
    ''' disposed here and PcPlaying buttons become idle. TxPlaying buttons are reset by
    ''' PlaySlotAsync and its callers.
    ''' </summary>
    Private Sub StopPlayback()
        If _audioOutputDevice IsNot Nothing Then
            Try
                _audioOutputDevice.Stop()
            Catch
            End Try
        End If
        If _pcOutputDevice IsNot Nothing Then
            Try
                _pcOutputDevice.Stop()
                _pcOutputDevice.Dispose()
            Catch
            End Try
            _pcOutputDevice = Nothing
        End If
        If _audioFileReader IsNot Nothing Then
            _audioFileReader.Dispose()
            _audioFileReader = Nothing
        End If
        For Each button As VoiceKeyerSlotButton In _buttons
            If button.State = SlotState.PcPlaying Then button.State = SlotState.Idle
        Next
    End Sub

    ''' <summary>
    ''' Common stop for clicks, hotkeys and loss of the radio. It cancels any auto-repeat, stops
    ''' recording and all playback, and shows every button idle at once, even while the async
    ''' playback code is still unwinding.
    ''' </summary>
    Private Sub StopAllActivity()
        _repeatCts?.Cancel()

        If _playbackCts IsNot Nothing Then
            Try
                _playbackCts.Cancel()
            Catch
            End Try
        End If

        If _activeRecordingSlot.HasValue Then StopRecording()
        StopPlayback()

        For Each button As VoiceKeyerSlotButton In _buttons
            button.State = SlotState.Idle
        Next
    End Sub

    ''' <summary>
    ''' Width and Height default to -1, so the window is not moved or resized until a size has been
    ''' saved; a saved maximized state is applied after the bounds.
    ''' </summary>
    Private Sub RestoreWindowPosition(sectionName As String)
        If _runtime?.Config Is Nothing Then Return

        Dim savedLeft As Integer = _runtime.Config.GetInteger(sectionName, "Left", -1)
        Dim savedTop As Integer = _runtime.Config.GetInteger(sectionName, "Top", -1)
        Dim savedWidth As Integer = _runtime.Config.GetInteger(sectionName, "Width", -1)
        Dim savedHeight As Integer = _runtime.Config.GetInteger(sectionName, "Height", -1)
        Dim stateText As String = _runtime.Config.GetValue(sectionName, "State", "Normal")

        If savedWidth > 0 AndAlso savedHeight > 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Left = savedLeft
            Me.Top = savedTop
            Me.Width = savedWidth
            Me.Height = savedHeight
        End If

        If stateText = "Maximized" Then
            Me.WindowState = FormWindowState.Maximized
        End If
    End Sub
    ''' <summary>
    ''' Uses RestoreBounds when the window is maximized or minimized, so the stored size is the
    ''' normal-state size. A minimized window is saved with the state "Normal".
    ''' </summary>
    Private Sub SaveWindowPosition(sectionName As String)
        If _runtime?.Config Is Nothing Then Return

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

    Private Sub ToolStripMenuItemShowMain_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemShowMain.Click
        _runtime.ShowMain()
    End Sub

    Private Sub ToolStripMenuItemExit_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemExit.Click
        _runtime.ExitApplication()
    End Sub

    Private Sub cbOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnTop.CheckedChanged
        _runtime.Config.SetBoolean("VoiceKeyer", "OnTop", cbOnTop.Checked)
        If cbOnTop.Checked Then
            Me.TopMost = True
        Else
            Me.TopMost = False
        End If
    End Sub

    ''' <summary>
    ''' Layout fires whenever the grid changes size; button fonts and details follow the cell size.
    ''' </summary>
    Private Sub TableLayoutPanel1_Layout(sender As Object, e As LayoutEventArgs) Handles TableLayoutPanel1.Layout
        AdjustButtonFontSize()
    End Sub

    Private _isAdjustingFont As Boolean = False
    ''' <summary>
    ''' The guard stops recursion, since changing fonts can raise Layout again. All buttons get the
    ''' same DetailsAllowed value: if any button lacks room, none shows details.
    ''' </summary>
    Private Sub AdjustButtonFontSize()
        If _isAdjustingFont Then Return
        _isAdjustingFont = True

        Try
            If _buttons Is Nothing OrElse _buttons.Count = 0 Then Return

            'Find whether all Buttons have room for state details or not.
            Dim detailsAllowed As Boolean = _buttons.All(Function(button) button.HasRoomForDetails)

            For Each button In _buttons
                'Set detailsAllowed to the buttons
                button.DetailsAllowed = detailsAllowed
                button.AdjustFontSize()
            Next
        Finally
            _isAdjustingFont = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the link with the shell's default handler; a failure is reported in a message box.
    ''' </summary>
    Private Sub pbDonate_Click(sender As Object, e As EventArgs) Handles pbPaypal.Click
        Dim donateUrl As String = "https://www.paypal.com/donate/?business=YOUR_PAYPAL_BUSINESS_ID&no_recurring=0&item_name=FlexVoicekeyer&currency_code=EUR"
        Try
            Dim psi As New ProcessStartInfo(donateUrl) With {
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Error opening URL: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A click while anything transmits, previews or repeats, or while this button is busy, only
    ''' stops everything. Otherwise StopAllActivity still runs, to end a recording on another slot,
    ''' and the radio must be ready. The button is then marked TxPlaying and PlaySlotAsync transmits
    ''' the slot. The Finally resets the button unless it has been disposed.
    ''' </summary>
    Private Async Sub SlotButton_Click(sender As Object, e As EventArgs)
        Logger.Write("btn clicked")
        Dim button As VoiceKeyerSlotButton = DirectCast(sender, VoiceKeyerSlotButton)
        Dim slotIndex As Integer = button.SlotIndex

        If _repeatCts IsNot Nothing OrElse _audioOutputDevice IsNot Nothing OrElse _buttons.Any(Function(b) b.State = SlotState.TxPlaying OrElse b.State = SlotState.PcPlaying) Then
            StopAllActivity()
            Exit Sub
        End If

        If button.State <> SlotState.Idle Then
            StopAllActivity()
            Exit Sub
        End If

        StopAllActivity()

        If _runtime?.RadioSession Is Nothing Then Exit Sub

        If Not _runtime.RadioSession.IsReadyForPlayback Then
            MessageBox.Show(Me, "Connect SmartSDR to the radio and select a TX slice before playback.", "Radio not ready", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        button.State = SlotState.TxPlaying
        ' Yields so the TxPlaying state is painted before the radio work starts.
        Await Task.Yield()

        Logger.Write("Await PlaySlotAsync")
        Try
            Await PlaySlotAsync(slotIndex)
        Finally
            If Not button.IsDisposed Then
                button.State = SlotState.Idle
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Transmits one slot and returns True only if the file played to its end. False covers a
    ''' cancelled repeat, a missing radio or config, an unready session, a missing file, a session
    ''' change and errors, which are shown in a message box. The order is MON if enabled, DAX, the
    ''' TX device, MOX on, then play; Finally switches DAX, MOX and MON off as configured, releases
    ''' the devices and sets the button idle.
    ''' </summary>
    Private Async Function PlaySlotAsync(slotIndex As Integer) As Task(Of Boolean)
        Logger.Write("PlaySlotAsync: Start")

        Await Task.Yield()

        ' Lets a cancelled auto-repeat end without keying the radio.
        If _repeatCts IsNot Nothing AndAlso _repeatCts.IsCancellationRequested Then Return False
        If _runtime?.RadioSession Is Nothing Then Return False
        If _runtime.Config Is Nothing Then Return False

        Dim session As RadioSession = _runtime.RadioSession

        If Not session.IsReadyForPlayback Then Return False


        Dim fileName As String = _runtime.Config.GetSlotFile(slotIndex)
        Dim fullPath As String = Path.Combine(_runtime.ProfilePath, fileName)

        useMON = _runtime.Config.GetBoolean("Radio", "UseMON", False)
        Logger.Write("VoicekeyerForm.Load: UseMON=" & useMON)

        MONNoAutoOff = _runtime.Config.GetBoolean("Radio", "MONNoAutoOff", False)
        Logger.Write("VoicekeyerForm.Load: MONNoAutoOff=" & MONNoAutoOff)

        DAXNoAutoOff = _runtime.Config.GetBoolean("Radio", "DAXNoAutoOff", False)
        Logger.Write("VoicekeyerForm.Load: DAXNoAutoOff=" & DAXNoAutoOff)

        If Not File.Exists(fullPath) Then
            Logger.Write("PlaySlotAsync: file not found")
            Return False
        End If

        Try
            CacheTxDevice()
            ' Thrown inside the Try, so the user sees the message and the Finally still resets the
            ' radio state.
            If _cachedTxDevice Is Nothing Then Throw New InvalidOperationException("The selected TX audio device is unavailable. Please select an active TX device in the main window.")
            Logger.Write("PlaySlotAsync: Before Mon")
            If useMON Then _runtime.RadioSession.SetMon(True)
            Logger.Write("PlaySlotAsync: After Mon")
            Logger.Write("PlaySlotAsync: Before Dax")
            _runtime.RadioSession.SetDax(True)
            Logger.Write("PlaySlotAsync: After Dax")
            Logger.Write("PlaySlotAsync: Before read audiofile")
            Using audioFile As New AudioFileReader(fullPath)
                ' Uses 40 ms of output latency for TX, against 100 ms for the PC preview.
                _audioOutputDevice = New WasapiOut(_cachedTxDevice, AudioClientShareMode.Shared, False, 40)
                _audioOutputDevice.Init(PeakNormalizer.Prepare(audioFile, _runtime.Config.GetBoolean("Slot" & slotIndex, "NormalizeVolume", False)))
                ' MOX goes on after the output is initialised and just before playback starts.
                _runtime.RadioSession.SetMox(True)
                Dim playbackCompletion As New TaskCompletionSource(Of Boolean)()
                ' The completion source turns the device's PlaybackStopped event into an awaitable
                ' result and carries a device error as an exception. It completes both at the end
                ' of the file and when StopPlayback stops the device.
                AddHandler _audioOutputDevice.PlaybackStopped, Sub(sender As Object, args As StoppedEventArgs)
                                                                   If args.Exception IsNot Nothing Then
                                                                       playbackCompletion.TrySetException(args.Exception)
                                                                   Else
                                                                       playbackCompletion.TrySetResult(True)
                                                                   End If
                                                               End Sub
                _audioOutputDevice.Play()

                ' Upper limit is the clip length plus 5 seconds, so a 12 s clip may run until 17 s
                ' before a TimeoutException. The loop wakes at least every 100 ms to check that
                ' the same session is still ready. If not, it stops the device and returns False,
                ' leaving the radio cleanup to Finally.
                Dim playbackDeadline As DateTime = DateTime.UtcNow.Add(audioFile.TotalTime).AddSeconds(5)
                While Not playbackCompletion.Task.IsCompleted
                    Await Task.WhenAny(playbackCompletion.Task, Task.Delay(100))
                    If Not session.IsReadyForPlayback OrElse _runtime.RadioSession IsNot session Then
                        _audioOutputDevice.Stop()
                        Return False
                    End If
                    If DateTime.UtcNow > playbackDeadline Then
                        Throw New TimeoutException("Audio playback did not finish within the expected time.")
                    End If
                End While

                ' Awaited again so that a device error stored in the task is thrown into the
                ' Catch.
                Await playbackCompletion.Task

            End Using
            Logger.Write("PlaySlotAsync: after read audiofile")
            Logger.Write("PlaySlotAsync: Mox true")
            Logger.Write("PlaySlotAsync: play")
            Logger.Write("PlaySlotAsync: after play")
            Logger.Write("PlaySlotAsync: stop play")
            _audioOutputDevice.Stop()
            Return True
        Catch ex As Exception
            Logger.Write("PlaySlotAsync ERROR: " & ex.Message)
            MessageBox.Show(Me, "TX audio playback failed: " & ex.Message, "TX audio", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            Logger.Write("PlaySlotAsync: Finally")
            If _playbackCts IsNot Nothing Then
                _playbackCts.Dispose()
                _playbackCts = Nothing
            End If

            ' Each switch-off step is wrapped separately, so one failing call doesn't skip the
            ' others. DAX and MON stay on when their NoAutoOff settings are True.
            If _runtime?.RadioSession IsNot Nothing Then
                Logger.Write("PlaySlotAsync: Finally Radiosession not nothing")
                Try
                    If Not DAXNoAutoOff Then _runtime.RadioSession.SetDax(False)
                Catch
                End Try

                Try
                    Logger.Write("PlaySlotAsync: Finally try mox false")
                    _runtime.RadioSession.SetMox(False)
                    Logger.Write("PlaySlotAsync: Finally tried mox false")

                Catch
                End Try
                If useMON Then
                    Try
                        If Not MONNoAutoOff Then _runtime.RadioSession.SetMon(False)
                    Catch
                    End Try
                End If
            End If

            ' Both devices are released, so the next transmission looks up the TX device again;
            ' StopPlayback then also clears any PC preview and reader.
            _audioOutputDevice?.Dispose()
            _audioOutputDevice = Nothing
            _cachedTxDevice?.Dispose()
            _cachedTxDevice = Nothing

            StopPlayback()

            Dim button As VoiceKeyerSlotButton = _buttons.FirstOrDefault(Function(b) b.SlotIndex = slotIndex)
            If button IsNot Nothing Then
                button.State = SlotState.Idle
            End If

        End Try
    End Function

    ''' <summary>
    ''' Stops everything, then waits up to 2 s, checking every 20 ms, for PlaySlotAsync and any
    ''' auto-repeat to release _audioOutputDevice and _repeatCts. After the limit it returns without
    ''' an error even if they haven't.
    ''' </summary>
    Friend Async Function StopForDisconnectAsync() As Task
        StopAllActivity()

        Dim stopWatch As Stopwatch = Stopwatch.StartNew()
        While (_audioOutputDevice IsNot Nothing OrElse _repeatCts IsNot Nothing) AndAlso stopWatch.ElapsedMilliseconds < 2000
            Await Task.Delay(20)
        End While
    End Function

    ''' <summary>
    ''' Holds a value while an auto-repeat runs; entry points treat that as busy.
    ''' </summary>
    Private _repeatCts As CancellationTokenSource
    ''' <summary>
    ''' True only during the pause between repeat plays; read by RepeatTransmitStateChanged.
    ''' </summary>
    Private _repeatWaiting As Boolean

    ''' <summary>
    ''' Plays a slot RepeatCount times with RepeatPauseSeconds between plays; 3 plays with 5 s give
    ''' play, pause, play, pause, play. A click while anything plays stops it, and with no count
    ''' configured the setup dialog opens instead. The loop ends early on cancellation, a failed or
    ''' interrupted play, a changed or unready session, or the radio still transmitting after a
    ''' play. Finally detaches the transmit handler, clears _repeatCts and resets the button.
    ''' </summary>
    Private Async Sub SlotRepeat_Click(sender As Object, e As EventArgs)
        Dim button As VoiceKeyerSlotButton = DirectCast(sender, VoiceKeyerSlotButton)
        If _repeatCts IsNot Nothing OrElse _audioOutputDevice IsNot Nothing OrElse _buttons.Any(Function(b) b.State = SlotState.TxPlaying OrElse b.State = SlotState.PcPlaying) Then
            StopAllActivity()
            Exit Sub
        End If
        ' Reached only when a slot is busy in some other way, such as recording; that activity is
        ' left running.
        If _buttons.Any(Function(b) b.State <> SlotState.Idle) Then Exit Sub

        Dim section As String = "Slot" & button.SlotIndex
        Dim playCount As Integer = _runtime.Config.GetInteger(section, "RepeatCount", 0)
        If playCount < 1 Then
            ConfigureAutoRepeat(button.SlotIndex)
            Exit Sub
        End If
        If _runtime.RadioSession Is Nothing OrElse Not _runtime.RadioSession.IsConnected Then Exit Sub

        Dim session As RadioSession = _runtime.RadioSession
        If Not session.IsReadyForPlayback Then
            MessageBox.Show(Me, "Connect SmartSDR to the radio and select a TX slice before playback.", "Radio not ready", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' A transmission already in progress on the radio means the repeat doesn't start.
        If session.IsTransmitting Then Exit Sub

        ' Limits the pause to 0 to 3600 s and the play count to 999.
        Dim pauseSeconds As Integer = Math.Max(0, Math.Min(3600, _runtime.Config.GetInteger(section, "RepeatPauseSeconds", 5)))
        playCount = Math.Min(999, playCount)
        Dim cancellationTokenSource As New CancellationTokenSource()
        _repeatCts = cancellationTokenSource
        ' Subscribed only for the life of this repeat and removed in Finally.
        AddHandler session.TransmitStateChanged, AddressOf RepeatTransmitStateChanged
        button.RepeatActive = True
        Try
            For play As Integer = 1 To playCount
                cancellationTokenSource.Token.ThrowIfCancellationRequested()
                ' Checked again before each play, because the pause can last many minutes.
                If IsDisposed OrElse _runtime.RadioSession Is Nothing OrElse Not _runtime.RadioSession.IsConnected OrElse _runtime.RadioSession IsNot session OrElse Not session.IsReadyForPlayback OrElse session.IsTransmitting Then Exit For

                Volatile.Write(_repeatWaiting, False)
                button.RepeatPauseRemaining = -1
                button.State = SlotState.TxPlaying
                Logger.Write("Auto-repeat: slot " & button.SlotIndex & ", play " & play & "/" & playCount)

                If Not Await PlaySlotAsync(button.SlotIndex) Then Exit For
                cancellationTokenSource.Token.ThrowIfCancellationRequested()

                If play < playCount Then
                    ' PlaySlotAsync set the button idle in its Finally. It is set back to
                    ' TxPlaying so the button still shows the repeat as busy during the pause,
                    ' with RepeatPauseRemaining starting at 1.
                    button.State = SlotState.TxPlaying
                    button.RepeatPauseRemaining = 1
                    ' Waits up to 3 s, polling every 20 ms, for the radio to report receive after
                    ' MOX was dropped, so the pause counts from the actual key-up.
                    Dim keyUpWatch As Stopwatch = Stopwatch.StartNew()
                    While session.IsTransmitting AndAlso session.IsConnected AndAlso keyUpWatch.ElapsedMilliseconds < 3000
                        Await Task.Delay(20, cancellationTokenSource.Token)
                    End While

                    If Not session.IsConnected OrElse session.IsTransmitting Then
                        Logger.Write("Auto-repeat: stopped; radio did not return to receive")
                        Exit For
                    End If

                    ' From here on, a transmission start cancels the repeat through
                    ' RepeatTransmitStateChanged. The check right after catches a transmission
                    ' that began before the flag was set.
                    Volatile.Write(_repeatWaiting, True)
                    If session.IsTransmitting Then Exit For

                    Dim pauseMilliseconds As Integer = pauseSeconds * 1000
                    Dim watch As Stopwatch = Stopwatch.StartNew()
                    While watch.ElapsedMilliseconds < pauseMilliseconds
                        cancellationTokenSource.Token.ThrowIfCancellationRequested()
                        ' Fraction of the pause still left, running from 1 down to 0; with a 5 s
                        ' pause and 2 s elapsed it is 0.6. Each wait is at most 40 ms, never runs
                        ' past the end of the pause, and is at least 1 ms; when 13 ms remain it
                        ' waits 13 ms.
                        button.RepeatPauseRemaining = CSng(Math.Max(0.0, 1.0 - (watch.Elapsed.TotalMilliseconds / pauseMilliseconds)))
                        Await Task.Delay(CInt(Math.Min(40, Math.Max(1, pauseMilliseconds - watch.ElapsedMilliseconds))), cancellationTokenSource.Token)
                    End While
                    ' -1 tells the button no pause is in progress.
                    button.RepeatPauseRemaining = -1
                End If
            Next
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation from StopAllActivity or a transmit start ends the loop silently in the
            ' catch above. Other errors are logged, and shown unless the form is already disposed.
            Logger.Write("Auto-repeat ERROR: " & ex.ToString())
            If Not IsDisposed Then MessageBox.Show(Me, ex.Message, "Auto-repeat", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Volatile.Write(_repeatWaiting, False)
            RemoveHandler session.TransmitStateChanged, AddressOf RepeatTransmitStateChanged
            ' Cleared before the source is disposed. RepeatTransmitStateChanged copies the field
            ' first and catches ObjectDisposedException when it still holds the disposed source.
            _repeatCts = Nothing
            cancellationTokenSource.Dispose()
            If Not button.IsDisposed Then
                button.RepeatPauseRemaining = -1
                button.RepeatActive = False
                button.State = SlotState.Idle
            End If
        End Try
    End Sub
End Class
