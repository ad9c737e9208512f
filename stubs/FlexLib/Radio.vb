' Stand-in for FlexLib's Radio, Slice and GUIClient: the state comes from the radio file, and
' every command the program gives a radio is printed as one line on standard error.
Imports System.ComponentModel
Imports System.Net

Public Enum InterlockState
    None
    Receive
    Ready
    NotReady
    PTTRequested
    Transmitting
    TXFault
    Timeout
    StuckInput
    UnkeyRequested
End Enum

Public Class GUIClient
    Public Property ClientID As String
    Public Property ClientHandle As UInteger
End Class

Public Class Slice
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property ClientHandle As UInteger
    Public Property IsTransmitSlice As Boolean
    Public Property Freq As Double
    Public Property DAXChannel As Integer

    Friend Sub Report(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

Public Class Radio
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event SliceAdded(slc As Slice)

    Public Property Serial As String
    Public Property Model As String
    Public Property IP As IPAddress
    Public Property IsWan As Boolean
    Public Property WANConnectionHandle As String
    Public Property BoundClientID As String
    Public ReadOnly Property GuiClients As New List(Of GUIClient)
    Public ReadOnly Property SliceList As New List(Of Slice)

    Private _connected As Boolean
    Private _mox As Boolean
    Private _daxOn As Boolean
    Private _txMonitor As Boolean
    Private _operatorTransmitting As Boolean
    Private _interlockState As InterlockState = InterlockState.Receive
    ' Handle that the SmartLink server issued for this radio; a remote radio connects only with it.
    Friend IssuedWanHandle As String

    Public ReadOnly Property Connected As Boolean
        Get
            Return _connected
        End Get
    End Property

    Public ReadOnly Property InterlockState As InterlockState
        Get
            Return _interlockState
        End Get
    End Property

    Public Function Connect(Optional owner As Object = Nothing) As Boolean
        Command("connect")
        If IsWan AndAlso (String.IsNullOrEmpty(WANConnectionHandle) OrElse WANConnectionHandle <> IssuedWanHandle) Then
            Command("connect refused: no SmartLink connection handle")
            Return False
        End If
        If _connected Then Return True
        _connected = True
        Report(NameOf(Connected))
        ' Like a real radio, the slices arrive in its status messages shortly after the connect.
        Task.Delay(500).ContinueWith(Sub()
                                         Dim slices As Slice()
                                         SyncLock SliceList
                                             slices = SliceList.ToArray()
                                         End SyncLock
                                         ReportSlices(slices)
                                     End Sub)
        Return True
    End Function

    Public Sub Disconnect()
        Command("disconnect")
        Drop()
    End Sub

    Friend Sub Drop()
        If Not _connected Then Return
        _connected = False
        _mox = False
        UpdateInterlock()
        Report(NameOf(Connected))
    End Sub

    Public Property Mox As Boolean
        Get
            Return _mox
        End Get
        Set(value As Boolean)
            Command("mox=" & If(value, 1, 0))
            If _mox = value Then Return
            _mox = value
            Report(NameOf(Mox))
            UpdateInterlock()
        End Set
    End Property

    Public Property DAXOn As Boolean
        Get
            Return _daxOn
        End Get
        Set(value As Boolean)
            Command("dax=" & If(value, 1, 0))
            _daxOn = value
        End Set
    End Property

    Public Property TXMonitor As Boolean
        Get
            Return _txMonitor
        End Get
        Set(value As Boolean)
            Command("mon=" & If(value, 1, 0))
            _txMonitor = value
        End Set
    End Property

    ''' <summary>The operator keys or unkeys the radio (the file's transmitting flag).</summary>
    Friend Sub SetOperatorTransmitting(value As Boolean)
        If _operatorTransmitting = value Then Return
        _operatorTransmitting = value
        UpdateInterlock()
    End Sub

    Private Sub UpdateInterlock()
        Dim state = If(_connected AndAlso (_mox OrElse _operatorTransmitting), InterlockState.Transmitting, InterlockState.Receive)
        If state = _interlockState Then Return
        _interlockState = state
        Report(NameOf(InterlockState))
    End Sub

    Friend Sub ReportSlices(slices As IEnumerable(Of Slice))
        If Not _connected Then Return
        For Each s In slices
            RaiseEvent SliceAdded(s)
            s.Report(NameOf(Slice.Freq))
            s.Report(NameOf(Slice.DAXChannel))
        Next
    End Sub

    Private Sub Report(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub Command(text As String)
        Console.Error.WriteLine("radio " & Serial & ": " & text)
    End Sub
End Class
