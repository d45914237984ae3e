' Attaches to a running Excel instance or starts one, then pastes bitmaps of the checked panel
' types into the active worksheet, one per row going down from the active cell. Load picks a
' workbook (the active one or a new one), and New or Open can replace it; OK calls
' ExportToExcelApp, which resizes each checked image by the cmbSize percentage, puts it on the
' clipboard and pastes it. Save writes the active workbook to FilePath & BookName. BookName
' mirrors txtBook through its TextChanged handler, and FilePath is set at load and by
' BrowseExcelFile.
Imports PBComm
Imports Microsoft.Office.Interop

Public Class frmExportToExcel

    ''' <summary>
    ''' FilePath always ends in a backslash so BookName can be appended to it directly; ExcelError
    ''' is set only when opening a workbook fails.
    ''' </summary>
    Dim ExcelError As Boolean, FilePath As String
    ''' <summary>
    ''' Counts highlighted list entries, not checked ones; it gates the export in bntOk_Click, while
    ''' the export itself uses the checked state.
    ''' </summary>
    Dim selectedItem As Integer
    Private cmm As New cComm

    Private Sub frmExportExcel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim frm As New frmStatus

        Icon = iconicon
        ' ADD SIPLAY TYPE NAMES TO LIST
        For i As Integer = 0 To TypeIndex - 1
            ' List position i must match index i of PanelTypeName, PanelTypeDocument and
            ' PanelTypeDocument_tmp, because the export looks images up by list index.
            lstPanelTypes.Items.Add(PanelTypeName(i))
        Next i
        With lstPanelTypes ' Check the current page in PanelType's list.
            ' CurrentPage must be a valid index into the list just filled, or SetSelected raises.
            .SetSelected(CurrentPage, True)
            .SetItemChecked(CurrentPage, True)
        End With

        FilePath = strTheProjectPath & "\"
        Me.Cursor = Cursors.WaitCursor

        ' Checking for Excel availability.
        On Error Resume Next
        ' With Resume Next active, GetObject failing when no Excel is running leaves xlAPP
        ' Nothing, which sends control to CreateObject.
        xlAPP = GetObject(, "Excel.Application")
        If Not xlAPP Is Nothing Then
            frm.Show("Linking to Microsoft Excel...")
            XlBook = xlAPP.ActiveWorkbook
            ' DoEvents and the short sleep give the status form time to paint before the slower
            ' Excel calls.
            Application.DoEvents()
            Threading.Thread.Sleep(300)
        Else
            xlAPP = CreateObject("Excel.Application")
            ' No Excel object closes the dialog. Err may still hold the failed GetObject's number.
            If xlAPP Is Nothing Then
                Err.Clear()
                MsgBox("Microsoft Excel is not installed in you'r computer.", _
                            MsgBoxStyle.Information, "Export to Excel")
                Me.Close()
                Exit Sub
            End If
            Err.Clear()
            frm.Show("Starting Microsoft Excel...")
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            XlBook = xlAPP.Workbooks.Add()
        End If
        frm.Close()

        txtBook.Text = XlBook.Name
        ' PreBookName keeps this name so a failed open can put it back into txtBook.
        PreBookName = txtBook.Text
        xlAPP.Visible = True
        If Not xlAPP.WindowState = Excel.XlWindowState.xlMaximized Then xlAPP.WindowState = Excel.XlWindowState.xlMaximized

        Me.Show()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub

    Private Sub bntNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntNew.Click
        Me.Cursor = Cursors.WaitCursor
        ' Open stays disabled after a new workbook is made until bntExist enables it again.
        bntOpen.Enabled = False
        CreateNewExcelWorkbook()
        bntOk.Focus()
        Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub CreateNewExcelWorkbook()
        Try ' Checking for Excel availability.
            ' GetObject throws when Excel is not running; the Catch then starts a new instance.
            xlAPP = GetObject(, "Excel.Application")
        Catch Exp As Exception
            If Err.Number > 0 Then
                xlAPP = CType(CreateObject("Excel.Application"), Excel.Application)
            End If
            Err.Clear()
        End Try
        With xlAPP
            Try
                XlBook = .Workbooks.Add()
                txtBook.Text = XlBook.Name
                .Visible = True
                ' The export starts pasting at this cell, with its address stripped of "$".
                SelectedRange = GetSelectedRange(xlAPP.ActiveCell.Address())
                .WindowState = Excel.XlWindowState.xlMaximized
            Catch exp As Exception
                MsgBox(exp.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Removes the first "$" on each pass until IndexOf returns -1, so "$B$12" becomes "B12"; text
    ''' without "$", or an empty string, comes back unchanged.
    ''' </summary>
    Private Function GetSelectedRange(ByVal tmp As String) As String
        Dim i As Integer
        While True
            i = tmp.IndexOf("$")
            If i >= 0 Then
                tmp = tmp.Remove(i, 1)
            Else
                Exit While
            End If
        End While
        Return tmp
    End Function

    Private Sub bntOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOpen.Click
        Me.Cursor = Cursors.WaitCursor
        ' BrowseExcelFile returns False on cancel, on picking the book already shown, or when the
        ' file cannot be opened, so OpenExcelWorkbook runs only after a new name and path are
        ' stored.
        If BrowseExcelFile() = True Then
            OpenExcelWorkbook()
            bntOk.Focus()
            Application.DoEvents()
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub bntExist_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntExist.Click
        bntOpen.Enabled = True
        bntOpen_Click(bntOpen, e)
    End Sub

    Private Function BrowseExcelFile() As Boolean
        Dim diag As OpenFileDialog = New OpenFileDialog
        Dim stm As System.IO.Stream = Nothing
        Dim Pname As String, i As Integer
        With diag
            .Title = "Browse for Excel file..."
            .Filter = "All Microsoft Office Excel Files (*.xls)|*.xls|All Files  (*.*)|*.*"
            .InitialDirectory = strTheProjectPath
            .DefaultExt = ".xls"
            If .ShowDialog = DialogResult.OK Then
                ' InStrRev gives the 1-based position of the last backslash, which is the 0-based
                ' index just after it: for "C:\P\a.xls" i is 5, Substring(5) is "a.xls" and
                ' ToCharArray(0, 5) is "C:\P\". With no backslash i is 0, giving the whole name
                ' and an empty FilePath.
                i = InStrRev(.FileName, "\")
                Pname = .FileName.Substring(i)
                If Pname = txtBook.Text Then Return False

                Try ' checking the previous book's name before changing.
                    ' Opening a stream only tests that the file can be read; txtBook and FilePath
                    ' change only after it succeeds, and setting txtBook also updates BookName,
                    ' which OpenExcelWorkbook uses.
                    stm = .OpenFile()
                Catch FileE As Exception
                    Application.DoEvents()
                    MsgBox(FileE.Message, MsgBoxStyle.Exclamation, "Export to Excel - Error")
                    Return False
                End Try ' Checking the Book's name.
                If Not stm Is Nothing Then
                    txtBook.Text = Pname
                    FilePath = New String(.FileName.ToCharArray(0, i))
                    stm.Close()
                End If
                Return True
            Else
                Return False
            End If
        End With
    End Function

    Private Sub OpenExcelWorkbook()
        Try ' Checking for Excel availability.
            xlAPP = GetObject(, "Excel.Application")
        Catch Exp As Exception
            If Err.Number > 0 Then
                xlAPP = CType(CreateObject("Excel.Application"), Excel.Application)
            End If
            Err.Clear()
        End Try
        With xlAPP
            Try
                ' The path joins FilePath and BookName as stored by BrowseExcelFile.
                XlBook = .Workbooks.Open(FilePath & BookName)
                .Visible = True
            Catch exp As Exception
                MsgBox("'" & BookName & "' could not be found." & vbCr & _
                       "Check the spelling of the file name, and verify that the file " & _
                       "location is correct.", MsgBoxStyle.Exclamation, "Export to Excel")
                Err.Clear()
                ExcelError = True
                ' Resetting txtBook also resets BookName through its TextChanged handler.
                txtBook.Text = PreBookName
                XlBook = Nothing
                Exit Sub
            End Try
        End With
    End Sub

    Private Sub bntOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOk.Click
        Dim i As Integer

        ' With no book name nothing happens and no message is shown.
        If Not BookName = "" Then

            Me.Cursor = Cursors.WaitCursor

            ' Check if any items in panel type list were selected if not you cannot save
            selectedItem = 0
            With Me.lstPanelTypes
                For i = 0 To .Items.Count - 1
                    If .GetSelected(i) Then
                        selectedItem = selectedItem + 1
                    End If
                Next i
            End With

            If (selectedItem = 0) Then
                MsgBox("No panel type was selected.", MsgBoxStyle.Information, "Export to Excel")
                Me.Cursor = Cursors.Default
                Exit Sub
            Else
                ExportToExcelApp()
                ' The export overwrites PanelTypeDocument with resized copies; restoring from
                ' PanelTypeDocument_tmp keeps the stored images at their full size.
                For i = 0 To TypeIndex - 1
                    PanelTypeDocument(i) = PanelTypeDocument_tmp(i)
                Next i
                Me.Cursor = Cursors.Default
            End If

        End If
    End Sub

    Private Sub ExportToExcelApp()
        Dim i As Integer , z As Integer
        Dim ColumnLetters As String = "", RowDigits As String = ""
        Dim c As Integer, PanelTypesNum As Integer

        PanelTypesNum = lstPanelTypes.Items.Count - 1
        ' Drops the last character, which cmbSize_LostFocus ensures is a "%", then scales to a
        ' fraction, so "75%" becomes "75" and then 0.75. An empty box, or one that holds no
        ' number, ends the export through the Catch below.
        Dim resizedPercent As String
        Try
            resizedPercent = New String(cmbSize.Text.ToCharArray(0, Len(cmbSize.Text) - 1))
            resizedPercent = resizedPercent / 100
            ' Book, sheet and start cell are read from whatever is active in Excel at this moment,
            ' so the user can switch workbooks or cells in Excel before pressing OK.
            XlBook = xlAPP.ActiveWorkbook
            XlSheet = XlBook.ActiveSheet
            BookName = XlBook.Name
            SheetName = XlSheet.Name
            SelectedRange = GetSelectedRange(xlAPP.ActiveCell.Address())
        Catch exp As Exception
            MsgBox(exp.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
            Exit Sub
        End Try

        For z = 0 To PanelTypesNum
            ' Only checked entries are exported; c counts them for the message at the end.
            If lstPanelTypes.GetItemChecked(z) = True Then
                c = c + 1
                PanelTypeDocument(z) = cmm.ResizedBitmap(resizedPercent, PanelTypeDocument_tmp(z))
                ' PasteSpecial below pastes this clipboard content as a bitmap at the selected
                ' cell.
                Clipboard.SetDataObject(PanelTypeDocument(z))
                Try
                    ' Splits the cell address into column letters and row digits, so "B12" gives
                    ' ColumnLetters "B" and RowDigits "12".
                    For i = 0 To SelectedRange.Length - 1
                        If Not IsNumeric(SelectedRange.Substring(i, 1)) Then
                            ColumnLetters += SelectedRange.Substring(i, 1)
                            ColumnLetters = ColumnLetters.Trim
                        Else
                            RowDigits += SelectedRange.Substring(i, 1)
                            RowDigits = RowDigits.Trim
                        End If
                    Next i
                    With XlSheet
                        .Range(SelectedRange).Select()
                        .PasteSpecial("Bitmap")
                        ' Moves the target one row down, so "B12" becomes "B13"; both parts are
                        ' emptied because the loop above appends to them.
                        SelectedRange = ColumnLetters & CInt(RowDigits) + 1
                        ColumnLetters = Nothing : RowDigits = Nothing
                    End With
                Catch exp As Exception
                    MsgBox(exp.Message, MsgBoxStyle.Critical, "Export to Excel - Error")
                    Exit Sub
                End Try
            End If
        Next
        If c = 0 Then
            MsgBox("Select a panel type to export", MsgBoxStyle.Information, "Export to Excel")
        End If
    End Sub

    Private Sub bntSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntSave.Click
        ' Any non-empty name compares greater than "".
        If BookName > "" Then
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim FullFileName As String = FilePath & BookName
                ' Turning alerts off keeps SaveAs from prompting when the file exists; they are
                ' turned back on after the save.
                xlAPP.DisplayAlerts = False
                ' A file already on disk, with or without ".xls", is saved in place through Save;
                ' otherwise SaveAs writes the active workbook to FilePath & BookName. Around Save
                ' the form leaves TopMost and is then set TopMost whatever its earlier state.
                If System.IO.File.Exists(FullFileName) OrElse System.IO.File.Exists(FullFileName + ".xls") Then
                    Me.TopMost = False
                    xlAPP.ActiveWorkbook.Save()
                    Application.DoEvents()
                    Me.TopMost = True
                Else
                    xlAPP.ActiveWorkbook.SaveAs(FullFileName)
                End If
                bntOk.Focus()
            Catch exp As Exception
                MsgBox(exp.Message, MsgBoxStyle.Information, "Export to Excel - Error")
            End Try
            xlAPP.DisplayAlerts = True
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub txtbook_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBook.TextChanged
        ' Every assignment to txtBook.Text, in code or by the user, updates BookName here.
        BookName = Trim(txtBook.Text)
    End Sub

    Private Sub cmbSize_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles cmbSize.LostFocus
        If cmbSize.Text.IndexOf("%") < 0 Then ' If user didn't enter the "%" sign then add it
            ' "75" becomes "75%", which the export's removal of the last character relies on.
            cmbSize.Text = cmbSize.Text + "%"
        End If
        cmbSize.Text = Trim(cmbSize.Text)
        cmm.UpdateCombobox(cmbSize)
    End Sub

    Private Sub bntOk_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bntOk.MouseMove
        On Error Resume Next
        ' Hovering over OK copies Excel's active workbook name into txtBook and so into BookName;
        ' Resume Next ignores the error when Excel has no active workbook or is unreachable.
        txtBook.Text = xlAPP.ActiveWorkbook.Name
    End Sub
End Class
