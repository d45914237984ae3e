' Stand-ins for two Windows API wrappers of PBComm, which have no counterpart here.
Namespace Global.PBComm
    ''' <summary>Stand-in: Windows greys out the window's close button here; Mono offers no such
    ''' call, so the button stays and the form closes as usual.</summary>
    Public Class cDisableCloseButton
        Public Sub DisableCloseButton(ByVal handle As IntPtr)
        End Sub
    End Class

    ''' <summary>Stand-in for the Windows call of the same name, for the mouse keys only (1 left,
    ''' 2 right, 4 middle): the high bit (a negative result) while the button is down, read from
    ''' Control.MouseButtons.</summary>
    Public Class cCaptureKey
        Public Shared Function GetAsyncKeyState(ByVal key As Integer) As Short
            Dim button As MouseButtons = MouseButtons.None
            Select Case key
                Case 1 : button = MouseButtons.Left
                Case 2 : button = MouseButtons.Right
                Case 4 : button = MouseButtons.Middle
            End Select
            If button <> MouseButtons.None AndAlso (Control.MouseButtons And button) = button Then Return Short.MinValue
            Return 0
        End Function
    End Class
End Namespace
