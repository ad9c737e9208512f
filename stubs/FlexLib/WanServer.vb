' Stand-in for FlexLib's SmartLink client and the SmartLink server behind it. The server lists the
' remote radios of the radio file (RadioFile.vb) to a registered application and hands out the
' connection handle that lets a remote radio connect.
Public Class WanServer
    Private _registered As Boolean

    Public Event WanRadioRadioListRecieved(radios As List(Of Radio))
    Public Event WanRadioConnectReady(handle As String, serial As String)

    Public Property IsConnected As Boolean

    Public Sub Connect()
        Console.Error.WriteLine("smartlink: connect")
        IsConnected = True
    End Sub

    ''' <summary>Registers the application with the sign-in token; the server then sends its radio list.</summary>
    Public Sub SendRegisterApplicationMessageToServer(appName As String, platform As String, token As String)
        If Not IsConnected Then Throw New InvalidOperationException("Not connected to the SmartLink server.")
        If String.IsNullOrEmpty(token) Then
            Disconnect()
            Throw New UnauthorizedAccessException("The SmartLink server refused the registration: no sign-in token.")
        End If
        Console.Error.WriteLine("smartlink: register " & appName & " (" & platform & ")")
        _registered = True
        AddHandler RadioFile.RemoteRadiosChanged, AddressOf SendRadioList
        Task.Run(AddressOf SendRadioList)
    End Sub

    Private Sub SendRadioList()
        If _registered Then RaiseEvent WanRadioRadioListRecieved(RadioFile.Radios(remote:=True))
    End Sub

    Public Sub SendConnectMessageToRadio(serial As String, holePunchPort As Integer)
        If Not _registered Then Throw New InvalidOperationException("Not registered with the SmartLink server.")
        Console.Error.WriteLine("smartlink: connect radio " & serial)
        Dim radio = RadioFile.Radios(remote:=True).FirstOrDefault(Function(r) r.Serial = serial)
        If radio Is Nothing Then Return
        radio.IssuedWanHandle = Guid.NewGuid().ToString("N")
        Task.Run(Sub() RaiseEvent WanRadioConnectReady(radio.IssuedWanHandle, serial))
    End Sub

    Public Sub Disconnect()
        If IsConnected Then Console.Error.WriteLine("smartlink: disconnect")
        RemoveHandler RadioFile.RemoteRadiosChanged, AddressOf SendRadioList
        _registered = False
        IsConnected = False
    End Sub
End Class
