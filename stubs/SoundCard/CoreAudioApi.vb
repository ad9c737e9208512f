' Stand-in for the PC's sound card (WASAPI endpoints). The devices are listed in devices.txt in
' the folder that the environment variable SOUNDCARD_DIR names, one per line:
'   capture|<id>|<friendly name>   plays <id>.wav from the folder as its microphone
'   render|<id>|<friendly name>    writes what it played to <id>.played.wav in the folder
' The first render device is the default one.
Imports System.IO

Namespace NAudio.CoreAudioApi
    Public Enum DataFlow
        Render
        Capture
        All
    End Enum

    Public Enum DeviceState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
        All = 15
    End Enum

    Public Enum Role
        Console
        Multimedia
        Communications
    End Enum

    Public Enum AudioClientShareMode
        [Shared]
        Exclusive
    End Enum

    Public Class MMDevice
        Implements IDisposable

        Public ReadOnly Property ID As String
        Public ReadOnly Property FriendlyName As String
        Public ReadOnly Property DataFlow As DataFlow

        Friend Sub New(id As String, friendlyName As String, flow As DataFlow)
            Me.ID = id
            Me.FriendlyName = friendlyName
            DataFlow = flow
        End Sub

        Friend Function FilePath(suffix As String) As String
            Return Path.Combine(MMDeviceEnumerator.Folder, ID & suffix)
        End Function

        ''' <summary>
        ''' Does nothing in this stub, whereas NAudio's MMDevice releases the COM objects it holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MMDeviceEnumerator
        Implements IDisposable

        Friend Shared ReadOnly Property Folder As String
            Get
                Return If(Environment.GetEnvironmentVariable("SOUNDCARD_DIR"), "")
            End Get
        End Property

        Public Function EnumerateAudioEndPoints(flow As DataFlow, stateMask As DeviceState) As List(Of MMDevice)
            Dim list As New List(Of MMDevice)
            Dim file = Path.Combine(Folder, "devices.txt")
            ' Every listed device counts as Active here. Windows also returns disabled, absent or
            ' unplugged endpoints when the mask asks for them.
            If Folder = "" OrElse Not IO.File.Exists(file) OrElse (stateMask And DeviceState.Active) = 0 Then Return list
            For Each line In IO.File.ReadAllLines(file)
                Dim parts = line.Split("|"c)
                If parts.Length < 3 OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim kind = If(parts(0).Trim().ToLowerInvariant() = "capture", DataFlow.Capture, DataFlow.Render)
                If flow = DataFlow.All OrElse flow = kind Then list.Add(New MMDevice(parts(1).Trim(), parts(2).Trim(), kind))
            Next
            Return list
        End Function

        Public Function GetDefaultAudioEndpoint(flow As DataFlow, role As Role) As MMDevice
            ' The role is ignored and the first listed device of the flow is the default. NAudio
            ' asks Windows for the role's default and throws a COMException, not an IOException,
            ' when there is none.
            Dim device = EnumerateAudioEndPoints(flow, DeviceState.Active).FirstOrDefault()
            If device Is Nothing Then Throw New IOException("No default audio endpoint for " & flow.ToString() & ".")
            Return device
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
