Imports System.IO
Imports Flex.Smoothlake.FlexLib

''' <summary>Remote radios through SmartLinkManager and sign-in through Auth0Service.</summary>
Public Class SmartLinkTests
    ''' <summary>
    ''' Where the stored refresh token is kept. The test checks that sign-in creates it and a
    ''' refused token removes it.
    ''' </summary>
    Private ReadOnly _tokenFile As String

    Public Sub New()
        WriteRadios(ReadyRadio)
        _tokenFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FlexVoicekeyer", "refresh.dat")
        ' Each test starts with no stored token.
        SecureTokenStorage.DeleteToken()
    End Sub

    <Fact>
    Public Sub SignsInListsRemoteRadiosAndConnectsOne()
        Dim smartLink As New SmartLinkManager()
        Dim lists As New List(Of List(Of Radio))
        Dim connected As New List(Of Radio)
        Dim states As New List(Of Boolean)
        AddHandler smartLink.WanRadiosReceived, Sub(radios) lists.Add(radios)
        AddHandler smartLink.RadioConnected, Sub(r) connected.Add(r)
        AddHandler smartLink.ConnectionStateChanged, Sub(c) states.Add(c)

        ' Blocks on the async sign-in, since the test method itself is synchronous.
        smartLink.LoginAndConnectAsync(IntPtr.Zero).GetAwaiter().GetResult()
        Assert.True(smartLink.IsConnected)
        Assert.True(WaitFor(Function() lists.Count > 0))
        ' Only WAN-1 in the radio file is remote, so the list holds exactly it.
        Dim remote = Assert.Single(lists(0))
        Assert.Equal("WAN-1", remote.Serial)

        smartLink.ConnectToWanRadio(remote)
        Assert.True(WaitFor(Function() connected.Count = 1))
        Assert.True(remote.IsWan AndAlso remote.Connected)

        ' False ends the radio only; True ends SmartLink as well.
        smartLink.Disconnect(False)
        Assert.False(remote.Connected)
        Assert.True(smartLink.IsConnected)
        smartLink.Disconnect(True)
        Assert.False(smartLink.IsConnected)
        ' Only SmartLink's own end raises a state change; ending the radio alone does not.
        Assert.Equal({True, False}, states)
        smartLink.Disconnect(True)
        ' A second full disconnect raises no further event.
        Assert.Equal(2, states.Count)
    End Sub

    <Fact>
    Public Sub RefreshTokenSignsInSilentlyUntilTheServiceRefusesIt()
        ' With no stored token, the silent sign-in fails.
        Assert.False(New Auth0Service().TryRefreshLoginAsync().Result)

        Assert.True(New Auth0Service().LoginAsync(IntPtr.Zero).Result)
        Assert.True(File.Exists(_tokenFile))
        Dim silent As New Auth0Service()
        Assert.True(silent.TryRefreshLoginAsync().Result)
        Assert.False(String.IsNullOrEmpty(silent.GetFreshJwtAsync().Result))

        ' The service refuses this token, and the refusal deletes the token file.
        SecureTokenStorage.SaveToken("revoked-token")
        Assert.False(New Auth0Service().TryRefreshLoginAsync().Result)
        Assert.False(File.Exists(_tokenFile))
    End Sub
End Class
