''' <summary>
''' A small window that tells what the export forms are doing while Excel or Word starts.
''' </summary>
Public Class frmStatus
    Inherits Form
    Private ReadOnly lblStatus As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(260, 50)
        ShowInTaskbar = False
        TopMost = True
        Controls.Add(lblStatus)
    End Sub

    Public Overloads Sub Show(ByVal message As String)
        lblStatus.Text = message
        Show()
        Refresh()
    End Sub
End Class
