' Tracks radios found on the local network through the FlexLib discovery API and manages a single
' active connection to one of them. StartDiscovery initializes the API once and subscribes to its
' add and remove notifications. These keep a dictionary keyed by serial number and raise
' LocalRadiosUpdated with a fresh list. ConnectToRadio drops any other active radio, hooks
' PropertyChanged and starts connecting; RadioConnected follows only when the radio reports
' Connected as true. Progress goes to both DebugMessage and the Logger.
Imports Flex.Smoothlake.FlexLib


Public Class LanManager

    ' Im LAN gefundene Radios, nach Seriennummer
    Private _lanRadios As New Dictionary(Of String, Radio)

    Private _activeRadio As Radio = Nothing

    ''' <summary>
    ''' Flag: Discovery wurde einmal über die API gestartet.
    ''' </summary>
    Private _discoveryStarted As Boolean = False

    ''' <summary>
    ''' Wird immer dann ausgelöst, wenn sich die Liste der lokal (eigenes Netz)
    ''' gefundenen Radios geändert hat.
    ''' </summary>
    Public Event LocalRadiosUpdated(radios As List(Of Radio), searching As Boolean)
    Public Event RadioConnected(radio As Radio)

    ''' <summary>
    ''' Debug-Ausgaben nach außen melden.
    ''' </summary>
    Public Event DebugMessage(text As String)

    Private Sub Log(msg As String)
        RaiseEvent DebugMessage(msg)
    End Sub

    Private Sub API_RadioAdded(radio As Radio)
        If radio Is Nothing Then Exit Sub
        ' A serial that is already known is ignored, so repeated announcements raise no update.
        If _lanRadios.ContainsKey(radio.Serial) Then Exit Sub

        _lanRadios(radio.Serial) = radio
        Logger.Write($"LanManager.API_RadioAdded: local radio {radio.Serial} added")
        ' ToList hands listeners a snapshot, so later changes to the dictionary do not alter a
        ' list they hold.
        RaiseEvent LocalRadiosUpdated(_lanRadios.Values.ToList(), False)
        Log($"LAN radio found: {radio.Serial}")
        Logger.Write($"LanManager.API_RadioAdded: local radio {radio.Serial} added")

    End Sub


    Private Sub API_RadioRemoved(radio As Radio)
        If radio Is Nothing Then Exit Sub
        If Not _lanRadios.ContainsKey(radio.Serial) Then Exit Sub

        _lanRadios.Remove(radio.Serial)
        RaiseEvent LocalRadiosUpdated(_lanRadios.Values.ToList(), False)
        Log($"LAN radio removed: {radio.Serial}")
        Logger.Write($"LanManager.API_RadioRemoved: local radio {radio.Serial} removed")

    End Sub

    Public Sub ConnectToRadio(radio As Radio)
        If radio Is Nothing Then Exit Sub
        ' Calling again for the radio that is already active and connected does nothing.
        If (_activeRadio Is radio) AndAlso radio.Connected Then Exit Sub
        ' Another radio that is still the active one is let go first: one active connection.
        If _activeRadio IsNot Nothing AndAlso _activeRadio IsNot radio Then Disconnect()
        _activeRadio = radio
        ' Removing before adding leaves exactly one subscription when the same radio is connected
        ' again, so RadioConnected is not raised twice.
        RemoveHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
        AddHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
        Log($"Connecting to LAN radio: {radio.Serial}")
        Logger.Write($"LanManager.ConnectToRadio: connecting to local radio {radio.Serial}")
        _activeRadio.Connect(Nothing)
    End Sub

    Private Sub Radio_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim r = DirectCast(sender, Radio)
        ' Only a change to connected raises RadioConnected; losing the connection raises nothing
        ' here.
        If e.PropertyName = NameOf(r.Connected) Then
            If r.Connected Then
                Log("LAN radio connected")
                Logger.Write("LanManager.Radio_PropertyChanged: connected to local radio")
                RaiseEvent RadioConnected(r)
            End If

        End If
    End Sub

    Public Sub Disconnect()
        If _activeRadio Is Nothing Then Exit Sub
        ' Errors from the radio's Disconnect are swallowed, so the handler is still removed and
        ' the active radio is still cleared.
        Try
            If _activeRadio.Connected Then
                _activeRadio.Disconnect()
            End If
        Catch
        End Try
        RemoveHandler _activeRadio.PropertyChanged, AddressOf Radio_PropertyChanged
        _activeRadio = Nothing
        Log("LAN disconnected")
        Logger.Write("LanManager.Disconnect: disconnected from local radio")

    End Sub


    Public Async Sub StartDiscovery()
        Logger.Write("LanManager.StartDiscovery")
        ' Discovery runs once per instance; later calls only log and return.
        If _discoveryStarted Then Exit Sub
        _discoveryStarted = True
        API.Init()
        AddHandler API.RadioAdded, AddressOf API_RadioAdded
        AddHandler API.RadioRemoved, AddressOf API_RadioRemoved
        Log("LAN discovery started")
        ' searching=True tells listeners a search is under way. Radios found during the wait that
        ' follows are reported with searching=False.
        RaiseEvent LocalRadiosUpdated(New List(Of Radio), True)

        Await Task.Delay(3000)

        ' After three seconds with nothing found, an empty list with searching=False ends the
        ' searching state. Otherwise API_RadioAdded has already done that.
        If _lanRadios.Count = 0 Then
            RaiseEvent LocalRadiosUpdated(New List(Of Radio), False)
            Logger.Write("LanManager.StartDiscovery: no local radios found")
        Else
            Logger.Write($"LanManager.StartDiscovery: {_lanRadios.Count} local radio(s) found")
        End If
    End Sub

End Class
