' Follows one FlexLib Radio at a time and turns its property notifications into
' ConnectionStateChanged, TransmitStateChanged and DebugMessage events. Attach subscribes to the
' radio's PropertyChanged and SliceAdded events and seeds the connection state. Disconnect removes
' those subscriptions, forces the state to disconnected and drops the reference. _isConnected and
' _lastTransmitState cache the last reported values, so events fire only on a change. SetMox,
' SetDax and SetMon do nothing while disconnected, and SetMox refuses to key up unless
' IsReadyForPlayback finds a client that owns a transmit slice.
Imports Flex.Smoothlake.FlexLib
Imports System.ComponentModel

Public Class RadioSession
    Private _radio As Radio
    Private _isConnected As Boolean = False

    Public Event DebugMessage(text As String)
    Private Sub Log(msg As String)
        RaiseEvent DebugMessage(msg)
    End Sub


    Public Event ConnectionStateChanged(isConnected As Boolean)
    Public Event TransmitStateChanged(isTransmitting As Boolean)

    ''' <summary>
    ''' Last value sent through TransmitStateChanged. It starts False, so the first event fires only
    ''' when IsTransmitting becomes True.
    ''' </summary>
    Private _lastTransmitState As Boolean

    Public Sub Attach(radio As Radio)
        ' Nothing is ignored. A radio attached before is detached first and left connected.
        If radio Is Nothing Then Return
        ' If the previous radio was connected, this also raises ConnectionStateChanged(False)
        ' before the new radio's state is reported.
        If _radio IsNot Nothing Then Disconnect(False)

        _radio = radio

        AddHandler _radio.PropertyChanged, AddressOf Radio_PropertyChanged
        AddHandler _radio.SliceAdded, AddressOf Radio_SliceAdded

        ' Raises ConnectionStateChanged(True) only if the new radio is already connected, because
        ' _isConnected is False at this point.
        UpdateConnectionState(_radio.Connected)
        Log("RadioSession attached to " & _radio.Serial)
    End Sub

    Private Sub Radio_PropertyChanged(
        sender As Object,
        e As PropertyChangedEventArgs)

        Dim r = CType(sender, Radio)

        ' ------------------------------------------------------------------
        ' Connection state
        ' ------------------------------------------------------------------
        If e.PropertyName = NameOf(Radio.Connected) Then
            UpdateConnectionState(r.Connected)
        End If

        ' ------------------------------------------------------------------
        ' TX state (derived)
        ' ------------------------------------------------------------------
        If e.PropertyName = NameOf(Radio.Mox) OrElse
           e.PropertyName = NameOf(Radio.InterlockState) Then

            ' Mox and InterlockState both feed IsTransmitting. For example, Mox going False while
            ' the interlock still reads Transmitting leaves the result True, so no event is
            ' raised.
            Dim isTxNow = Me.IsTransmitting

            If isTxNow <> _lastTransmitState Then
                _lastTransmitState = isTxNow
                RaiseEvent TransmitStateChanged(isTxNow)
            End If
        End If
    End Sub

    Private Sub UpdateConnectionState(newState As Boolean)
        ' Repeated notifications with an unchanged value raise no event and write no log line.
        If _isConnected = newState Then Return

        _isConnected = newState
        RaiseEvent ConnectionStateChanged(_isConnected)

        If Not _isConnected Then
            Log("Radio disconnected")
        Else
            Log("Radio connected")
        End If
    End Sub

    Private Sub Radio_SliceAdded(slice As Slice)
        Log("Slice added")
        ' Each slice that appears is hooked so that its frequency and DAX channel changes are
        ' logged.
        AddHandler slice.PropertyChanged, AddressOf Slice_PropertyChanged
    End Sub

    Private Sub Slice_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim slice = CType(sender, Slice)
        ' These can now come from an independent thread
        If e.PropertyName = "Freq" Then
            ' "F6" gives six decimals, so 14.074 is logged as 14.074000.
            Log("Frequency: " & slice.Freq.ToString("F6"))
        End If
        If e.PropertyName = "DAXChannel" Then
            Log("DAXChannel: " & slice.DAXChannel)
        End If
    End Sub

    Public Sub SetMox(state As Boolean)
        If Not _isConnected Then
            Log("SetMox: not connected")
            Return
        End If

        ' Only keying up is checked. Releasing MOX goes through whenever the session is connected.
        If state AndAlso Not Me.IsReadyForPlayback Then
            Throw New InvalidOperationException(
                "No active radio client with a TX slice. Connect SmartSDR to the radio first.")
        End If

        _radio.Mox = state
    End Sub


    Public Sub SetDax(state As Boolean)
        If Not _isConnected Then Return
        _radio.DAXOn = state
    End Sub

    Public Sub SetMon(state As Boolean)
        If Not _isConnected Then Return
        _radio.TXMonitor = state
    End Sub

    Public Sub Disconnect(Optional disconnectRadio As Boolean = True)
        If _radio Is Nothing Then
            Return
        End If

        ' Try to disconnect if requested, but don't let errors stop cleanup
        Try
            ' The Try block makes sure that an error while closing the connection still lets the
            ' handlers below be removed.
            If disconnectRadio AndAlso _radio.Connected Then
                _radio.Disconnect()
            End If
        Catch
            ' Expected - may have already disconnected
        End Try

        ' Always clean up
        RemoveHandler _radio.PropertyChanged, AddressOf Radio_PropertyChanged
        RemoveHandler _radio.SliceAdded, AddressOf Radio_SliceAdded
        ' Raises ConnectionStateChanged(False) only if the session was connected.
        UpdateConnectionState(False)
        _radio = Nothing

        Log("RadioSession disconnected")
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Public ReadOnly Property IsTransmitting As Boolean
        Get
            ' False when no radio is attached. Otherwise True for MOX, or for an interlock state
            ' of PTTRequested or Transmitting.
            Return _radio IsNot Nothing AndAlso
                (_radio.Mox OrElse
                 _radio.InterlockState = InterlockState.PTTRequested OrElse
                 _radio.InterlockState = InterlockState.Transmitting)
        End Get
    End Property

    Public ReadOnly Property IsReadyForPlayback As Boolean
        Get
            ' Reads _radio once, so every check below uses the same instance even if Disconnect
            ' clears the field in the meantime.
            Dim currentRadio As Radio = _radio

            ' If not connected → false
            If Not _isConnected OrElse currentRadio Is Nothing OrElse Not currentRadio.Connected Then
                Return False
            End If

            ' Thread-safe snapshot of all GUI clients
            Dim clients As GUIClient()
            SyncLock currentRadio.GuiClients
                clients = currentRadio.GuiClients.ToArray()
            End SyncLock

            ' Thread-safe snapshot of all slices
            Dim slices As Slice()
            SyncLock currentRadio.SliceList
                slices = currentRadio.SliceList.ToArray()
            End SyncLock

            ' For example, with BoundClientID set, only that client can qualify. When
            ' BoundClientID is empty, any client that owns a transmit slice makes this True.
            Return clients.Any(Function(client)
                                   ' Ignore clients that are not bound to this radio (Routing => Voice panel)
                                   If Not String.IsNullOrEmpty(currentRadio.BoundClientID) AndAlso
                                      client.ClientID <> currentRadio.BoundClientID Then
                                       Return False
                                   End If
                                   ' Client is alive if at least one slice belongs to it
                                   ' AND that slice is the transmit slice
                                   Return slices.Any(Function(s)
                                                         ' Slices are tied to a client by ClientHandle, not
                                                         ' by ClientID.
                                                         Return s.ClientHandle = client.ClientHandle AndAlso
                                                                s.IsTransmitSlice
                                                     End Function)
                               End Function)
        End Get
    End Property

End Class
