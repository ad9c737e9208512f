Imports Flex.Smoothlake.FlexLib

''' <summary>
''' Remote radios through SmartLink, the counterpart of LanManager: signs in, connects to the
''' SmartLink server with the sign-in token, reports its radio list and connects one radio.
''' </summary>
Public Class SmartLinkManager
    ''' <summary>
    ''' Sign-in service used in two ways: refresh or interactive login first, then GetFreshJwtAsync
    ''' supplies the token that registers this application with the SmartLink server.
    ''' </summary>
    Private ReadOnly _auth As New Auth0Service()
    ''' <summary>
    ''' Nothing until LoginAndConnectAsync gets past sign-in, and Nothing again after
    ''' Disconnect(True). IsConnected and ConnectToWanRadio both test it first.
    ''' </summary>
    Private _wanServer As WanServer
    ''' <summary>
    ''' The one remote radio this manager connects. Server_ConnectReady uses a connection handle
    ''' only when its serial matches this radio.
    ''' </summary>
    Private _activeRadio As Radio

    ''' <summary>
    ''' Raised from inside the server's list handler, on whatever thread the server raised that
    ''' event, so subscribers that touch controls must marshal to their own thread.
    ''' </summary>
    Public Event WanRadiosReceived(radios As List(Of Radio))
    Public Event RadioConnected(radio As Radio)
    Public Event DebugMessage(text As String)
    Public Event ConnectionStateChanged(isConnected As Boolean)

    Private Sub Log(msg As String)
        RaiseEvent DebugMessage(msg)
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reads the server's own flag rather than a copy, so this reports False as soon as the
            ' server drops, even before Disconnect runs.
            Return _wanServer IsNot Nothing AndAlso _wanServer.IsConnected
        End Get
    End Property

    Public Async Function LoginAndConnectAsync(ownerHandle As IntPtr) As Task
        Logger.Write("SmartLinkManager.LoginAndConnectAsync")
        ' The stored refresh token signs in silently; only without it the interactive login runs.
        Dim signedIn = Await _auth.TryRefreshLoginAsync()
        If Not signedIn Then signedIn = Await _auth.LoginAsync(ownerHandle)
        If Not signedIn Then
            Log("SmartLink login failed")
            Logger.Write("SmartLinkManager.LoginAndConnectAsync: login failed")
            Return
        End If
        ' The token is fetched only after a successful sign-in and is handed unchanged to the
        ' registration message below.
        Dim token = Await _auth.GetFreshJwtAsync()
        Log("SmartLink login OK")

        Dim server As New WanServer()
        ' Both handlers are attached before Connect and registration, so a radio list sent right
        ' after registering is not missed.
        AddHandler server.WanRadioRadioListRecieved, AddressOf Server_RadioListReceived
        AddHandler server.WanRadioConnectReady, AddressOf Server_ConnectReady
        ' The field is set before the Try so that Disconnect(True) in the Catch can find this
        ' server, detach its handlers and drop it.
        _wanServer = server
        Try
            ' Connecting and registering are blocking calls, so they run on a pool thread while
            ' the caller awaits.
            Await Task.Run(Sub()
                               server.Connect()
                               server.SendRegisterApplicationMessageToServer(API.ProgramName, "Win10", token)
                           End Sub)
        Catch
            ' A failure tears down the server and any active radio and raises
            ' ConnectionStateChanged(False), even though True was never raised. The exception is
            ' then rethrown to the caller.
            Disconnect(True)
            Throw
        End Try
        Log("SmartLink connected")
        Logger.Write("SmartLinkManager.LoginAndConnectAsync: connected to SmartLink")
        RaiseEvent ConnectionStateChanged(True)
    End Function

    Private Sub Server_RadioListReceived(radios As List(Of Radio))
        Logger.Write($"SmartLinkManager.Server_RadioListReceived: {radios.Count} remote radio(s)")
        RaiseEvent WanRadiosReceived(radios)
    End Sub

    Public Sub ConnectToWanRadio(radio As Radio)
        ' Does nothing when no radio is given or no SmartLink server exists yet, so this must
        ' follow LoginAndConnectAsync.
        If radio Is Nothing OrElse _wanServer Is Nothing Then Exit Sub
        ' Asking again for the radio that is already active and connected does nothing.
        If (_activeRadio Is radio) AndAlso radio.Connected Then Exit Sub
        ' The radio is recorded before the connect message goes out, because the handle arrives
        ' later on Server_ConnectReady and is matched against this field.
        _activeRadio = radio
        ' Removing before adding leaves exactly one subscription, even when the same radio is
        ' asked for again before it has connected.
        RemoveHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
        AddHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
        Log($"Connecting to SmartLink radio: {radio.Serial}")
        Logger.Write($"SmartLinkManager.ConnectToWanRadio: connecting to remote radio {radio.Serial}")
        ' The server answers with the connection handle that the radio needs to connect.
        _wanServer.SendConnectMessageToRadio(radio.Serial, 0)
    End Sub

    Private Sub Server_ConnectReady(handle As String, serial As String)
        ' Copied into a local so that a Disconnect clearing the field cannot change it between the
        ' check and its use.
        Dim radio = _activeRadio
        ' Drops a handle that arrives after the user has disconnected or picked another radio.
        If radio Is Nothing OrElse radio.Serial <> serial Then Exit Sub
        ' The handle must be in place before Connect, since the remote radio connects only with
        ' it.
        radio.WANConnectionHandle = handle
        radio.Connect()
    End Sub

    Private Sub Radio_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim r = DirectCast(sender, Radio)
        ' Only the change to Connected = True raises RadioConnected. A disconnect or any other
        ' property change raises nothing here.
        If e.PropertyName = NameOf(r.Connected) AndAlso r.Connected Then
            Log("SmartLink radio connected")
            Logger.Write("SmartLinkManager.Radio_PropertyChanged: connected to remote radio")
            RaiseEvent RadioConnected(r)
        End If
    End Sub

    ''' <summary>
    ''' Ends the remote radio; with disconnectSmartLink True the SmartLink connection as well.
    ''' </summary>
    Public Sub Disconnect(disconnectSmartLink As Boolean)
        If _activeRadio IsNot Nothing Then
            ' An exception from the radio's own disconnect is swallowed, so the handler is still
            ' removed and the field cleared.
            Try
                If _activeRadio.Connected Then _activeRadio.Disconnect()
            Catch
            End Try
            RemoveHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
            _activeRadio = Nothing
            Log("SmartLink radio disconnected")
            Logger.Write("SmartLinkManager.Disconnect: disconnected from remote radio")
        End If

        ' With disconnectSmartLink False the server stays, so another radio can be connected
        ' without signing in again.
        If Not disconnectSmartLink OrElse _wanServer Is Nothing Then Exit Sub
        ' Handlers are detached before the server disconnects, so no late list or handle reaches
        ' this manager.
        RemoveHandler _wanServer.WanRadioRadioListRecieved, AddressOf Server_RadioListReceived
        RemoveHandler _wanServer.WanRadioConnectReady, AddressOf Server_ConnectReady
        _wanServer.Disconnect()
        _wanServer = Nothing
        Log("SmartLink disconnected")
        Logger.Write("SmartLinkManager.Disconnect: disconnected from SmartLink")
        ' Raised only when a server existed to disconnect.
        RaiseEvent ConnectionStateChanged(False)
    End Sub
End Class
