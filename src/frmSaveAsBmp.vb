''' <summary>
''' Asks for the folder that Save as Bitmap writes to, starting at the folder it is given. OK
''' closes it with DialogResult.OK, and SaveTo then holds the chosen folder.
''' </summary>
Public Class frmSaveAsBmp
    Inherits Form
    Private ReadOnly txtFolder As New TextBox With {.Location = New Point(8, 10), .Width = 300}
    Private WithEvents bntBrowse As New Button With {.Text = "...", .Location = New Point(314, 8), .Width = 30}
    Private ReadOnly bntOk As New Button With {.Text = "OK", .Location = New Point(198, 40), .DialogResult = DialogResult.OK}
    Private ReadOnly bntCancel As New Button With {.Text = "Cancel", .Location = New Point(276, 40), .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal folder As String)
        Text = "Save as Bitmap"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(352, 72)
        MaximizeBox = False
        MinimizeBox = False
        TopMost = True
        txtFolder.Text = folder
        Controls.AddRange(New Control() {txtFolder, bntBrowse, bntOk, bntCancel})
        AcceptButton = bntOk
        CancelButton = bntCancel
    End Sub

    Public ReadOnly Property SaveTo As String
        Get
            Return txtFolder.Text
        End Get
    End Property

    Private Sub bntBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bntBrowse.Click
        Using dlg As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = dlg.SelectedPath
        End Using
    End Sub
End Class
