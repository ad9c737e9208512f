Imports Flex.Smoothlake.FlexLib

''' <summary>Local radios through LanManager and RadioSession on the radio stand-in.</summary>
Public Class RadioTests
    Implements IDisposable

    ''' <summary>
    ''' Each session a test makes is kept here so Dispose can disconnect it.
    ''' </summary>
    Private ReadOnly _sessions As New List(Of RadioSession)

    Public Sub New()
        WriteRadios(ReadyRadio)
    End Sub

    ''' <summary>
    ''' Disconnects every session, then restores the ready radio file in case a test changed it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _sessions.ForEach(Sub(s) s.Disconnect(True))
        WriteRadios(ReadyRadio)
    End Sub

    ''' <summary>
    ''' ConnectedSession finds LAN-1 through a fresh LanManager, connects it and attaches a new
    ''' session to it.
    ''' </summary>
    Private Function Session() As RadioSession
        Dim s = ConnectedSession("LAN-1")
        _sessions.Add(s)
        Return s
    End Function

    <Fact>
    Public Sub DiscoveryListsLocalRadiosAndConnectsOnce()
        Dim lan As New LanManager()
        Dim lists As New List(Of List(Of Radio))
        Dim connected As New List(Of Radio)
        AddHandler lan.LocalRadiosUpdated, Sub(radios, searching) lists.Add(radios)
        AddHandler lan.RadioConnected, Sub(r) connected.Add(r)
        ' StartDiscovery reports an empty list at once, before any radio is found.
        lan.StartDiscovery()
        Assert.Empty(lists(0))
        ' Announces the local radio again so this new manager hears of it.
        Rediscover()
        Assert.True(WaitFor(Function() lists.Last().Any(Function(r) r.Serial = "LAN-1")))
        ' The remote radio in the same file is not listed as local.
        Assert.DoesNotContain(lists.Last(), Function(r) r.IsWan)

        Dim radio = lists.Last().First(Function(r) r.Serial = "LAN-1")
        Dim updates = lists.Count
        ' A repeated report of a known serial is not passed on.
        CallPrivate(lan, "API_RadioAdded", radio)
        Assert.Equal(updates, lists.Count)

        lan.ConnectToRadio(radio)
        ' A second connect to the same radio raises no second RadioConnected.
        lan.ConnectToRadio(radio)
        Assert.Single(connected)
        Assert.True(radio.Connected)
        lan.Disconnect()
        Assert.False(radio.Connected)
        Assert.Single(connected)

        ' An empty radio file removes every radio, so the last list empties.
        WriteRadios("")
        Assert.True(WaitFor(Function() lists.Last().Count = 0))
    End Sub

    <Fact>
    Public Sub SessionReportsSlicesAndTransmitsOncePerTransition()
        Dim s = Session()
        Dim log As New List(Of String)
        Dim transmit As New List(Of Boolean)
        ' The lock guards the list against adds from the thread that raises the event.
        AddHandler s.DebugMessage, Sub(m)
                                       SyncLock log
                                           log.Add(m)
                                       End SyncLock
                                   End Sub
        AddHandler s.TransmitStateChanged, Sub(tx) transmit.Add(tx)
        Assert.True(WaitFor(Function() log.Contains("DAXChannel: 1")))
        Assert.Contains("Slice added", log)
        Assert.Contains("Frequency: 14.200000", log)

        s.SetMox(True)
        Assert.True(s.IsTransmitting)
        s.SetMox(False)
        ' Each SetMox call that changes the state raises exactly one event.
        Assert.Equal({True, False}, transmit)

        ' The operator keying the radio counts as transmitting too.
        WriteRadios(ReadyRadio.Replace("bound=A", "bound=A transmitting=yes"))
        Assert.True(WaitFor(Function() transmit.Count = 3))
        Assert.True(s.IsTransmitting)
    End Sub

    <Fact>
    Public Sub ReadinessNeedsTheBoundClientsTransmitSlice()
        Dim s = Session()
        Assert.True(s.IsReadyForPlayback)
        ' Bound to a client without a TX slice: another client's TX slice does not count.
        WriteRadios(ReadyRadio.Replace("bound=A", "bound=B") & vbLf & "client id=B handle=2")
        Assert.True(WaitFor(Function() Not s.IsReadyForPlayback))
        ' Nothing bound: any client's TX slice counts.
        WriteRadios(ReadyRadio.Replace("bound=A", ""))
        Assert.True(WaitFor(Function() s.IsReadyForPlayback))
        ' Without tx=yes no slice can transmit, so the session is not ready.
        WriteRadios(ReadyRadio.Replace("dax=1 tx=yes", "dax=1"))
        Assert.True(WaitFor(Function() Not s.IsReadyForPlayback))
        s.Disconnect(True)
        Assert.False(s.IsReadyForPlayback)
    End Sub

    <Fact>
    Public Sub SetMoxRefusesKeyingWithoutTxSliceAndIgnoresADisconnectedRadio()
        ' A session that was never attached ignores keying without throwing.
        Dim idle As New RadioSession()
        idle.SetMox(True)
        Assert.False(idle.IsTransmitting)

        Dim s = Session()
        WriteRadios(ReadyRadio.Replace("dax=1 tx=yes", "dax=1"))
        Assert.True(WaitFor(Function() Not s.IsReadyForPlayback))
        ' Keying without a TX slice throws, while unkeying is still allowed.
        Assert.Throws(Of InvalidOperationException)(Sub() s.SetMox(True))
        s.SetMox(False)
        Assert.False(s.IsTransmitting)
    End Sub
End Class
