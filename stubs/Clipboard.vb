' Stand-in for the picture side of the clipboard: Mono's X11 clipboard carries text only, so a
' picture put on it can't be read back. The program's Clipboard calls land here; each is handed on
' to the system clipboard, and the last picture is also kept for GetImage, which the Excel and
' Word stand-ins paste from.
Public NotInheritable Class Clipboard
    Private Shared picture As Image

    Public Shared Sub Clear()
        picture = Nothing
        System.Windows.Forms.Clipboard.Clear()
    End Sub

    Public Shared Sub SetData(ByVal format As String, ByVal data As Object)
        picture = TryCast(data, Image)
        System.Windows.Forms.Clipboard.SetData(format, data)
    End Sub

    Public Shared Sub SetDataObject(ByVal data As Object)
        picture = TryCast(data, Image)
        System.Windows.Forms.Clipboard.SetDataObject(data)
    End Sub

    Public Shared Function GetImage() As Image
        Return If(System.Windows.Forms.Clipboard.GetImage(), picture)
    End Function
End Class
