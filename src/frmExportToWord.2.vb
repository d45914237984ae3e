Public Class frmExportToWord
    Private selectedItem As Integer
    Private FilePath As String
    Private cmm As New PBComm.cComm

    Private Sub bntClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub

    Private Sub frmExportToWord_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Index As Integer
        Dim MyStatus As New frmStatus

        Me.Icon = iconicon

        For Index = 0 To TypeIndex - 1
            Me.lstPanelTypes.Items.Add(PanelTypeName(Index))
        Next
        With Me.lstPanelTypes
            ' CurrentPage must lie in 0 to TypeIndex - 1, or SetSelected throws.
            .SetSelected(CurrentPage, True)
            .SetItemChecked(CurrentPage, True)
        End With
        ' FilePath must end in "\" because SaveDoc and OpenExistingWordDoc append DocName directly
        ' to it.
        FilePath = strTheProjectPath & "\"
        Me.Cursor = Cursors.WaitCursor
        'Check if Microsoft Word(R) is running.
        On Error Resume Next
        ' GetObject with no path attaches to a Word instance that is already running.
        wdApp = GetObject(, "Word.Application")
        If Not wdApp Is Nothing Then
            MyStatus.Show("Linking to Microsoft Word...")
            wdDoc = wdApp.ActiveDocument
            Application.DoEvents()
            Threading.Thread.Sleep(300)
        Else    ' If Microsoft Word(R) is not running, open it.
            wdApp = CType(CreateObject("Word.Application", ""), Microsoft.Office.Interop.Word.Application)
            ' No Word object ends the load. Err may still hold the failed GetObject's number.
            If wdApp Is Nothing Then
                Err.Clear()
                MsgBox(Err.Description, vbInformation, "Export to Word")
                Me.Close()
                Exit Sub
            Else
                Err.Clear()
                MyStatus.Show("Starting Microsoft Word...")
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                wdDoc = wdApp.Documents.Add()
            End If
        End If
        MyStatus.Close()
        wdApp.Visible = True
        wdDoc.Activate()
        If Not wdApp.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize Then
            wdApp.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
        End If
        Me.txtDoc.Text = wdDoc.Name
        ' PreDocName is kept so a failed open can put the previous name back.
        PreDocName = txtDoc.Text
        Me.Show()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOpen.Click
        Me.Cursor = Cursors.WaitCursor
        If BrowseWordFile() Then
            OpenExistingWordDoc()
            bntOk.Focus()
            Application.DoEvents()
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntExist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bntExist.Click
        Me.bntOpen.Enabled = True
        bntOpen_Click(bntOpen, e)
    End Sub

    Private Function BrowseWordFile() As Boolean

        Dim strFileName As String
        Dim openFileDialog1 As OpenFileDialog
        Dim stream As System.IO.Stream = Nothing
        Dim num As Integer

        openFileDialog1 = New OpenFileDialog

        With openFileDialog1
            .Title = "Browse for Existing Document"
            ' Set filter for file extension and default file extension 
            .Filter = "All Microsoft Office Document Files (*.doc)|*.doc|All Files  (*.*)|*.*"
            .InitialDirectory = strTheProjectPath
            .DefaultExt = ".doc"
            ' Display the Open dialog box. 
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then

                ' InStrRev gives the 1-based position of the last "\", so it works as a 0-based
                ' length for the split below. For "C:\a\b.doc", num = 5, the name is "b.doc" and
                ' the path is "C:\a\", including the trailing backslash.
                num = InStrRev(.FileName, "\") ' Get the file path and file name components from the object. 
                strFileName = .FileName.Substring(num)

                ' Picking the document already shown is treated as no change, so it is not opened
                ' again.
                If strFileName = txtDoc.Text Then
                    Me.Cursor = Cursors.Default
                    Return False
                End If

                'Try to open the file. If it fails, an exception occurs.
                Try
                    stream = .OpenFile
                Catch exp As Exception
                    Application.DoEvents()
                    MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Export to Word - Error")
                    Return False
                End Try

                If Not (stream Is Nothing) Then
                    'The Open method returns a System.IO.Stream.
                    txtDoc.Text = strFileName
                    FilePath = .FileName.ToCharArray(0, num)
                    stream.Close()
                End If
                Return True
            Else
                Return False
            End If
        End With

    End Function

    ' ************ Open an existing Word document from within PBPrint. ***********
    Private Sub OpenExistingWordDoc()

        Try
            wdApp = GetObject(, "Word.Application")
        Catch exp As Exception
            If Err.Number > 0 Then
                wdApp = CType(CreateObject("Word.Application", ""), Microsoft.Office.Interop.Word.Application)
            End If
            Err.Clear()
        End Try

        With wdApp
            Try
                wdDoc = .Documents.Open(FilePath & DocName)
                With wdApp
                    .Visible = True
                    If Not (.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize) Then
                        .WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                    End If
                End With
            Catch e4 As Exception
                ' A failed open leaves Word and its open documents as they were.
                MsgBox("'" & DocName & "' could not be found." & vbCr & "Check the spelling of the file name, and verify that the file location is correct.", MsgBoxStyle.Exclamation, "Export to Word")
                Err.Clear()
                ' Restoring the text also restores DocName through TextChanged.
                txtDoc.Text = PreDocName
            End Try
        End With

        Me.Cursor = Cursors.Default
    End Sub

    ' ******** Transferring PBPrint files to Word. ***********
    Private Sub bntOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOk.Click
        'System used to resize the images before pasting them to a Word document
        'I choosed to use the Clipboard instead of saving the images resized in bitmap
        'because some laser printers does not support bitmap images.

        Me.Cursor = Cursors.WaitCursor

        ' Without a document name the Export button does nothing.
        If DocName <> "" Then
            PreDocName = DocName
            Dim index As Integer
            selectedItem = 0
            With Me.lstPanelTypes
                For index = 0 To .Items.Count - 1
                    ' This check counts highlighted items, while ExportToWordApp exports checked
                    ' items.
                    If .GetSelected(index) = True Then
                        selectedItem += 1
                    End If
                Next
            End With

            If selectedItem = 0 Then
                MsgBox("No panel type was selected to export.", MsgBoxStyle.Information, "Export to Word")
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            ExportToWordApp()
            Dim i As Integer
            For i = 0 To TypeIndex - 1
                ' Puts back the unscaled images from PanelTypeDocument_tmp, so the next export
                ' resizes from the originals and not from the scaled copies.
                PanelTypeDocument(i) = PanelTypeDocument_tmp(i)
            Next
        End If
        Me.Cursor = Cursors.Default

    End Sub
    Private Sub ExportToWordApp()
        'System used to resize the images before pasting them to a Word document
        'I choosed to use the Clipboard instead of saving the images resized in bitmap
        'because some laser printers does not support bitmap images.

        Dim selected As Integer
        Dim t As Integer = 0
        Dim index As Integer = lstPanelTypes.Items.Count - 1
        Dim x As String

        ' Drops the last character, which must be the "%" the list items carry and
        ' cmbSize_LostFocus adds when none is typed, e.g. "75%" becomes "75". The size text must
        ' not be empty, since a length of -1 makes ToCharArray throw; that error, or a text that
        ' holds no number, ends the export through the Catch below.
        Try
            x = New String(cmbSize.Text.ToCharArray(0, Len(cmbSize.Text) - 1))
            x = x / 100
            ' The export always targets whatever document is active in Word, which may not be the
            ' one named in txtDoc.
            wdDoc = wdApp.ActiveDocument
            wdDocRng = wdDoc.Range
            txtDoc.Text = wdDoc.Name
        Catch e1 As Exception
            MsgBox(e1.Message, MsgBoxStyle.Critical, "Export to Word - Error")
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' ********** Transferring design(s) **********
        For selected = 0 To index
            ' Only checked panel types are exported, in list order.
            If Me.lstPanelTypes.GetItemChecked(selected) = True Then
                t += 1
                PanelTypeDocument(selected) = cmm.ResizedBitmap(x, PanelTypeDocument_tmp(selected))
                ' The resized image goes to Word through the clipboard, replacing whatever the
                ' clipboard held.
                Clipboard.SetDataObject(PanelTypeDocument(selected))
                Try
                    ' "\EndOfSel" is Word's predefined bookmark for the end of the current
                    ' selection, so each image is pasted at the insertion point.
                    wdDocRng = wdDoc.Bookmarks.Item("\EndOfSel").Range
                    wdDocRng.Paste()
                Catch e3 As Exception
                    MsgBox(e3.Message, MsgBoxStyle.Critical, "Export to Word - Error")
                    Exit Sub
                End Try
            End If
        Next selected
        If t = 0 Then
            MsgBox("Select a panel type to export.", MsgBoxStyle.Information, "Export to Word")
        End If
    End Sub
    ' ********** Create a new Microsoft Word document. *************
    Private Sub CreateNewWordDocument()
        Try
            wdApp = GetObject(, "Word.Application")
        Catch exp As Exception
            If Err.Number > 0 Then
                wdApp = CType(CreateObject("Word.Application", ""), Microsoft.Office.Interop.Word.Application)
            End If
            Err.Clear()
        End Try

        With wdApp
            wdDoc = .Documents.Add
            txtDoc.Text = wdDoc.Name
            .Visible = True
            .WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
        End With

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntNew.Click
        Me.Cursor = Cursors.WaitCursor
        ' A new document has no file to browse for, and bntExist_Click enables this button again.
        Me.bntOpen.Enabled = False     ' Disable bntOpen button.
        CreateNewWordDocument()
        bntOk.Focus()
        Application.DoEvents()
    End Sub

    Private Sub txtDoc_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDoc.TextChanged
        ' DocName always mirrors the trimmed text box, and opening, exporting and saving all read
        ' it.
        DocName = Trim(Me.txtDoc.Text)
    End Sub

    Private Sub cmbSize_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSize.LostFocus
        ' A "%" is added when missing, because ExportToWordApp strips the last character before
        ' reading the number.
        If cmbSize.Text.IndexOf("%") < 0 Then
            cmbSize.Text = cmbSize.Text & "%"
        End If
        cmbSize.Text = Trim(cmbSize.Text)
        cmm.UpdateCombobox(cmbSize)
    End Sub

    Private Sub SaveDoc()

        Dim FileName As String

        ' A non-empty name is needed, otherwise Save does nothing.
        If DocName > "" Then
            Me.Cursor = Cursors.WaitCursor
            Try
                FileName = FilePath & DocName  'Save the file into a location folder (specified by the user).
                ' Alerts are turned off so Save and SaveAs do not stop on Word prompts, and turned
                ' back on after the save.
                wdApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone
                If System.IO.File.Exists(FileName) OrElse System.IO.File.Exists(FileName & ".doc") Then
                    ' This dialog is always on top, so TopMost is cleared while saving to let
                    ' Word's windows come in front, then set again.
                    Me.TopMost = False
                    wdApp.ActiveDocument.Save()
                    Application.DoEvents()
                    Me.TopMost = True
                Else
                    wdApp.ActiveDocument.SaveAs(FileName)
                End If
                bntOk.Focus()
            Catch exp As Exception
                MsgBox(exp.Message, MsgBoxStyle.Information, "Export to Word - Error")
            End Try
            wdApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsAll
            Me.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub bntSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bntSave.Click
        SaveDoc()
    End Sub

    Private Sub bntOk_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bntOk.MouseMove
        On Error Resume Next
        ' Hovering over Export refreshes the name from Word's active document. On Error Resume
        ' Next keeps this quiet when Word has no document open.
        txtDoc.Text = wdApp.ActiveDocument.Name
    End Sub

End Class
