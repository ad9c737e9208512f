' Stand-in for FlexLib's API class: discovery of the radios listed in the file that
' FLEX_RADIOS_FILE names (see RadioFile.vb). No radio hardware or network is used.
Imports System.Threading

Public NotInheritable Class API
    Private Sub New()
    End Sub

    Public Shared Property ProgramName As String

    Public Shared Event RadioAdded(radio As Radio)
    Public Shared Event RadioRemoved(radio As Radio)

    Private Shared _started As Boolean

    ''' <summary>Starts discovery on a background thread; local radios of the file are reported.</summary>
    Public Shared Sub Init()
        If _started Then Return
        _started = True
        Dim discovery As New Thread(AddressOf Discover) With {.IsBackground = True, .Name = "FlexLib discovery"}
        discovery.Start()
    End Sub

    Private Shared Sub Discover()
        Dim announced As New List(Of Radio)
        Do
            ' A radio announces itself about twice a second.
            Thread.Sleep(500)
            Dim present = RadioFile.Radios(remote:=False)
            For Each radio In announced.Except(present).ToList()
                announced.Remove(radio)
                RaiseEvent RadioRemoved(radio)
            Next
            For Each radio In present.Except(announced).ToList()
                announced.Add(radio)
                RaiseEvent RadioAdded(radio)
            Next
        Loop
    End Sub
End Class
