' Drives a running or newly started Excel instance from the dialog and pastes the checked
' panel-type pictures into the active sheet, one per row going down from the active cell. Load
' attaches to Excel or starts it, the New and Exist buttons switch the target workbook, Export
' resizes and pastes, and Save writes the workbook back to disk. The handlers share Excel objects
' and names (xlAPP, XlBook, BookName, SelectedRange) held outside this class. BookName is fed only
' through txtBook's TextChanged event, so any code that sets txtBook.Text also changes the
' workbook that Export and Save act on.
Imports Microsoft.Office.Interop
Imports PBComm

Public Class frmExportToExcel
    Private ExcelError As Boolean
    ''' <summary>
    ''' Folder of the target workbook, always ending in a backslash, so that FilePath &amp; BookName
    ''' forms a full path for both opening and saving.
    ''' </summary>
    Private FilePath As String
    ''' <summary>
    ''' Count of highlighted list rows, taken anew on each Export click.
    ''' </summary>
    Private selectedItem As Integer
    Dim cmm As New cComm

    Private Sub frmExportExcel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim frm As New frmStatus
        Me.Icon = iconicon

        ' One row per panel type, so a row index equals the panel-type index used by
        ' PanelTypeDocument and PanelTypeDocument_tmp.
        For i As Integer = 0 To TypeIndex - 1
            lstPanelTypes.Items.Add(PanelTypeName(i))
        Next

        With lstPanelTypes
            .SetSelected(CurrentPage, True)
            .SetItemChecked(CurrentPage, True)
        End With

        FilePath = strTheProjectPath & "\"
        Me.Cursor = Cursors.WaitCursor
        On Error Resume Next
        ' With On Error Resume Next active, a failed attach leaves xlAPP as Nothing rather than
        ' raising, which sends control to the start-Excel branch.
        xlAPP = GetObject(, "Excel.Application")
        If Not xlAPP Is Nothing Then
            frm.Show("Linking to Microsoft Excel...")
            XlBook = xlAPP.ActiveWorkbook
            Application.DoEvents()
            Threading.Thread.Sleep(300)
        Else
            xlAPP = CreateObject("Excel.Application")
            ' No Excel object after CreateObject means Excel cannot be started (error 429), and
            ' the dialog closes. Err may still hold the failed GetObject's number.
            If xlAPP Is Nothing Then
                Err.Clear()
                MsgBox("Microsoft Excel is not installed in you'r computer.", MsgBoxStyle.Information, "Export to Excel")
                Me.Close()
                Exit Sub
            End If
            Err.Clear()
            frm.Show("Starting Microsoft Excel...")
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            XlBook = xlAPP.Workbooks.Add
        End If
        frm.Close()
        ' Filling the text box also sets BookName and PreBookName, the name the open-failure path
        ' falls back to.
        txtBook.Text = XlBook.Name
        PreBookName = txtBook.Text
        xlAPP.Visible = True
        If xlAPP.WindowState <> Excel.XlWindowState.xlMaximized Then
            xlAPP.WindowState = Excel.XlWindowState.xlMaximized
        End If
        Me.Show()

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub

    Private Sub bntNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntNew.Click
        Me.Cursor = Cursors.WaitCursor
        bntOpen.Enabled = False
        CreateNewExcelWorkbook()
        bntOk.Focus()
        Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' GetObject throws when no Excel instance is running, and the Catch then starts one, so a new
    ''' workbook can always be added afterwards.
    ''' </summary>
    Private Sub CreateNewExcelWorkbook()
        Dim ex As Exception
        Try
            xlAPP = GetObject(, "Excel.Application")

        Catch ex
            If Err.Number > 0 Then
                xlAPP = CreateObject("Excel.Application")
            End If
            Err.Clear()
        End Try

        With xlAPP
            Try
                XlBook = .Workbooks.Add()
                txtBook.Text = XlBook.Name
                .Visible = True
                ' Records the active cell of the new book as the first paste position.
                SelectedRange = GetSelectedRange(xlAPP.ActiveCell.Address)
                xlAPP.WindowState = Excel.XlWindowState.xlMaximized
            Catch ex
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Removes every "$" from an absolute address, e.g. "$B$3" becomes "B3", so the export can
    ''' split it into a column part and a row part.
    ''' </summary>
    Private Function GetSelectedRange(ByVal tmp As String) As String
        While 1
            Dim k As Integer = tmp.IndexOf("$")
            If k < 0 Then Exit While
            tmp = tmp.Remove(k, 1)
        End While

        Return tmp
    End Function

    Private Sub bntOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOpen.Click
        Me.Cursor = Cursors.WaitCursor
        If BrowseExcelFile() Then
            OpenExcelWorkbook()
            bntOk.Focus()
            Application.DoEvents()
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntExist_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntExist.Click
        bntOpen.Enabled = True
        ' Reuses the browse-and-open path so both buttons behave the same way.
        bntOpen_Click(bntOpen, e)
    End Sub

    Private Function BrowseExcelFile() As Boolean
        Dim fs As System.IO.Stream = Nothing
        Dim BookName As String
        Dim i As Integer

        Dim OpenFileDlg As New OpenFileDialog

        With OpenFileDlg
            .Title = "Browse for Excel file..."
            .Filter = "All Microsoft Office Excel Files (*.xls)|*.xls|All Files  (*.*)|*.*"
            .InitialDirectory = strTheProjectPath
            .DefaultExt = ".xls"
            If .ShowDialog() = DialogResult.OK Then
                ' InStrRev gives the 1-based position of the last folder separator, e.g. 5 for
                ' "C:\x\a.xls", so Substring(5) gives "a.xls" and the first 5 characters give
                ' "C:\x\" with its trailing backslash.
                i = InStrRev(.FileName, IO.Path.DirectorySeparatorChar)
                BookName = .FileName.Substring(i)
                ' Choosing the workbook already named in the box is ignored, and nothing is
                ' reopened.
                If BookName = txtBook.Text Then
                    Return False
                End If
                Try
                    ' Opening the stream only checks that the file can be read; the stream is
                    ' closed at once and Excel opens the file itself.
                    fs = .OpenFile()

                Catch ex As Exception
                    Application.DoEvents()
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Export to Excel - Error")
                    Return False
                End Try
                If Not fs Is Nothing Then
                    ' Setting the text box fires TextChanged, which stores the name in BookName
                    ' for OpenExcelWorkbook.
                    txtBook.Text = BookName
                    FilePath = CType(.FileName.ToCharArray(0, i), String)
                    fs.Close()
                End If
                Return True
            Else
                Return False
            End If
        End With

    End Function

    Private Sub OpenExcelWorkbook()
        Dim ex As Exception
        Try
            xlAPP = GetObject(, "Excel.Application")
        Catch ex
            If Err.Number > 0 Then
                xlAPP = CreateObject("Excel.Application")
            End If
            Err.Clear()
        End Try

        With xlAPP
            Try
                XlBook = .Workbooks.Open(FilePath & BookName)
                .Visible = True

            Catch ex
                ' On failure Excel and its open workbooks are left as they were, and the text box
                ' falls back to the previous workbook name.
                MsgBox("'" & BookName & "' could not be found." & vbCr & _
                        "Check the spelling of the file name, and verify that the file location is correct.", _
                        MsgBoxStyle.Exclamation, "Export to Excel")

                Err.Clear()
                ExcelError = True
                txtBook.Text = PreBookName
                XlBook = Nothing
            End Try
        End With

    End Sub

    Private Sub bntOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOk.Click
        ' BookName comes from the text box, so an empty box stops the export.
        If BookName = "" Then
            Exit Sub
        End If
        Dim i As Integer
        Me.Cursor = Cursors.WaitCursor
        selectedItem = 0
        For x As Integer = 0 To lstPanelTypes.Items.Count - 1
            If lstPanelTypes.GetSelected(x) Then
                selectedItem += 1
            End If
        Next
        If selectedItem = 0 Then
            MsgBox("No panel type was selected.", MsgBoxStyle.Information, "Export to Excel")
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        ExportToExcelApp()
        ' Restores the stored pictures after the export, so the resizing done during the export is
        ' not kept in PanelTypeDocument.
        For i = 0 To TypeIndex - 1
            PanelTypeDocument(i) = PanelTypeDocument_tmp(i)
        Next

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ExportToExcelApp()
        Dim tmpR As String = ""
        Dim tmpC As String = ""
        Dim ColNumb As Integer
        Dim RowNumb As Integer
        Dim SheetPosition As Integer = lstPanelTypes.Items.Count - 1
        Dim PanelCount As Integer
        ' Drops the last character (the "%" added by cmbSize_LostFocus) and divides by 100, e.g.
        ' "75%" gives 0.75 as the scale passed to ResizedBitmap. An empty box, or one that holds
        ' no number, ends the export through the Catch below.
        Dim sizep As String

        Try
            sizep = New String(cmbSize.Text.ToCharArray(0, Len(cmbSize.Text) - 1))
            sizep = sizep / 100
            ' The target is whatever workbook and sheet are active in Excel right now, not
            ' necessarily the one named in the text box.
            XlBook = xlAPP.ActiveWorkbook
            XlSheet = XlBook.ActiveSheet
            BookName = XlBook.Name
            SheetName = XlSheet.Name
            SelectedRange = GetSelectedRange(xlAPP.ActiveCell.Address)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
            Exit Sub
        End Try

        For x As Integer = 0 To SheetPosition
            If lstPanelTypes.GetItemChecked(x) Then
                PanelCount += 1
                PanelTypeDocument(x) = cmm.ResizedBitmap(sizep, PanelTypeDocument_tmp(x))
                Clipboard.SetDataObject(PanelTypeDocument(x))
                Try
                    ColNumb = SelectedRange.Length - 1
                    Dim Ri As Integer
                    ' Splits the address into its letters and its digits, e.g. "B3" gives tmpC "B"
                    ' and tmpR "3".
                    For Ri = 0 To ColNumb
                        If IsNumeric(SelectedRange.Substring(Ri, 1)) = False Then
                            tmpC = tmpC & SelectedRange.Substring(Ri, 1)
                            tmpC = tmpC.Trim
                        Else
                            tmpR = tmpR & SelectedRange.Substring(Ri, 1)
                            tmpR = tmpR.Trim
                        End If
                    Next

                    XlSheet.Range(SelectedRange).Select()
                    XlSheet.PasteSpecial("Bitmap")
                    ' Moves one row down in the same column, e.g. "B3" becomes "B4", so the next
                    ' picture goes in the next cell; tmpC and tmpR are then cleared for the next
                    ' split.
                    SelectedRange = tmpC & CStr(CInt(tmpR) + 1)
                    tmpC = Nothing
                    tmpR = Nothing

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
                    ' The first paste error stops the whole export, and the remaining checked
                    ' types are skipped.
                    Exit Sub
                End Try

            End If
        Next

        If PanelCount = 0 Then
            MsgBox("Select a panel type to export", MsgBoxStyle.Information, "Export to Excel")
            Exit Sub
        End If

    End Sub

    Private Sub bntSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntSave.Click
        ' Any non-empty name compares greater than "", so this only skips saving when there is no
        ' name.
        If BookName > "" Then
            Me.Cursor = Cursors.WaitCursor
            Dim full_name As String = FilePath & BookName
            Try
                ' Stops Excel from showing prompts, such as an overwrite question, during the
                ' save only; they are turned back on after it.
                xlAPP.DisplayAlerts = False
                If System.IO.File.Exists(full_name) OrElse System.IO.File.Exists(full_name & ".xls") Then
                    ' The dialog is TopMost, so it is lowered while Excel saves and then raised
                    ' again.
                    TopMost = False
                    xlAPP.ActiveWorkbook.Save()
                    Application.DoEvents()
                    TopMost = True
                Else
                    ' When no such file, with or without ".xls", exists in FilePath, SaveAs writes a
                    ' new file under that path.
                    xlAPP.ActiveWorkbook.SaveAs(full_name)
                End If
                bntOk.Focus()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Export to Excel - Error")
            End Try
            xlAPP.DisplayAlerts = True
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub txtbook_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBook.TextChanged
        BookName = Trim(txtBook.Text)
    End Sub

    Private Sub cmbSize_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSize.LostFocus
        ' Makes sure the text ends in "%", e.g. "60" becomes "60%", because the export removes the
        ' last character before reading the number.
        If cmbSize.Text.IndexOf("%") < 0 Then
            cmbSize.Text = cmbSize.Text & "%"
        End If
        cmbSize.Text = Trim(cmbSize.Text)
        cmm.UpdateCombobox(cmbSize)
    End Sub

    Private Sub bntOk_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bntOk.MouseMove
        On Error Resume Next
        ' Follows the workbook the user has switched to in Excel, so BookName is current before
        ' Export is clicked; any error here is ignored.
        txtBook.Text = xlAPP.ActiveWorkbook.Name
    End Sub
End Class
