' Lets the user pick panel types and a size, then pastes resized images of them into a Word
' document and can save it. Loading the form attaches to a running Word or starts one, and the
' New, Exist and browse buttons choose which document is used. The text box holds the shared
' state: each change to it is trimmed into DocName, which Export and Save read. FilePath holds the
' folder from the browse dialog. Export pastes each checked type at the end of the active
' document's selection, and Save writes to FilePath plus DocName.
Imports Microsoft.Office.Interop

Public Class frmExportToWord

    ''' <summary>
    ''' Count of highlighted list rows, taken anew by each Export; the export runs only when it is
    ''' above zero.
    ''' </summary>
    Private selectedItem As Integer
    ''' <summary>
    ''' Folder with a trailing backslash. It starts as the project folder and is replaced by the
    ''' folder of a file that BrowseWordFile takes.
    ''' </summary>
    Private FilePath As String
    Private cmm As New PBComm.cComm

    Private Sub bntClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub

    Private Sub frmExportToWord_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim frm As New frmStatus
        Me.Icon = mPublic.iconicon

        ' Fills the list with one row per panel type, then highlights and checks the current
        ' page's type so one item is ready to export.
        For i As Integer = 0 To TypeIndex - 1
            lstPanelTypes.Items.Add(PanelTypeName(i))
        Next

        With lstPanelTypes
            .SetSelected(CurrentPage, True)
            .SetItemChecked(CurrentPage, True)
        End With

        FilePath = strTheProjectPath & "\"

        Me.Cursor = Cursors.WaitCursor

        ' Determine if an instance of Microsoft Word is already running.
        On Error Resume Next
        ' With no path, GetObject returns a running Word; Err.Number stays 0 only when one was
        ' found, and then no new document is added.
        wdApp = GetObject(, "Word.Application")
        If Err.Number = 0 Then
            frm.Show("Linking to Microsoft Word...")
            wdDoc = wdApp.ActiveDocument
            Application.DoEvents()
            Threading.Thread.Sleep(300)
        Else
            ' The failed GetObject's error is cleared, so any error from CreateObject, such as 429
            ' when Word cannot be started, ends the load.
            Err.Clear()
            wdApp = CreateObject("Word.Application")
            If Err.Number <> 0 Then
                wdApp = Nothing
                MsgBox(Err.Description, MsgBoxStyle.Information, "Export to Word")
                Err.Clear()
                Me.Close()
                Exit Sub
            End If
            Err.Clear()
            frm.Show("Starting Microsoft Word...")
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            wdDoc = wdApp.Documents.Add
        End If
        frm.Close()

        wdApp.Visible = True 'Make Visible 
        wdDoc.Activate()
        If Not wdApp.WindowState = Word.WdWindowState.wdWindowStateMaximize Then wdApp.WindowState = Word.WdWindowState.wdWindowStateMaximize
        txtDoc.Text = wdDoc.Name
        ' Kept so a failed open in OpenExistingWordDoc can put the previous name back.
        PreDocName = txtDoc.Text

        Me.Show()
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub bntOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOpen.Click
        Me.Cursor = Cursors.WaitCursor
        ' The document is opened only when a different file was picked and could be read; a cancel
        ' or the same name leaves Word as it is.
        If BrowseWordFile() Then OpenExistingWordDoc() : bntOk.Focus() : Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntExist_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntExist.Click
        bntOpen.Enabled = True
        bntOpen_Click(bntOpen, e)
    End Sub

    Private Function BrowseWordFile() As Boolean
        Dim myStream As IO.Stream = Nothing
        Dim DocName As String
        Dim SeparatorIndex As Integer
        Dim TheFileDialog As New OpenFileDialog

        With TheFileDialog
            .Title = "Browse for Existing Document"
            .Filter = "All Microsoft Office Document Files (*.doc)|*.doc|All Files  (*.*)|*.*"
            .InitialDirectory = strTheProjectPath
            .DefaultExt = ".doc"

            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' InStrRev is 1-based, so it gives the count of characters up to and including the
                ' last folder separator. For "C:\Docs\a.doc" it is 8, so Substring(8) gives "a.doc" and
                ' the first 8 characters give "C:\Docs\".
                SeparatorIndex = InStrRev(.FileName, IO.Path.DirectorySeparatorChar)
                DocName = .FileName.Substring(SeparatorIndex)

                If DocName = txtDoc.Text Then
                    Me.Cursor = Cursors.Default
                    Return False
                End If

                Try
                    ' The stream is opened only to prove the file can be read. Writing txtDoc
                    ' fires TextChanged, which is how DocName gets the new name.
                    myStream = .OpenFile
                Catch ex As Exception
                    Application.DoEvents()
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Export to Word - Error")
                    Return False
                End Try
                If Not (myStream Is Nothing) Then
                    txtDoc.Text = DocName
                    FilePath = New String(.FileName.ToCharArray(0, SeparatorIndex))
                    myStream.Close()
                End If

                Return True
            Else
                Return False
            End If
        End With

    End Function


    Private Sub OpenExistingWordDoc()
        Try
            ' GetObject throws when no Word is running, and the catch then starts a new instance.
            wdApp = GetObject(, "Word.Application")
        Catch ex As Exception
            If Err.Number > 0 Then wdApp = CreateObject("Word.Application")
            Err.Clear()
        End Try

        With wdApp
            Try
                wdDoc = .Documents.Open(FilePath & DocName)
                .Visible = True
                If Not .WindowState = Word.WdWindowState.wdWindowStateMaximize Then .WindowState = Word.WdWindowState.wdWindowStateMaximize
            Catch ex As Exception
                ' Word and its open documents are left as they were when the open fails.
                ' Restoring the text also restores DocName through TextChanged.
                MsgBox("'" & DocName & "' could not be found." & vbCr & _
                       "Check the spelling of the file name, and verify that the file location is correct.", _
                       MsgBoxStyle.Exclamation, "Export to Word")
                Err.Clear()
                txtDoc.Text = PreDocName
            End Try
        End With
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOk.Click
        Dim i As Integer
        Me.Cursor = Cursors.WaitCursor
        ' DocName is empty only when the text box is blank.
        If DocName <> "" Then
            PreDocName = DocName
            selectedItem = 0
            With lstPanelTypes
                For i = 0 To .Items.Count - 1
                    If .GetSelected(i) Then selectedItem += 1
                Next
            End With

            If selectedItem = 0 Then
                MsgBox("No panel type was selected to export.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Export to Word")
                Me.Cursor = Cursors.Default
                Exit Sub
            Else
                ExportToWordApp()
                ' Puts the unscaled images back into PanelTypeDocument after the export has filled
                ' it with resized copies.
                For i = 0 To TypeIndex - 1
                    PanelTypeDocument(i) = PanelTypeDocument_tmp(i)
                Next
            End If
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ExportToWordApp()


        Dim count, i As Integer
        count = lstPanelTypes.Items.Count - 1

        ' Drops the last character, the percent sign, so "50%" becomes "50". Dividing by 100
        ' stores "0.5" back in RatioS, and that value is passed to ResizedBitmap. An empty box, or
        ' one that holds no number, ends the export through the Catch below.
        Dim RatioS As String
        Dim SelCount As Integer

        Try
            RatioS = New String(cmbSize.Text.ToCharArray(0, Len(cmbSize.Text) - 1))
            RatioS = RatioS / 100
            ' Export always targets whatever document is active in Word, whichever button chose
            ' it.
            wdDoc = wdApp.ActiveDocument
            wdDocRng = wdDoc.Range
            txtDoc.Text = wdDoc.Name
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Export to Word - Error")
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try


        For i = 0 To count
            ' Only checked rows are exported, in list order, each pasted through the clipboard.
            If lstPanelTypes.GetItemChecked(i) Then
                SelCount += 1
                PanelTypeDocument(i) = cmm.ResizedBitmap(RatioS, PanelTypeDocument_tmp(i))
                Clipboard.SetDataObject(PanelTypeDocument(i))
                Try
                    ' "\EndOfSel" is Word's predefined bookmark for the end of the current
                    ' selection. Each image therefore follows the previous paste.
                    wdDocRng = wdDoc.Bookmarks.Item("\EndOfSel").Range
                    wdDocRng.Paste()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Export to Word - Error")
                    ' A failed paste stops the loop, so the later checked types are not pasted.
                    Exit Sub
                End Try
            End If
        Next
        If SelCount = 0 Then MsgBox("Select a panel type to export.", MsgBoxStyle.Information, "Export to Word")
    End Sub

    Private Sub bntNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntNew.Click
        Me.Cursor = Cursors.WaitCursor
        bntOpen.Enabled = False
        CreateNewWordDocument()
        bntOk.Focus()
        Application.DoEvents()
    End Sub

    Private Sub CreateNewWordDocument()
        Try
            wdApp = GetObject(, "Word.Application")
        Catch ex As Exception
            If Err.Number > 0 Then wdApp = CreateObject("Word.Application")
            Err.Clear()
        End Try

        With wdApp
            wdDoc = .Documents.Add
            txtDoc.Text = wdDoc.Name
            .Visible = True
            .WindowState = Word.WdWindowState.wdWindowStateMaximize
        End With

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub txtDoc_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDoc.TextChanged
        DocName = Trim(txtDoc.Text)
    End Sub

    Private Sub cmbSize_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSize.LostFocus
        ' A bare number such as "60" becomes "60%", which keeps it in the form ExportToWordApp
        ' strips.
        If cmbSize.Text.IndexOf("%") < 0 Then cmbSize.Text += "%"
        cmbSize.Text = Trim(cmbSize.Text)
        cmm.UpdateCombobox(cmbSize)
    End Sub

    Private Sub SaveDoc()
        Dim fPath As String
        ' A string comparison that is true for any non-empty name.
        If DocName > "" Then
            Me.Cursor = Cursors.WaitCursor
            Try
                fPath = FilePath & DocName
                wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
                ' The existence test takes the name as it is or with ".doc" added. If that file is
                ' found, the active document is saved in place; otherwise SaveAs writes to FilePath
                ' plus DocName. DisplayAlerts is set to none first so Word raises no prompts, and
                ' set back to all after the save.
                If IO.File.Exists(fPath) OrElse IO.File.Exists(fPath & ".doc") Then
                    ' TopMost is dropped while Word saves so this form does not stay above Word,
                    ' then it is restored.
                    Me.TopMost = False
                    wdApp.ActiveDocument.Save()
                    Application.DoEvents()
                    Me.TopMost = True
                Else
                    wdApp.ActiveDocument.SaveAs(fPath)
                End If
                bntOk.Focus()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Export to Word - Error")
            End Try
            wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsAll
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub bntSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntSave.Click
        SaveDoc()
    End Sub

    Private Sub bntOk_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bntOk.MouseMove
        ' Errors are ignored, for example when Word has no document. Hovering over Export resyncs
        ' the text box, and with it DocName, to the document active in Word.
        On Error Resume Next
        txtDoc.Text = wdApp.ActiveDocument.Name
    End Sub

End Class
