Imports System.IO
Imports System.Runtime.InteropServices
Imports Flex.Smoothlake.FlexLib
Imports NAudio.Wave

''' <summary>The keyer window (VoiceKeyerForm) with the radio, sound card and hot-key stand-ins.</summary>
Public Class KeyerTests
    Implements IDisposable

    ''' <summary>
    ''' Lets a test hold a Ctrl-combination for a window handle other than the form's, so the form's
    ''' own registration of it fails.
    ''' </summary>
    <DllImport("libvkshell.so")>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, modifiers As UInteger, key As UInteger) As Boolean
    End Function
    <DllImport("libvkshell.so")>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    Private _dialogs As Dialogs
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own runtime, config and
    ''' profile folder.
    ''' </summary>
    Private ReadOnly _runtime As AppRuntime = NewRuntime()
    Private _form As VoiceKeyerForm
    Private _session As RadioSession
    Private _answer As Action(Of Form)

    ''' <summary>
    ''' Every test starts with a radio described as ready, the TX device "DAX TX" and the record
    ''' device "Microphone". Tests change these values to provoke the failure paths.
    ''' </summary>
    Public Sub New()
        WriteRadios(ReadyRadio)
        _runtime.Config.SetValue("Audio", "TxDevice", "DAX TX")
        _runtime.Config.SetValue("Audio", "RecordDevice", "Microphone")
    End Sub

    ''' <summary>
    ''' Runs on the UI thread because it closes the window. The null checks cover tests that never
    ''' open the form or never connect.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RunUi(Sub()
                  _form?.Close()
                  _session?.Disconnect(True)
                  _dialogs?.Dispose()
              End Sub)
    End Sub

    ''' <summary>
    ''' Every dialog the form shows is passed here through Dialogs. A test sets _answer to fill in
    ''' and close it; with _answer unset the dialog is left untouched.
    ''' </summary>
    Private Sub AnswerDialog(dialog As Form)
        _answer?.Invoke(dialog)
    End Sub

    ''' <summary>
    ''' Must run inside RunUi. When connected, the session is put on the runtime before the form is
    ''' built, so the form starts with the radio already attached.
    ''' </summary>
    Private Function Open(Optional connected As Boolean = True) As VoiceKeyerForm
        _dialogs = New Dialogs(AddressOf AnswerDialog)
        If connected Then
            _session = ConnectedSession("LAN-1")
            _runtime.RadioSession = _session
        End If
        _form = New VoiceKeyerForm(_runtime)
        _form.Show()
        Return _form
    End Function

    Private Function Slot(index As Integer) As VoiceKeyerSlotButton
        ' Looks the button up by its SlotIndex rather than its position in the table.
        Return _form.TableLayoutPanel1.Controls.OfType(Of VoiceKeyerSlotButton)().First(Function(b) b.SlotIndex = index)
    End Function

    Private Sub ContextMenuOn(index As Integer)
        ' The context-menu handlers read this private field to know which slot was right-clicked.
        ' Setting it by reflection stands in for opening the menu on that slot.
        _form.GetType().GetField("_contextSlotIndex", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(_form, index)
    End Sub

    Private ReadOnly Property Radio As Radio
        Get
            ' Reads the session's private radio so tests can check Mox, TXMonitor and DAXOn
            ' directly.
            Return DirectCast(GetPrivate(_session, "_radio"), Radio)
        End Get
    End Property

    ''' <summary>
    ''' Writes a clip with amplitude 0.5 into the profile as the slot's file; 0.4 s unless stated.
    ''' </summary>
    Private Function SlotFile(index As Integer, Optional seconds As Double = 0.4) As String
        Dim path = IO.Path.Combine(_runtime.ProfilePath, "slot" & index & ".wav")
        WriteWav(path, 0.5F, seconds)
        Return path
    End Function

    ''' <summary>
    ''' Reads the whole file in chunks of SampleRate samples and keeps the largest absolute sample
    ''' value. A file with no samples yields 0.
    ''' </summary>
    Private Shared Function Peak(path As String) As Single
        Using reader As New AudioFileReader(path)
            Dim buffer(reader.WaveFormat.SampleRate - 1) As Single
            Dim max As Single = 0
            Dim read = reader.Read(buffer, 0, buffer.Length)
            Do While read > 0
                max = Math.Max(max, buffer.Take(read).Max(Function(v) Math.Abs(v)))
                read = reader.Read(buffer, 0, buffer.Length)
            Loop
            Return max
        End Using
    End Function

    <Fact>
    Public Sub ShowsNamedSlotsFollowsTheRadioAndRenames()
        RunUi(Sub()
                  _runtime.Config.SetSlotName(3, "CQ contest")
                  Dim f = Open(connected:=False)
                  ' The slot table holds 20 controls.
                  Assert.Equal(20, f.TableLayoutPanel1.Controls.Count)
                  Assert.Equal("CQ contest", Slot(3).Text)
                  Assert.Equal("RADIO DISCONNECTED", f.lblRadioState.Text)

                  _session = ConnectedSession("LAN-1")
                  _runtime.RadioSession = _session
                  Assert.True(WaitFor(Function() f.lblRadioState.Text = "RADIO CONNECTED"))
                  ' Dropping "tx=yes" from the radio description leaves the radio connected but
                  ' without a TX slice, which the label must report.
                  WriteRadios(ReadyRadio.Replace("dax=1 tx=yes", "dax=1"))
                  Assert.True(WaitFor(Function() f.lblRadioState.Text = "WAITING FOR TX SLICE"))

                  f.cbOnTop.Checked = True
                  Assert.True(f.TopMost)
                  Assert.True(_runtime.Config.GetBoolean("VoiceKeyer", "OnTop"))

                  ' The rename dialog is answered by typing the new name into its only text box
                  ' and closing it with OK.
                  _answer = Sub(dialog)
                                dialog.Controls(0).Controls.OfType(Of TextBox)().Single().Text = "73 QRZ"
                                dialog.DialogResult = DialogResult.OK
                            End Sub
                  ContextMenuOn(3)
                  CallPrivate(f, "ContextRename_Click", Nothing, EventArgs.Empty)
                  Assert.Equal("73 QRZ", Slot(3).Text)
                  Assert.Equal("73 QRZ", _runtime.Config.GetSlotName(3))
              End Sub)
    End Sub

    <Fact>
    Public Sub TransmitKeysTheRadioWhilePlayingAndSwitchesBack()
        RunUi(Sub()
                  SlotFile(1, 0.6)
                  ' With monitoring on and DAX auto-off disabled, the radio should have TX monitor
                  ' on while keyed, monitor off afterwards, and DAX left on.
                  _runtime.Config.SetBoolean("Radio", "UseMON", True)
                  _runtime.Config.SetBoolean("Radio", "DAXNoAutoOff", True)
                  Open()
                  ' WasapiOut writes what it plays to the device's ".played.wav" file. The file is
                  ' deleted first so its length reflects only this transmission.
                  Dim played = Path.Combine(SoundDir, "daxtx.played.wav")
                  File.Delete(played)

                  Slot(1).PerformClick()
                  ' The failure text lists the shown messages, the slot state and the session's
                  ' readiness, to help diagnose a radio that never keys.
                  Assert.True(WaitFor(Function() Radio.Mox), String.Join("|", _dialogs.Messages) & Slot(1).State.ToString() & _session.IsReadyForPlayback)
                  Assert.True(Radio.TXMonitor AndAlso Radio.DAXOn)
                  Assert.Equal(SlotState.TxPlaying, Slot(1).State)
                  Assert.True(WaitFor(Function() Slot(1).State = SlotState.Idle))
                  Assert.False(Radio.Mox OrElse Radio.TXMonitor)
                  Assert.True(Radio.DAXOn)
                  Using reader As New WaveFileReader(played)
                      ' The clip is 0.6 s long; the range allows for the whole blocks written on
                      ' the 20 ms playback clock.
                      Assert.InRange(reader.TotalTime.TotalSeconds, 0.55, 0.8)
                  End Using

                  ' A second click stops the transmission.
                  SlotFile(1, 5)
                  Slot(1).PerformClick()
                  Assert.True(WaitFor(Function() Radio.Mox))
                  Slot(1).PerformClick()
                  Assert.True(WaitFor(Function() Not Radio.Mox AndAlso Slot(1).State = SlotState.Idle, 1000))
              End Sub)
    End Sub

    <Fact>
    Public Sub TransmitNeedsAReadyRadioATxDeviceAndStopsWhenTheRadioIsLost()
        RunUi(Sub()
                  SlotFile(1, 5)
                  Dim f = Open()
                  WriteRadios(ReadyRadio.Replace("dax=1 tx=yes", "dax=1"))
                  Assert.True(WaitFor(Function() f.lblRadioState.Text = "WAITING FOR TX SLICE"))
                  ' Without a TX slice the click is refused with a message telling the operator to
                  ' connect SmartSDR.
                  Slot(1).PerformClick()
                  Assert.True(WaitFor(Function() _dialogs.Messages.Count = 1))
                  Assert.StartsWith("Connect SmartSDR to the radio", _dialogs.Messages(0))

                  WriteRadios(ReadyRadio)
                  Assert.True(WaitFor(Function() f.lblRadioState.Text = "RADIO CONNECTED"))
                  ' A TX device name that matches no device gives a message and leaves the radio
                  ' unkeyed.
                  _runtime.Config.SetValue("Audio", "TxDevice", "Unplugged")
                  Slot(1).PerformClick()
                  Assert.True(WaitFor(Function() _dialogs.Messages.Count = 2))
                  Assert.Contains("The selected TX audio device is unavailable.", _dialogs.Messages(1))
                  Assert.False(Radio.Mox)

                  _runtime.Config.SetValue("Audio", "TxDevice", "DAX TX")
                  Slot(1).PerformClick()
                  Assert.True(WaitFor(Function() Radio.Mox))
                  ' An empty radio list makes the radio disappear mid-transmission. The slot must
                  ' return to Idle and the label to disconnected, leaving Mox off.
                  WriteRadios("")
                  Assert.True(WaitFor(Function() Slot(1).State = SlotState.Idle AndAlso f.lblRadioState.Text = "RADIO DISCONNECTED"))
                  Assert.False(Radio.Mox)
              End Sub)
    End Sub

    <Fact>
    Public Sub RecordsASlotAndPlaysItNormalizedOnThePc()
        RunUi(Sub()
                  Dim f = Open(connected:=False)
                  ' Recording is toggled on, runs for about half a second, then is toggled off. It
                  ' is saved as 48 kHz 16-bit mono in the profile.
                  CallPrivate(f, "ToggleRecording", 2)
                  Assert.Equal(SlotState.Recording, Slot(2).State)
                  Threading.Thread.Sleep(500)
                  CallPrivate(f, "ToggleRecording", 2)
                  Assert.Equal(SlotState.Idle, Slot(2).State)
                  Dim recorded = Path.Combine(_runtime.ProfilePath, "slot2.wav")
                  Using reader As New WaveFileReader(recorded)
                      Assert.Equal(New WaveFormat(48000, 16, 1), reader.WaveFormat)
                      Assert.InRange(reader.TotalTime.TotalSeconds, 0.3, 1)
                  End Using
                  ' The recorded peak stays around 0.5, so recording applies no gain.
                  Assert.InRange(Peak(recorded), 0.45F, 0.55F)

                  _runtime.Config.SetBoolean("Slot2", "NormalizeVolume", True)
                  CallPrivate(f, "PlaySlotOnPC", 2)
                  Assert.Equal(SlotState.PcPlaying, Slot(2).State)
                  Assert.True(WaitFor(Function() Slot(2).State = SlotState.Idle))
                  ' With normalization on, PC playback raises the 0.5 peak to -3 dBFS, 10^(-3/20)
                  ' ≈ 0.708. The speakers' played file must land in 0.69–0.72.
                  Assert.InRange(Peak(Path.Combine(SoundDir, "speakers.played.wav")), 0.69F, 0.72F)

                  ' An empty record device and then an unknown one each give their own message,
                  ' and neither creates the slot file.
                  _runtime.Config.SetValue("Audio", "RecordDevice", "")
                  CallPrivate(f, "ToggleRecording", 3)
                  _runtime.Config.SetValue("Audio", "RecordDevice", "Unplugged")
                  CallPrivate(f, "ToggleRecording", 3)
                  Assert.Equal({"No recording device configured.", "Configured recording device not found."}, _dialogs.Messages)
                  Assert.False(File.Exists(Path.Combine(_runtime.ProfilePath, "slot3.wav")))
              End Sub)
    End Sub

    <Fact>
    Public Sub AutoRepeatPlaysTheCountAndTheOperatorCancelsTheRest()
        RunUi(Sub()
                  SlotFile(1, 0.3)
                  Dim f = Open()
                  ' Fills the repeat dialog's first number with 2 and its second with 1 before
                  ' confirming. The first number is the count, as the RepeatCount assert then
                  ' shows.
                  _answer = Sub(dialog)
                                Dim values = dialog.Controls(0).Controls.OfType(Of NumericUpDown)().ToList()
                                values(0).Value = 2
                                values(1).Value = 1
                                dialog.DialogResult = DialogResult.OK
                            End Sub
                  Assert.True(CBool(CallPrivate(f, "ConfigureAutoRepeat", 1)))
                  Assert.Equal(2, _runtime.Config.GetInteger("Slot1", "RepeatCount"))
                  Assert.True(Slot(1).RepeatConfigured)

                  Dim keyed = 0
                  ' Counts only the transitions of Mox to on, so each keying counts once however
                  ' often the property changes.
                  AddHandler Radio.PropertyChanged, Sub(s, e) If e.PropertyName = "Mox" AndAlso Radio.Mox Then keyed += 1
                  CallPrivate(f, "SlotRepeat_Click", Slot(1), EventArgs.Empty)
                  Assert.True(Slot(1).RepeatActive)
                  Assert.True(WaitFor(Function() Not Slot(1).RepeatActive))
                  ' A count of 2 must key the radio exactly twice before the repeat ends by
                  ' itself.
                  Assert.Equal(2, keyed)

                  ' The operator keys the radio during the pause: the remaining plays are dropped.
                  _runtime.Config.SetInteger("Slot1", "RepeatCount", 3)
                  _runtime.Config.SetInteger("Slot1", "RepeatPauseSeconds", 3)
                  CallPrivate(f, "SlotRepeat_Click", Slot(1), EventArgs.Empty)
                  Assert.True(WaitFor(Function() Slot(1).RepeatPauseRemaining >= 0))
                  ' Reporting the bound slice as transmitting during the 3 s pause stands in for
                  ' the operator keying the radio.
                  WriteRadios(ReadyRadio.Replace("bound=A", "bound=A transmitting=yes"))
                  ' The repeat must end within 2.5 s, before the pause runs out. Keyed reaches 3:
                  ' the 2 earlier plays plus the first play of this run.
                  Assert.True(WaitFor(Function() Not Slot(1).RepeatActive, 2500))
                  Assert.Equal(3, keyed)
              End Sub)
    End Sub

    <Fact>
    Public Sub HotkeyCheckRefusesConflictsAndSavesBothKeys()
        RunUi(Sub()
                  Dim f = Open(connected:=False)
                  ' In the dialog: F12 is refused with Save disabled, Ctrl+F8 and a local F9 are saved.
                  Dim pressed As New List(Of String)
                  ' Only the first dialog shown is answered; any later one is left alone.
                  _answer = Sub(dialog)
                                If pressed.Count > 0 Then Return
                                Dim press = Sub(field As String, key As Keys)
                                                DirectCast(GetPrivate(dialog, field), TextBox).Focus()
                                                ' &H100 is WM_KEYDOWN, with the key code as wParam.
                                                ' It is sent through the dialog's ProcessCmdKey
                                                ' while the chosen field has focus.
                                                Dim keyDown = Message.Create(dialog.Handle, &H100, New IntPtr(CInt(key)), IntPtr.Zero)
                                                CallPrivate(dialog, "ProcessCmdKey", keyDown, key)
                                                ' Records the status text and whether Save is
                                                ' enabled after each press, as "text|enabled".
                                                pressed.Add(DirectCast(GetPrivate(dialog, "_status"), Label).Text & "|" & DirectCast(GetPrivate(dialog, "_save"), Button).Enabled)
                                            End Sub
                                press("_capture", Keys.F12)
                                press("_capture", Keys.Control Or Keys.F8)
                                press("_localCapture", Keys.F9)
                                DirectCast(GetPrivate(dialog, "_save"), Button).PerformClick()
                            End Sub
                  ContextMenuOn(2)
                  CallPrivate(f, "ContextAssignHotkey_Click", Nothing, EventArgs.Empty)
                  ' F12 alone is refused with Save disabled. After Ctrl+F8 and the local F9, Save
                  ' is enabled again.
                  Assert.Equal("Global: F12 is reserved by Windows for debuggers.|False", pressed(0))
                  Assert.EndsWith("|True", pressed(2))
                  Assert.Equal(CInt(Keys.Control Or Keys.F8), _runtime.Config.GetInteger("Slot2", "Hotkey"))
                  Assert.Equal(CInt(Keys.F9), _runtime.Config.GetInteger("Slot2", "LocalHotkey"))
                  ' Saving registers slot 2's global hotkey at once.
                  Assert.Contains(2, DirectCast(GetPrivate(f, "_registeredHotkeys"), HashSet(Of Integer)))

                  ' Returns Nothing when both keys are acceptable and a message otherwise. With
                  ' commit True it also stores both keys in the slot's config.
                  Dim check = Function(slotIndex As Integer, globalKey As Keys, localKey As Keys, commit As Boolean) CStr(CallPrivate(f, "CheckBothHotkeys", slotIndex, globalKey, localKey, commit))
                  Assert.Equal("Global: F12 is reserved by Windows for debuggers.", check(1, Keys.F12, Keys.None, False))
                  Assert.Equal("Local: Use Ctrl, Alt or Shift, or choose a function key.", check(1, Keys.None, Keys.A, False))
                  ' A valid pair with commit True is stored: Ctrl+F5 as slot 1's global key and F7
                  ' as its local key.
                  Assert.Null(check(1, Keys.Control Or Keys.F5, Keys.F7, True))
                  Assert.Equal(CInt(Keys.Control Or Keys.F5), _runtime.Config.GetInteger("Slot1", "Hotkey"))
                  Assert.Equal(CInt(Keys.F7), _runtime.Config.GetInteger("Slot1", "LocalHotkey"))

                  ' Conflicts are checked across both kinds: slot 1's global and local keys block
                  ' the same key on slot 2 in either role, each with its own wording.
                  Assert.Equal("Global: Already assigned to slot 1.", check(2, Keys.Control Or Keys.F5, Keys.None, False))
                  Assert.Equal("Already assigned locally to slot 1.", check(2, Keys.F7, Keys.None, False))
                  Assert.Equal("Already assigned globally to slot 1.", check(2, Keys.None, Keys.Control Or Keys.F5, False))
                  ' Held by another program, the combination is unavailable.
                  Assert.True(RegisterHotKey(New IntPtr(4242), 9, 2, CUInt(Keys.F6)))
                  Try
                      Assert.StartsWith("Global: Unavailable", check(2, Keys.Control Or Keys.F6, Keys.None, False))
                  Finally
                      UnregisterHotKey(New IntPtr(4242), 9)
                  End Try

                  ' False shows each slot's global key as its caption, True its local key. The
                  ' tooltip lists both.
                  CallPrivate(f, "RefreshSlotHotkeyLabels", False)
                  Assert.Equal("Ctrl+F5", Slot(1).HotkeyCaption)
                  CallPrivate(f, "RefreshSlotHotkeyLabels", True)
                  Assert.Equal("F7", Slot(1).HotkeyCaption)
                  Assert.Equal("Global: Ctrl+F5" & Environment.NewLine & "Local: F7", DirectCast(GetPrivate(f, "_hotkeyTooltips"), ToolTip).GetToolTip(Slot(1)))
              End Sub)
    End Sub

    <Fact>
    Public Sub HotkeysStartAndStopTheSlotAndHeldOnesAreReported()
        RunUi(Sub()
                  SlotFile(1, 5)
                  _runtime.Config.SetInteger("Slot1", "Hotkey", CInt(Keys.Control Or Keys.F5))
                  _runtime.Config.SetInteger("Slot1", "LocalHotkey", CInt(Keys.F7))
                  _runtime.Config.SetInteger("Slot2", "Hotkey", CInt(Keys.Control Or Keys.F6))
                  ' Holding Ctrl+F6 before the form opens makes slot 2's registration fail at
                  ' load. The form reports it in a message listing the slot and key.
                  Assert.True(RegisterHotKey(New IntPtr(4242), 9, 2, CUInt(Keys.F6)))
                  Try
                      Dim f = Open()
                      Assert.True(WaitFor(Function() _dialogs.Messages.Count = 1))
                      Assert.Contains("These hotkeys could not be registered", _dialogs.Messages(0))
                      Assert.Contains("Slot 2: Ctrl+F6", _dialogs.Messages(0))
                  Finally
                      UnregisterHotKey(New IntPtr(4242), 9)
                  End Try

                  ' 786 is WM_HOTKEY, and wParam 1 is the id the form uses for slot 1, so this
                  ' starts slot 1's transmission.
                  Dim hotkey = Message.Create(_form.Handle, 786, New IntPtr(1), IntPtr.Zero)
                  CallPrivate(_form, "WndProc", hotkey)
                  Assert.True(WaitFor(Function() Radio.Mox))

                  ' The local key of the transmitting slot stops it, pressed while the window has focus.
                  _form.Activate()
                  Slot(1).Focus()
                  Assert.True(WaitFor(Function() _form.ContainsFocus))
                  Dim keyDown = Message.Create(Slot(1).Handle, &H100, New IntPtr(CInt(Keys.F7)), IntPtr.Zero)
                  ' True means the form handled the key. Pressing the transmitting slot's local
                  ' key stops it.
                  Assert.True(CBool(CallPrivate(_form, "ProcessCmdKey", keyDown, Keys.F7)))
                  Assert.True(WaitFor(Function() Not Radio.Mox AndAlso Slot(1).State = SlotState.Idle))
                  ' Held down, the key repeats without starting the slot; after a release it starts it.
                  Dim repeat = Message.Create(Slot(1).Handle, &H100, New IntPtr(CInt(Keys.F7)), New IntPtr(&H40000001))
                  Assert.True(CBool(CallPrivate(_form, "ProcessCmdKey", repeat, Keys.F7)))
                  Assert.False(WaitFor(Function() Radio.Mox, 600))
                  ' After OnKeyUp reports the release, the same repeat-flagged message starts the
                  ' slot again. The form tracks releases itself rather than trusting the flag.
                  CallPrivate(_form, "OnKeyUp", New KeyEventArgs(Keys.F7))
                  CallPrivate(_form, "ProcessCmdKey", repeat, Keys.F7)
                  Assert.True(WaitFor(Function() Radio.Mox))
              End Sub)
    End Sub

    <Fact>
    Public Sub HotkeyRulesAndNames()
        ' ValidateHotkey returns Nothing when a key is acceptable. Acceptable keys are none, a
        ' function key alone, or a key with a modifier; a Windows key, a lone modifier or a plain
        ' letter is refused.
        Dim validate = Function(k As Keys) CStr(CallShared(GetType(VoiceKeyerForm), "ValidateHotkey", k))
        Assert.Null(validate(Keys.None))
        Assert.Null(validate(Keys.F5))
        Assert.Null(validate(Keys.Control Or Keys.A))
        Assert.Equal("Windows key shortcuts are reserved for Windows.", validate(Keys.Control Or Keys.LWin))
        Assert.Equal("Choose a key together with the modifiers.", validate(Keys.Control Or Keys.ControlKey))
        Assert.Equal("Use Ctrl, Alt or Shift, or choose a function key.", validate(Keys.A))
        ' Ctrl (2), Shift (4) and MOD_NOREPEAT (&H4000) combine to &H4006.
        Assert.Equal(&H4006UI, CallShared(GetType(VoiceKeyerForm), "HotkeyModifiers", Keys.Control Or Keys.Shift Or Keys.F5))

        ' Modifiers are always written Ctrl, Alt, Shift in that order, whatever order the flags
        ' were combined in. D3 becomes "3", NumPad5 "Num5", Return "Enter" and Next "PageDown".
        Assert.Equal("Ctrl+Alt+Shift+3", HotkeyFormatter.Format(Keys.Shift Or Keys.Alt Or Keys.Control Or Keys.D3))
        Assert.Equal("Num5", HotkeyFormatter.Format(Keys.NumPad5))
        Assert.Equal("Alt+Enter", HotkeyFormatter.Format(Keys.Alt Or Keys.Return))
        Assert.Equal("PageDown", HotkeyFormatter.Format(Keys.Next))
        Assert.Equal("None", HotkeyFormatter.Format(Keys.None))
    End Sub
    <Fact>
    Public Sub ImportChecksTheFileAndCopiesItIntoTheSlot()
        RunUi(Sub()
                  Dim f = Open(connected:=False)
                  Dim source = Path.Combine(Root, "greeting.wav")
                  WriteWav(source, 0.5F, 0.3)
                  Dim empty = Path.Combine(Root, "empty.wav")
                  WriteWav(empty, 0.5F, 0)
                  Dim notWav = Path.Combine(Root, "notes.wav")
                  File.WriteAllText(notWav, "not audio")
                  Dim pick As String = Nothing
                  Dim title As String = Nothing
                  Dim proposed As String = Nothing
                  _answer = Sub(dialog)
                                ' The file-open dialog is recognized by its type name. Its
                                ' file-name field is taken as the plain ComboBox that is still
                                ' empty. With none found the dialog is left alone.
                                If dialog.GetType().Name = "DialogForm" Then
                                    Dim fileName = dialog.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Text = "")
                                    If fileName Is Nothing Then Return
                                    fileName.Text = pick
                                    dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                ElseIf TypeOf dialog Is RenameSlotDialog Then
                                    Dim name = dialog.Controls(0).Controls.OfType(Of TextBox)().Single()
                                    ' Keeps the first name the rename dialog proposes, then
                                    ' replaces it with the test's title.
                                    proposed = If(proposed, name.Text)
                                    name.Text = title
                                    dialog.DialogResult = DialogResult.OK
                                End If
                            End Sub
                  ContextMenuOn(4)
                  Dim target = Path.Combine(_runtime.ProfilePath, "slot4.wav")
                  ' A text file and a zero-length WAV are both refused. Each gives a message
                  ' prefixed "Audio import failed: ".
                  For Each refused In {notWav, empty}
                      pick = refused
                      CallPrivate(f, "ContextAudioImport_Click", Nothing, EventArgs.Empty)
                  Next
                  Assert.Equal(2, _dialogs.Messages.Count)
                  Assert.All(_dialogs.Messages, Sub(m) Assert.StartsWith("Audio import failed: ", m))
                  Assert.EndsWith("The WAV file contains no audio.", _dialogs.Messages(1))

                  pick = source
                  ' A blank title leaves the slot unchanged and no file copied. The proposed name
                  ' was the source file name without its extension.
                  title = "  "
                  CallPrivate(f, "ContextAudioImport_Click", Nothing, EventArgs.Empty)
                  Assert.Equal("greeting", proposed)
                  Assert.False(File.Exists(target))
                  title = "CQ DX"
                  CallPrivate(f, "ContextAudioImport_Click", Nothing, EventArgs.Empty)
                  ' A valid import copies the file byte for byte to slot4.wav. The slot's name and
                  ' its file are both stored in the config.
                  Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
                  Assert.Equal("CQ DX", Slot(4).Text)
                  Assert.Equal("CQ DX", _runtime.Config.GetSlotName(4))
                  Assert.Equal("slot4.wav", _runtime.Config.GetSlotFile(4))
              End Sub)
    End Sub

    <Fact>
    Public Sub StoredKeyThatDoesNotValidateIsClearedAtLoadAndOnStatusChange()
        RunUi(Sub()
                  ' Stores the same callsign and key that DonationService refuses, marked as
                  ' valid.
                  Dim storeKey = Sub()
                                     _runtime.GlobalConf.SetValue("General", "KeyCallsign", "DL1ABC")
                                     _runtime.GlobalConf.SetValue("General", "KeyValue", "0BADC0DE")
                                     _runtime.GlobalConf.SetValue("General", "KeyValid", "1")
                                 End Sub
                  storeKey()
                  Dim f = Open(connected:=False)
                  ' At load the invalid key is found. The callsign is cleared, KeyValid is set to
                  ' "0", and the PayPal image replaces the callsign label.
                  Assert.True(f.pbPaypal.Visible)
                  Assert.False(f.lblCallsign.Visible)
                  Assert.Equal("", _runtime.GlobalConf.GetValue("General", "KeyCallsign"))
                  Assert.Equal("0", _runtime.GlobalConf.GetValue("General", "KeyValid"))

                  storeKey()
                  ' The donation status change makes the form check again. The form must clear the
                  ' stored key and keep the PayPal image shown.
                  _runtime.RaiseDonationStatusChanged()
                  Assert.Equal("", _runtime.GlobalConf.GetValue("General", "KeyValue"))
                  Assert.True(f.pbPaypal.Visible)
              End Sub)
    End Sub
End Class
