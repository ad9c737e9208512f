''' <summary>
''' An IWin32Window over a bare window handle, so a handle can own a dialog.
''' </summary>
Public Class WindowWrapper
    Implements IWin32Window

    Public Sub New(handle As IntPtr)
        Me.Handle = handle
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
End Class
