' Stand-ins for two Windows API wrappers of PBComm, which have no counterpart here.
Namespace Global.PBComm
    ''' <summary>Stand-in: Windows greys out the window's close button here; Mono offers no such
    ''' call, so the button stays and the form closes as usual.</summary>
    Public Class cDisableCloseButton
        Public Sub DisableCloseButton(ByVal handle As IntPtr)
        End Sub
    End Class

    ''' <summary>Stand-in for the Windows call of the same name, for the mouse keys only (1 left,
    ''' 2 right, 4 middle): the high bit (a negative result) while the button is down anywhere on
    ''' the screen, read from the X server's pointer state, as the preview is hidden meanwhile.</summary>
    Public Class cCaptureKey
        Private Declare Function XOpenDisplay Lib "libX11" (ByVal name As IntPtr) As IntPtr
        Private Declare Function XDefaultRootWindow Lib "libX11" (ByVal display As IntPtr) As IntPtr
        Private Declare Function XQueryPointer Lib "libX11" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef root As IntPtr, ByRef child As IntPtr,
            ByRef rootX As Integer, ByRef rootY As Integer, ByRef x As Integer, ByRef y As Integer, ByRef mask As UInteger) As Boolean
        Private Shared display As IntPtr

        Public Shared Function GetAsyncKeyState(ByVal key As Integer) As Short
            Dim button As UInteger
            Select Case key
                Case 1 : button = 1UI << 8
                Case 2 : button = 1UI << 10
                Case 4 : button = 1UI << 9
            End Select
            If display = IntPtr.Zero Then display = XOpenDisplay(IntPtr.Zero)
            Dim root, child As IntPtr, rootX, rootY, x, y As Integer, mask As UInteger
            If button <> 0 AndAlso display <> IntPtr.Zero AndAlso XQueryPointer(display, XDefaultRootWindow(display), root, child, rootX, rootY, x, y, mask) AndAlso (mask And button) <> 0 Then Return Short.MinValue
            Return 0
        End Function
    End Class
End Namespace
