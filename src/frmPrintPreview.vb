' Shows one panel type at a time, reading that type's bitmap, names, notes, colour labels and
' option list from shared arrays indexed by type number. On Load the form builds the colour label
' controls, shows or hides the toolbar items used for paging, stacks the panels, and restores the
' View settings from the INI "Print" section. On Shown it paints every type once so the option
' grid's sorted rows, row heights and column widths can be copied into the OptionGrid arrays, and
' the Wait flag makes most handlers exit during that pass. Printing first passes through
' SetupThePrinting, which builds a fresh cPrintPreview. The PrintPage handler then draws one sheet
' per call, using Next_Type and more to track which type it is on and whether that type's grid
' spills onto another sheet.
Imports System.ComponentModel
Imports System.Drawing
Public Class frmPrintPreview
    ''' <summary>
    ''' Display switches that match the View menu check marks. Each is written to and read from its
    ''' own key in the INI "Print" section, and the PrintPage handler reads them to decide what to
    ''' draw.
    ''' </summary>
    Private boolShowSurfaceColor As Boolean = True
    Private boolShowFabricColorLegend As Boolean = True
    Private boolShowNote As Boolean = True
    Private boolShowPageNum As Boolean
    Private boolShowCharge As Boolean
    Private bCopy As Boolean
    Private WithEvents myPrintDocument As New Printing.PrintDocument
    ''' <summary>
    ''' Built anew each time the print dialog is accepted, so the printer, margins and centring
    ''' answer from the latest dialog are the ones in use.
    ''' </summary>
    Private MyPrint As cPrintPreview
    ''' <summary>
    ''' Index of the type that the next PrintPage call starts from. It is reset to 0 once the last
    ''' sheet has been drawn, so the next job starts at the first type.
    ''' </summary>
    Private Next_Type As Integer
    ''' <summary>
    ''' True only while the Shown handler runs PaintAllPages. Most menu and toolbar handlers exit at
    ''' once while it is set.
    ''' </summary>
    Private Wait As Boolean = False
    ''' <summary>
    ''' Baseline heights of pnlOptions and pnlType. ChangePagelayout builds its layout on them, and
    ''' FormClosed puts the panels back to them.
    ''' </summary>
    Private OptionGridHeight As Integer
    Private typeHeight As Integer
    ''' <summary>
    ''' Result of the last DrawDataGridView call. When it is True, the next sheet draws only the
    ''' page number and the rest of the same type's grid, without the legends, picture or notes.
    ''' </summary>
    Private more As Boolean
    Private PageLandscape As Boolean = False
    Private Minimazed As Boolean = False
    Private cmm As New PBComm.cComm
    Private pasted As Boolean
    ''' <summary>
    ''' Set by the Exit menu item, which does not close the form itself. Only the toolbar X button
    ''' calls Close.
    ''' </summary>
    Private ClosePreview As Boolean
    Private minFormHeight As Integer = 80
    Public ReadOnly Property MinimazeForm As Boolean
        Get
            Return Minimazed
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared surfaceImage, which GetPageLayout uses as the background of pnlSurface.
    ''' </summary>
    Public Function SurfaceLegendImage() As Bitmap

        Return surfaceImage
    End Function
    Public Function FormHeight() As Integer
        Return FormPreviewHeight
    End Function
    Public Function FormWidth() As Integer
        Return FormPreviewWidth
    End Function
    <Browsable(False)>
    Public Property ClosePrintPreview As Boolean
        Get
            Return ClosePreview
        End Get
        Set(ByVal value As Boolean)
            ClosePreview = value
        End Set
    End Property

    ''' <summary>
    ''' Removes the colour labels that a previous CreateControls call added to pnlType, matched by
    ''' name for every index from 0 to ColorLabelIndex. Without this, SetControlArray would stack a
    ''' second set on top of the first.
    ''' </summary>
    Private Sub RemoveControls()
        Dim dr As Integer
        Dim Ctrl As Control

        For dr = 0 To ColorLabelIndex
            For Each Ctrl In pnlType.Controls
                If Ctrl.Name = "lblColorText_Out" & dr.ToString Then
                    pnlType.Controls.Remove(Ctrl)
                End If

            Next
        Next dr
        For dr = 0 To ColorLabelIndex
            For Each Ctrl In pnlType.Controls
                If Ctrl.Name = "lblColorText_In" & dr.ToString Then
                    pnlType.Controls.Remove(Ctrl)
                End If

            Next
        Next dr

    End Sub
    ''' <summary>
    ''' Builds two columns of ColorLabelIndex+1 AutoSize labels: outside labels at x=40 and inside
    ''' labels at x=370. Both columns start at y=102, and each label is placed one pixel below the
    ''' previous one, so label i sits at 102 + i*(h+1) for label height h. The labels are stored in
    ''' ColorText_Out and ColorText_In, whose upper bound is ColorLabelIndex. createControl sets
    ''' whether they start out visible.
    ''' </summary>
    Private Sub CreateControls(ByVal createControl As Boolean)

        Dim loc As Point
        Dim i As Integer
        loc = New Point(0, 102)
        ReDim ColorText_Out(ColorLabelIndex)
        ReDim ColorText_In(ColorLabelIndex)
        With Me
            For i = 0 To ColorLabelIndex
                Dim lb1 As New Label
                With lb1
                    .Name = "lblColorText_Out" & i.ToString
                    .Text = "C" & i.ToString
                    .AutoSize = True
                    .BackColor = Color.White
                    .Location = New Point(loc.X + 40, loc.Y)
                    loc.Y = loc.Y + (.Height + 1)
                    Me.Controls.Add(lb1)
                    ' Setting Parent moves the label from the form's own controls into pnlType, so
                    ' its Location is measured from pnlType's corner.
                    .Parent = pnlType
                    .Visible = createControl
                    .Anchor = AnchorStyles.None
                    ' Keeps the label above pnlPicture, which shares pnlType and would otherwise
                    ' hide it.
                    .BringToFront()
                End With
                ColorText_Out(i) = lb1
            Next

            ' Resets the start point so row i of the inside column lines up with row i of the
            ' outside column.
            loc = New Point(0, 102)
            For i = 0 To ColorLabelIndex
                Dim lb1 As New Label
                With lb1
                    .Name = "lblColorText_In" & i.ToString
                    .Text = "C" & i.ToString
                    .AutoSize = True
                    .BackColor = Color.White
                    .Location = New Point(loc.X + 370, loc.Y)
                    loc.Y = loc.Y + (.Height + 1)
                    Me.Controls.Add(lb1)
                    .Parent = pnlType
                    .Anchor = AnchorStyles.None
                    .Visible = createControl
                    .BringToFront()
                End With
                ColorText_In(i) = lb1
            Next
        End With


    End Sub
    ''' <summary>
    ''' Removal has to come before creation so that names stay unique. The two fabric legend labels
    ''' are then bound to ColorLegend_Text, whose entries PaintPage fills with text for each type.
    ''' </summary>
    Public Sub SetControlArray()
        RemoveControls()
        CreateControls(ShowColorLabel)

        ColorLegend_Text(0) = lblFabricColorLegend1
        ColorLegend_Text(1) = lblFabricColorLegend2

    End Sub

#Region "Print preview"


    ''' <summary>
    ''' Runs only after the print dialog returns OK, and that step also asks the centring question.
    ''' The preview dialog then draws its pages by raising PrintPage on myPrintDocument, the same
    ''' handler that real printing uses.
    ''' </summary>
    Private Sub DoPrintPreview()

        If Wait Then Exit Sub
        If Not SetupThePrinting() Then Exit Sub

        Dim MyDialog As New PrintPreviewDialog
        ' Mono's preview leaves its PreviewPrintController on the document; it is put back after.
        Dim controller As Printing.PrintController = myPrintDocument.PrintController

        With MyDialog
            .Document = myPrintDocument
            .Document.DefaultPageSettings = myPrintDocument.DefaultPageSettings
            .Document.DocumentName = myPrintDocument.DocumentName
            .Width = 700
            .Height = 800
            .Icon = iconicon
            .StartPosition = FormStartPosition.CenterScreen
            .MinimizeBox = False
            .TopMost = True
            .Text = "Print Preview"
            .ShowDialog()
        End With
        myPrintDocument.PrintController = controller


    End Sub
    Private Sub mnuPrintPreview_Click(sender As Object, e As EventArgs) Handles mnuPrintPreview.Click

        DoPrintPreview()

    End Sub
#End Region

#Region "Print"
    Private Sub DoPrint()

        If Wait Then Exit Sub
        If Not SetupThePrinting() Then Exit Sub

        PrintPanelTypeDoc()
    
    End Sub
    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrint.Click

        DoPrint()

    End Sub
    ''' <summary>
    ''' Print raises PrintPage repeatedly until HasMorePages is False. Afterwards, each type's entry
    ''' in PanelTypeDocument, from 0 to TypeIndex-1, is set back from PanelTypeDocument_tmp.
    ''' </summary>
    Private Sub PrintPanelTypeDoc()

        Dim z As Short

        myPrintDocument.Print()
        For z = 0 To TypeIndex - 1
            PanelTypeDocument(z) = PanelTypeDocument_tmp(z)
        Next


    End Sub

    ''' <summary>
    ''' Returns True only when the user presses OK. On Cancel the function ends without a Return, so
    ''' it yields the Boolean default, False, and callers stop.
    ''' </summary>
    Private Function SetupThePrinting() As Boolean

        Dim MyDialog As New PrintDialog

        ' Setup the print dialog with the form controls
        ' dialog box.
        With MyDialog
            .AllowCurrentPage = False
            .AllowPrintToFile = False
            .AllowSelection = False
            .AllowSomePages = True
            .PrintToFile = False
            .ShowHelp = False
            .ShowNetwork = False

            ' Landscape or portrait page

            .PrinterSettings.DefaultPageSettings.Landscape = PageLandscape

            ' Display the dialog.
            If .ShowDialog() = DialogResult.OK Then
                ' Keeps the orientation the user chose, so the next dialog opens with it already
                ' set.
                PageLandscape = .PrinterSettings.DefaultPageSettings.Landscape
                With myPrintDocument
                    .DocumentName = "Project Panel"
                    .PrinterSettings = MyDialog.PrinterSettings
                    .DefaultPageSettings = MyDialog.PrinterSettings.DefaultPageSettings
                    ' PrintDocument margins are in hundredths of an inch, so every edge gets 0.4
                    ' inch.
                    .DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)
                End With

                ' The third argument to cPrintPreview is True only when the user answers Yes to
                ' centring.
                If MsgBox("Do you want the report to be centered on the page?", MsgBoxStyle.YesNo, "Centered On the Page?") = MsgBoxResult.Yes Then
                    MyPrint = New cPrintPreview(grdOption, myPrintDocument, True, True)
                Else
                    MyPrint = New cPrintPreview(grdOption, myPrintDocument, False, True)
                End If
                Return True
            End If


        End With

    End Function

    ''' <summary>
    ''' Each call draws exactly one sheet. The loop starts at Next_Type, but every branch except the
    ''' final type with no overflow exits after one pass. Example with TypeIndex=2: call 1 draws
    ''' type 0; its grid fits, so HasMorePages is set and Next_Type becomes 1. Call 2 draws type 1,
    ''' the loop ends, and HasMorePages is False. If type 0's grid had overflowed, call 2 would
    ''' continue type 0's grid instead.
    ''' </summary>
    Private Sub MyPrint_PrintPage(sender As Object, e As Printing.PrintPageEventArgs) Handles myPrintDocument.PrintPage
        Dim i As Integer
        Try
            ' If the print document contains more than
            ' one page, raise the PrintPage event for each page.
            For i = Next_Type To TypeIndex - 1


                With MyPrint
                    'calculate postion of page number 
                    .Calculate(e.Graphics)
                    .DrawPageNumber(e.Graphics)
                    If more = False Then
                        'calculate postion of legend
                        If boolShowSurfaceColor Then
                            .DrawSurfaceImage(e.Graphics, boolShowSurfaceColor)
                        End If
                        If boolShowFabricColorLegend Then
                            .DrawFabricLegend(e.Graphics, boolShowFabricColorLegend)
                        End If
                        .DrawPanelType(e.Graphics, i, boolShowPageNum)
                        .DrawNotes(e.Graphics, boolShowNote, i)
                    End If
                    ' The row count for type i comes from PaintAllPages, so printing depends on
                    ' the Shown pass having finished.
                    more = .DrawDataGridView(e.Graphics, i, 5, OptionGridRows(i))

                    If more = True Then

                        e.HasMorePages = True
                        Exit Sub
                    Else
                        If i < TypeIndex - 1 Then
                            e.HasMorePages = True
                            Next_Type += 1
                            ' Resets the drawing position so the next type starts at the top of a
                            ' fresh sheet.
                            MyPrint.CurrentX = 0
                            MyPrint.CurrentY = 0
                            Exit Sub
                        End If
                    End If
                End With
            Next
            e.HasMorePages = False
            ' Resets so that a later preview or print starts again from the first type.
            Next_Type = 0
        Catch exep As Exception
            MessageBox.Show(exep.Message & vbCr & exep.ToString, "Print error")
            ' The next preview or print starts again from the first type.
            Next_Type = 0
            more = False
        End Try

    End Sub
    ''' <summary>
    ''' Prints straight from a PrintDialog bound to myPrintDocument. It skips SetupThePrinting, so
    ''' neither the 40-unit margins nor the centring prompt apply here; before any print, the sheets
    ''' are not centred.
    ''' </summary>
    Private Sub PrinterSetup()
        Dim dlgPrint As New PrintDialog()
        ' Mono's dialog, on OK, leaves a status controller on the document; it is put back after.
        Dim controller As Printing.PrintController = myPrintDocument.PrintController

        'Open Print Dialog
        With dlgPrint
            .Document = myPrintDocument

            If .ShowDialog() = DialogResult.OK Then


                'Print the Document
                If MyPrint Is Nothing Then MyPrint = New cPrintPreview(grdOption, myPrintDocument, False, True)
                myPrintDocument.Print()
                myPrintDocument.PrintController = controller

            End If
        End With

    End Sub
    ''' <summary>
    ''' The dialog starts from new PageSettings and PrinterSettings, not from the document's current
    ''' ones. On OK its choices replace the document's defaults.
    ''' </summary>
    Private Sub PageSetup()
        Dim dlgPageSetup As New PageSetupDialog

        With dlgPageSetup
            'set dialog properties
            .PageSettings = New Printing.PageSettings
            .PrinterSettings = New Printing.PrinterSettings
            .AllowPrinter = False
            'Open page setup dialog
            If .ShowDialog() = DialogResult.OK Then

                'set default settings based on user selections
                myPrintDocument.DefaultPageSettings = .PageSettings
                ' The print dialog opens with this orientation next.
                PageLandscape = .PageSettings.Landscape
                myPrintDocument.PrinterSettings = .PrinterSettings

                'Set document
                .Document = myPrintDocument

            End If
        End With

    End Sub
#End Region

#Region "Word and Excel exports"
    ''' <summary>
    ''' Both export forms run modally. DoEvents then handles any pending messages before control
    ''' returns to this form.
    ''' </summary>
    Private Sub Export2Word()
        Dim frm As New frmExportToWord
        frm.ShowDialog()
        Application.DoEvents()
    End Sub
    Private Sub Export2Excel()
        Dim frm As New frmExportToExcel
        frm.ShowDialog()
        Application.DoEvents()
    End Sub
#End Region

#Region "Page layout"
    ''' <summary>
    ''' Each Show method applies one flag to one control's visibility and writes the flag under the
    ''' key that GetPageLayout reads back.
    ''' </summary>
    Private Sub ShowPageNum()
        pnlPage.Visible = boolShowPageNum
        cmm.INI_Write("Print", "Page Label", boolShowPageNum, strINIPath)
    End Sub
    Private Sub showNoteTextBox()
        pnlNote.Visible = boolShowNote
        cmm.INI_Write("Print", "Note TextBox", boolShowNote, strINIPath)

    End Sub
    Private Sub ShowCharges()
        ' Column 4 is colUpCharge, the Charge column that the designer formats with "C2".
        grdOption.Columns(4).Visible = boolShowCharge
        cmm.INI_Write("Print", "Charge", boolShowCharge, strINIPath)
    End Sub
    Private Sub ShowSurfaceColorLegend()
        pnlSurface.Visible = boolShowSurfaceColor
        cmm.INI_Write("Print", "Surface Color", boolShowSurfaceColor, strINIPath)
    End Sub
    Private Sub ShowFabricColorLegend()
        pnlLegend.Visible = boolShowFabricColorLegend

        cmm.INI_Write("Print", "Fabric Color", boolShowFabricColorLegend, strINIPath)
    End Sub
    ''' <summary>
    ''' Stacks the visible header panels from the top in the order surface, legend, type. pnlType
    ''' takes over the height of any hidden header so that its bottom stays in place. With the
    ''' designer heights (surface 47, legend 40, type 436), both shown gives type top 87 and height
    ''' 436. With surface hidden, legend top is 0, type top is 40 and height is 483. Either way the
    ''' bottom is 523.
    ''' </summary>
    Private Sub ChangePagelayout()

        If boolShowSurfaceColor Then
            If boolShowFabricColorLegend Then
                pnlSurface.Top = 0
                pnlLegend.Top = pnlSurface.Bottom
                pnlType.Top = pnlLegend.Bottom
                pnlType.Height = typeHeight
            Else

                pnlSurface.Top = 0
                pnlType.Top = pnlSurface.Bottom
                pnlType.Height = typeHeight + pnlLegend.Height
            End If
        Else
            If boolShowFabricColorLegend Then

                pnlLegend.Top = 0
                pnlType.Top = pnlLegend.Bottom
                pnlType.Height = typeHeight + pnlSurface.Height
            Else

                pnlType.Top = 0
                pnlType.Height = typeHeight + pnlLegend.Height + pnlSurface.Height
            End If
        End If
        ' The type information strip always sits directly under the picture area.
        pnlTypeInfo.Top = pnlPicture.Bottom

        ' The note panel overlaps the preview's bottom border by 2 pixels.
        pnlNote.Top = pnlPreview.Bottom - 2
        ' With notes hidden, the options grid moves up to the note panel's top and grows by the
        ' note height minus 6. For example, 120 + 58 - 6 gives 172.
        pnlOptions.Height = IIf(boolShowNote, OptionGridHeight, OptionGridHeight + pnlNote.Height - 6)
        pnlOptions.Top = IIf(boolShowNote, pnlNote.Bottom, pnlNote.Top)

    End Sub
    ''' <summary>
    ''' Restores the saved View settings, applies each one and then reflows the layout. When
    ''' showColorLegend is False, both legend menu items are hidden and both legend flags are forced
    ''' off without reading the INI.
    ''' </summary>
    Public Sub GetPageLayout()


        ' The surface legend panel gets its picture here and is made visible, but
        ' ShowSurfaceColorLegend below then sets its visibility from the flag.
        pnlSurface.BackgroundImage = SurfaceLegendImage()
        pnlSurface.Visible = True

        ' Recaptures the baseline heights that the ChangePagelayout call at the end of this method
        ' builds on.
        OptionGridHeight = pnlOptions.Height
        typeHeight = pnlType.Height

        If showColorLegend Then
            mnuSurface.Visible = True
            mnuFab.Visible = True
            boolShowSurfaceColor = CBool(cmm.INI_Read("Print", "Surface Color", strINIPath, True))
            mnuSurface.Checked = boolShowSurfaceColor

            boolShowFabricColorLegend = CBool(cmm.INI_Read("Print", "Fabric Color", strINIPath, True))
            mnuFab.Checked = boolShowFabricColorLegend
        Else
            mnuSurface.Visible = False
            mnuFab.Visible = False
            boolShowSurfaceColor = False
            boolShowFabricColorLegend = False
        End If

        ShowSurfaceColorLegend()

        ShowFabricColorLegend()
        boolShowPageNum = CBool(cmm.INI_Read("Print", "Page Label", strINIPath, True))
        mnuPageNumber.Checked = boolShowPageNum

        ShowPageNum()

        boolShowNote = CBool(cmm.INI_Read("Print", "Note TextBox", strINIPath, True))
        mnuNoteBox.Checked = boolShowNote

        showNoteTextBox()

        boolShowCharge = CBool(cmm.INI_Read("Print", "Charge", strINIPath, True))
        mnuCharge.Checked = boolShowCharge

        ShowCharges()
        ' Handles the messages queued by the visibility changes above before the panels are
        ' repositioned.
        Application.DoEvents()
        ChangePagelayout()

    End Sub
#End Region


    ''' <summary>
    ''' Asks frmSaveAsBmp for a folder, starting from the project path, and stops if the user does
    ''' not press OK. Each type's bitmap is written as &lt;folder&gt;\&lt;type name&gt;.bmp, and any
    ''' existing file of that name is deleted first. An exception ends the loop, so the types after
    ''' the failing one are not written.
    ''' </summary>
    Private Sub SaveAsBitmap()
        Dim PanelDir As String = strTheProjectPath
        Dim frm As New frmSaveAsBmp(strTheProjectPath)
        With frm
            .ShowDialog()
            If .DialogResult = DialogResult.OK Then
                PanelDir = .SaveTo
            Else
                Exit Sub
            End If
        End With
        Try
            For i As Integer = 0 To TypeIndex - 1
                Dim filename As String = IO.Path.Combine(PanelDir, PanelTypeName(i) & ".bmp")
                If IO.File.Exists(filename) Then IO.File.Delete(filename)
                PanelTypeDocument(i).Save(filename)
            Next
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Information, "Save panel type as bitmap")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the [Notes] section of &lt;project&gt;\&lt;type&gt;.pty with the three note boxes.
    ''' If a [Notes] header exists, only the lines before it are copied to &lt;type&gt;TMP.pty,
    ''' which then replaces the original. Anything after the header is dropped, so the section must
    ''' be last in the file. The fresh section is then appended as "[Notes]" followed by Notes_0= to
    ''' Notes_2= lines. A missing .pty file makes FileOpen throw, and only the message box shows.
    ''' </summary>
    Private Sub SaveNotes(ByVal myIndex As Short)
        Dim intFile As Integer = FreeFile()
        ' All three FreeFile calls run before any file is open, so they return the same number.
        ' The +99 and +1 offsets keep the three handles apart.
        Dim tmpFile As Integer = FreeFile() + 99
        Dim outFile As Integer = FreeFile() + 1
        ' Moves focus away from the note text boxes before the file work starts.
        pnlPreview.Focus()
        Try
            Dim strRec As String
            Dim bExist As Boolean
            bExist = False
            FileOpen(intFile, strTheProjectPath & "\" & PanelTypeName(myIndex) & ".pty", OpenMode.Input)
            Do Until EOF(intFile)
                strRec = LineInput(intFile)
                If strRec = "[Notes]" Then
                    bExist = True
                    Exit Do
                End If
            Loop
            FileClose(intFile)
            If bExist Then
                FileOpen(intFile, strTheProjectPath & "\" & PanelTypeName(myIndex) & ".pty", OpenMode.Input)
                FileOpen(tmpFile, strTheProjectPath & "\" & PanelTypeName(myIndex) & "TMP.pty", OpenMode.Output)
                Do Until EOF(intFile)
                    strRec = LineInput(intFile)
                    If strRec <> "[Notes]" Then
                        PrintLine(tmpFile, strRec)
                    Else
                        Exit Do
                    End If
                Loop
                FileClose(tmpFile)
                FileClose(intFile)
                Kill(strTheProjectPath & "\" & PanelTypeName(myIndex) & ".pty")
                Rename(strTheProjectPath & "\" & PanelTypeName(myIndex) & "TMP.pty", strTheProjectPath & "\" & PanelTypeName(myIndex) & ".pty")

            End If
            ' The in-memory Notes array is updated before the file write, so PaintPage shows the
            ' new text even if the append fails.
            Notes(myIndex, 0) = txtNote_1.Text
            Notes(myIndex, 1) = txtNote_2.Text
            Notes(myIndex, 2) = txtNote_3.Text
            FileOpen(outFile, strTheProjectPath & "\" & PanelTypeName(myIndex) & ".pty", OpenMode.Append)
            PrintLine(outFile, "[Notes]")
            PrintLine(outFile, "Notes_0" & "=" & Notes(myIndex, 0))
            PrintLine(outFile, "Notes_1" & "=" & Notes(myIndex, 1))
            PrintLine(outFile, "Notes_2" & "=" & Notes(myIndex, 2))
            FileClose(outFile)

        Catch exp As Exception
            MsgBox(exp.ToString & vbCr & exp.Message, MsgBoxStyle.Critical, "ProjectPanel")
            ' Closes whichever of the three files was still open.
            FileClose()
        End Try

    End Sub
    ''' <summary>
    ''' Reloads the grid for type n. Setting RowCount to 0 first clears the previous type's rows.
    ''' ItemCount is the last item index, so there are ItemCount+1 rows. Columns are filled as 0
    ''' Side, 1 part number, 2 option code, 3 description, 4 charge and 5 the hidden IndexLevel. If
    ''' PanelOptionsView is Nothing, the grid keeps whatever it showed before.
    ''' </summary>
    Private Sub FillOptionGrid(ByVal n As Integer)
        If PanelOptionsView Is Nothing Then Exit Sub
        With grdOption
            .RowCount = 0
            .RowCount = PanelOptionsView(n).ItemCount + 1

            For C1 As Integer = 1 To 3
                .Columns(C1).DefaultCellStyle.WrapMode = DataGridViewTriState.True

            Next
            For R As Integer = 0 To PanelOptionsView(n).ItemCount
                .Rows(R).HeaderCell.Value = R.ToString
                grdOption.Item(1, R).Value = PanelOptionsView(n).PN(R)
                grdOption.Item(2, R).Value = PanelOptionsView(n).OC(R)
                grdOption.Item(3, R).Value = PanelOptionsView(n).OD(R)
                grdOption.Item(4, R).Value = PanelOptionsView(n).UL(R)
                grdOption.Item(5, R).Value = PanelOptionsView(n).IndexLevel(R)
                grdOption.Item(0, R).Value = PanelOptionsView(n).Side(R)

            Next
            ' Sorting by Side changes the row order from the order in PanelOptionsView.
            ' PaintAllPages copies the rows after this sort, so the printed order follows Side.
            .Sort(.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
            .AutoResizeRows()

        End With

    End Sub
    ''' <summary>
    ''' Loads everything the screen shows for type Index: the two legend lines, the colour labels,
    ''' the bitmap, the name, description and project labels, the "Type m of n" counter, the option
    ''' grid and the notes. It also sets CurrentPage, which copy and PanelTypeToExport use.
    ''' </summary>
    Public Sub PaintPage(Index As Short)
        Dim i As Integer

        If showColorLegend Then

            For i = 0 To 1
                ColorLegend_Text(i).Text = "  " & Fabric_Color_Legend(Index, i)
            Next

            ' Outside labels read slice ft=0 of their arrays and inside labels read slice ft=1. An
            ' empty text hides a label; otherwise the label takes its text and top from the arrays
            ' for this type, and shows it again when labels are on.
            For ft As Integer = 0 To 1  'Front and back
                If ft = 0 Then
                    For i = 0 To ColorLabelIndex
                        If OutsideColorTextLabel(Index, ft, i) = "" Then
                            ColorText_Out(i).Visible = False
                        Else
                            ColorText_Out(i).Text = OutsideColorTextLabel(Index, ft, i)
                            ColorText_Out(i).Visible = ShowColorLabel
                            ColorText_Out(i).Top = OutsideColorTextTop(Index, ft, i)
                        End If
                    Next

                Else

                    For i = 0 To ColorLabelIndex
                        If InsideColorTextLabel(Index, ft, i) = "" Then
                            ColorText_In(i).Visible = False
                        Else
                            ColorText_In(i).Text = InsideColorTextLabel(Index, ft, i)
                            ColorText_In(i).Visible = ShowColorLabel
                            ColorText_In(i).Top = InsideColorTextTop(Index, ft, i)
                        End If
                    Next

                End If
            Next

        End If

        picPanelTypePreview.Image = PanelTypeDocument(Index)
        lblProjectName.Text = strTheProjectName
        lblPanelType.Text = PanelTypeName(Index)
        lblTypeDesc.Text = PanelTypeDescription(Index)
        ' lblM shows the 1-based number of the type on screen. The key, save and navigation
        ' handlers get the array index back as lblM-1.
        lblM.Text = Index + 1
        lblN.Text = TypeIndex
        CurrentPage = Index
        FillOptionGrid(Index)

        txtNote_1.Text = Notes(Index, 0)
        txtNote_2.Text = Notes(Index, 1)
        txtNote_3.Text = Notes(Index, 2)


    End Sub
    ''' <summary>
    ''' pageIndex is Static, so it survives between calls and is tracked apart from lblM. It starts
    ''' at 0, which matches the type PaintAllPages leaves on screen. Example with TypeIndex=3: from
    ''' 1, NextPage paints 2, and a second NextPage only shows the last-page message. Moving past
    ''' either end is refused with a message and nothing is repainted.
    ''' </summary>
    Private Sub NavigatePage(ByVal currentPage As String, ByVal pg As Short)
        Static pageIndex As Short
        Select Case currentPage
            Case "PrePage"

                If pageIndex <= 0 Then
                    MsgBox("This is the first page.", MsgBoxStyle.Information, "Print Preview")
                Else

                    pageIndex -= 1
                    PaintPage(pageIndex)

                End If
            Case "NextPage"
                If pageIndex = TypeIndex - 1 Then
                    MsgBox("This is the last page.", MsgBoxStyle.Information, "Print Preview")
                Else

                    pageIndex += 1
                    PaintPage(pageIndex)

                End If
            Case "Last"
                If pageIndex = TypeIndex - 1 Then
                    MsgBox("This is the last page.", MsgBoxStyle.Information, "Print Preview")
                Else

                    pageIndex = TypeIndex - 1
                    PaintPage(pageIndex)

                End If
            Case "First"
                If pageIndex = 0 Then
                    MsgBox("This is the first page.", MsgBoxStyle.Information, "Print Preview")
                Else

                    pageIndex = 0
                    PaintPage(0)

                End If
        End Select

    End Sub

#Region "Note textBox"

    ''' <summary>
    ''' Enter or Down moves to the next note box and Up moves to the previous one; the first and
    ''' last boxes stop there. PageDown (Keys.Next), PageUp (Keys.Prior), Home and End page through
    ''' the types through NavigatePage.
    ''' </summary>
    Private Sub TextBoxKeyDown(sender As TextBox, e As KeyEventArgs)

        Dim Idx As Short

        Idx = CShort(CInt(lblM.Text) - 1)

        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Down Then

            If sender Is txtNote_1 Then
                txtNote_2.Focus()
            ElseIf sender Is txtNote_2 Then
                txtNote_3.Focus()
            End If
        ElseIf e.KeyCode = Keys.Up Then
            If sender Is txtNote_2 Then
                txtNote_1.Focus()
            ElseIf sender Is txtNote_3 Then
                txtNote_2.Focus()

            End If

        ElseIf e.KeyCode = Keys.Next Then
            NavigatePage("NextPage", Idx)

        ElseIf e.KeyCode = Keys.Prior Then
            NavigatePage("PrePage", Idx)

        ElseIf e.KeyCode = Keys.Home Then
            NavigatePage("First", Idx)

        ElseIf e.KeyCode = Keys.End Then
            NavigatePage("Last", Idx)

        End If


    End Sub
    Private Sub txtNote_1_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNote_1.KeyDown
        TextBoxKeyDown(txtNote_1, e)
        ' Runs after every key so the length cap tracks the text as it grows.
        MaxTextLength(txtNote_1)

    End Sub
    Private Sub txtNote_1_LostFocus(sender As Object, e As EventArgs) Handles txtNote_1.LostFocus
        txtNote_1.SelectionLength = 0
    End Sub
    Private Sub txtNote_2_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNote_2.KeyDown
        TextBoxKeyDown(txtNote_2, e)
        MaxTextLength(txtNote_2)

    End Sub
    Private Sub txtNote_2_LostFocus(sender As Object, e As EventArgs) Handles txtNote_2.LostFocus
        txtNote_2.SelectionLength = 0

    End Sub
    Private Sub txtNote_3_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNote_3.KeyDown
        TextBoxKeyDown(txtNote_3, e)
        MaxTextLength(txtNote_3)

    End Sub
    Private Sub txtNote_3_LostFocus(sender As Object, e As EventArgs) Handles txtNote_3.LostFocus
        txtNote_3.SelectionLength = 0

    End Sub
    ''' <summary>
    ''' Allows up to 100 characters until the measured width passes 375 pixels. Once it does,
    ''' MaxLength is fixed at the current length, so no more characters can be typed. KeyDown fires
    ''' before the pressed character is inserted, so the measurement does not include that
    ''' character. Example: 60 characters measuring 380 pixels gives MaxLength 60.
    ''' </summary>
    Private Sub MaxTextLength(sender As TextBox)
        sender.MaxLength = 100
        If TextSize(sender.Text, sender.Font.Name, sender.Font.Size).Width > 375 Then
            sender.MaxLength = Len(sender.Text)
        End If
    End Sub
    ''' <summary>
    ''' Measures with a new Font built from the given name and size, on a Graphics created from this
    ''' form.
    ''' </summary>
    Private Function TextSize(txt As String, fnt_name As String, _
     fnt_size As Single) As SizeF
        Dim fnt As New Font(fnt_name, fnt_size)
        Dim gr As Graphics = Me.CreateGraphics()

        ' Return the text size in a SizeF structure.
        Dim size As SizeF = gr.MeasureString(txt, fnt)
        fnt.Dispose()
        gr.Dispose()
        TextSize = size
    End Function
#End Region

#Region "PDF export"

    Private Sub mnuWord_Click(sender As Object, e As EventArgs) Handles mnuWord.Click
        If Wait Then Exit Sub
        Export2Word()
    End Sub
    ''' <summary>
    ''' The page rectangle is shrunk by 72 units on every side. For each type, the bitmap is drawn
    ''' on the cleared C1Pdf document, any existing &lt;type&gt;.pdf in the project folder is
    ''' deleted, and the document is saved there. Each saved file is opened with its associated program if one is
    ''' registered; otherwise a message gives the folder. An exception ends the export with its
    ''' message, and the cursor is still reset afterwards.
    ''' </summary>
    Private Sub ExportToPDF()

        Me.Cursor = Cursors.WaitCursor
        Try
            Dim rcPage As RectangleF = C1Pdf.PageRectangle
            rcPage.Inflate(-72, -72)

            For i As Integer = 0 To TypeIndex - 1
                ' Each file holds only its own type's picture.
                C1Pdf.Clear()
                C1Pdf.DrawImage(PanelTypeDocument(i), rcPage)
                If IO.File.Exists(strTheProjectPath & "\" & PanelTypeName(i) & ".pdf") Then Kill(strTheProjectPath & "\" & PanelTypeName(i) & ".pdf")
                C1Pdf.Save(strTheProjectPath & "\" & PanelTypeName(i) & ".pdf")
                ' A non-empty default value under HKEY_CLASSES_ROOT\.pdf means a program is
                ' registered for the .pdf extension, so Process.Start can open the file.
                If My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\.pdf", "", Nothing) IsNot Nothing Then
                    System.Diagnostics.Process.Start(strTheProjectPath & "\" & PanelTypeName(i) & ".pdf")
                Else
                    MsgBox(PanelTypeName(i) & ".pdf has been saved at " & vbCr & Chr(34) & strTheProjectPath & Chr(34) & ".", MsgBoxStyle.Information, "ProjectPanel")
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ProjectPanel")
        End Try
        Me.Cursor = Cursors.Default


    End Sub
    Private Sub mnuPDF_Click(sender As Object, e As EventArgs) Handles mnuPDF.Click
        If Wait Then Exit Sub
        ExportToPDF()

    End Sub
#End Region

    Private Sub mnuExcel_Click(sender As Object, e As EventArgs) Handles mnuExcel.Click
        If Wait Then Exit Sub
        Export2Excel()
    End Sub
    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        If Wait Then Exit Sub
        ' Saves the notes of the type on screen, taking its index from the 1-based lblM counter.
        SaveNotes(CShort(lblM.Text) - 1)

    End Sub

    Private Sub mnuPageSetup_Click(sender As Object, e As EventArgs) Handles mnuPageSetup.Click
        If Wait Then Exit Sub
        PageSetup()
    End Sub
    Private Sub mnuPrintSetup_Click(sender As Object, e As EventArgs) Handles mnuPrintSetup.Click
        If Wait Then Exit Sub
        PrinterSetup()
    End Sub


    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ClosePreview = True
    End Sub
    Private Sub mnuBitmap_Click(sender As Object, e As EventArgs) Handles mnuBitmap.Click
        If Wait Then Exit Sub
        SaveAsBitmap()
    End Sub

    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        If Wait Then Exit Sub
        ' Copies the bitmap of the type that PaintPage last displayed.
        CopyToClipboard(CurrentPage)
        bCopy = True

    End Sub

    ''' <summary>
    ''' Paints every type in turn so the grid fills and sorts, then copies the results into per-type
    ''' arrays. OptionGridData gets the cell values, with column 1 stored as text and the others as
    ''' raw cell values. OptionGridRowHeight gets the row heights and OptionGridColWidth the column
    ''' widths. OptionGridRows gets the row count, which the PrintPage handler passes to
    ''' DrawDataGridView.
    ''' </summary>
    Private Sub PaintAllPages()
        Dim x As Short

        For x = 0 To TypeIndex - 1
            PaintPage(x)
            OptionGridRows(x) = PanelOptionsView(x).ItemCount + 1

            For r As Integer = 0 To OptionGridRows(x) - 1

                OptionGridData(x, 1, r) = grdOption.Item(1, r).Value.ToString
                OptionGridData(x, 2, r) = grdOption.Item(2, r).Value
                OptionGridData(x, 3, r) = grdOption.Item(3, r).Value
                OptionGridData(x, 4, r) = grdOption.Item(4, r).Value
                OptionGridData(x, 5, r) = grdOption.Item(5, r).Value
                OptionGridData(x, 0, r) = grdOption.Item(0, r).Value
                OptionGridRowHeight(x, r) = grdOption.Rows(r).Height

            Next
            OptionGridColWidth(x, 0) = grdOption.Columns(0).Width
            OptionGridColWidth(x, 1) = grdOption.Columns(1).Width
            OptionGridColWidth(x, 2) = grdOption.Columns(2).Width
            OptionGridColWidth(x, 3) = grdOption.Columns(3).Width
            OptionGridColWidth(x, 4) = grdOption.Columns(4).Width
            OptionGridColWidth(x, 5) = grdOption.Columns(5).Width

        Next
        ' With a single type, the last painted type is already type 0, so no repaint is needed.
        If TypeIndex > 1 Then PaintPage(0)

    End Sub


    ''' <summary>
    ''' Each View toggle inverts its check mark, copies it into its flag, applies and saves the
    ''' flag, and reflows the panels when the change affects their heights.
    ''' </summary>
    Private Sub mnuFab_Click(sender As Object, e As EventArgs) Handles mnuFab.Click

        If Wait Then Exit Sub
        With mnuFab
            .Checked = Not (.Checked)
            boolShowFabricColorLegend = .Checked
            ShowFabricColorLegend()
            ChangePagelayout()
        End With

    End Sub
    Private Sub mnuSurface_Click(sender As Object, e As EventArgs) Handles mnuSurface.Click
        If Wait Then Exit Sub
        With mnuSurface
            .Checked = Not (.Checked)
            boolShowSurfaceColor = .Checked
            ShowSurfaceColorLegend()
            ChangePagelayout()
        End With


    End Sub
    Private Sub mnuPageNumber_Click(sender As Object, e As EventArgs) Handles mnuPageNumber.Click
        If Wait Then Exit Sub
        With mnuPageNumber
            .Checked = Not (.Checked)
            boolShowPageNum = .Checked

            ' The page number strip sits inside pnlTypeInfo, so showing or hiding it needs no
            ' reflow.
            ShowPageNum()
        End With

    End Sub
    Private Sub mnuNoteBox_Click(sender As Object, e As EventArgs) Handles mnuNoteBox.Click
        If Wait Then Exit Sub
        With mnuNoteBox
            .Checked = Not (.Checked)
            boolShowNote = .Checked
            showNoteTextBox()
            ChangePagelayout()
        End With
    End Sub
    Private Sub mnuCharge_Click(sender As Object, e As EventArgs) Handles mnuCharge.Click
        If Wait Then Exit Sub
        With mnuCharge
            .Checked = Not (.Checked)
            boolShowCharge = .Checked
            ' Hiding the charge column changes no panel height, so no reflow is needed.
            ShowCharges()
        End With

    End Sub

    ''' <summary>
    ''' Dispatches on the Tag strings set in the designer. The paging buttons are not listed here
    ''' because they have their own Click handlers.
    ''' </summary>
    Private Sub tbrPrint_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles tbrPrint.ItemClicked
        If Wait Then Exit Sub
        Select Case e.ClickedItem.Tag.ToString
            Case "Save"
                SaveNotes(CShort(lblM.Text) - 1)
            Case "WordApp"
                Export2Word()
            Case "PDF"
                ExportToPDF()
            Case "ExcelApp"
                Export2Excel()
            Case "X"
                Me.Close()
            Case "Target"
                SetFormSize()
            Case "Preview"
                DoPrintPreview()
            Case "Print"
                DoPrint()

        End Select
    End Sub
    ''' <summary>
    ''' Only flips Minimazed and swaps the Target icon. The form's size does not change here, and
    ''' the state is exposed through MinimazeForm. Nothing happens while Target is hidden.
    ''' </summary>
    Private Sub SetFormSize()
        If Target.Visible Then
            If Not Minimazed Then
                Minimazed = True
                Target.Image = My.Resources.arrowGreenDown
            Else

                Minimazed = False
                Target.Image = My.Resources.arrowGreenup
            End If
        End If
    End Sub
    ''' <summary>
    ''' While PasteToAutoCAD is True, each tick reads the state of the right mouse button. A negative
    ''' result ends the wait: the flag is cleared and the form is shown again.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If PasteToAutoCAD Then
            Dim state As Int16 = PBComm.cCaptureKey.GetAsyncKeyState(Keys.RButton)
            If state < 0 Then

                PasteToAutoCAD = False
                Me.Show()

            End If
        End If
    End Sub
    Private Sub CopyToClipboard(index As Integer)
        ' The clipboard is cleared first so that only the bitmap, stored under the "Bitmap" format
        ' name, is left on it.
        Clipboard.Clear()
        Clipboard.SetData("Bitmap", PanelTypeDocument(index))

    End Sub
    Public Property PasteToAutoCAD As Boolean
        Get
            Return pasted
        End Get
        Set(value As Boolean)
            pasted = value
        End Set
    End Property
    Public ReadOnly Property PanelTypeToExport As Bitmap
        Get
            ' The bitmap of the type that PaintPage last displayed.
            Return PanelTypeDocument(CurrentPage)
        End Get
    End Property

    Private Sub Last_Click(sender As Object, e As EventArgs) Handles Last.Click
        NavigatePage("Last", CShort(CInt(lblM.Text) - 1))
    End Sub

    Private Sub First_Click(sender As Object, e As EventArgs) Handles First.Click
        If Wait Then Exit Sub
        NavigatePage("First", CShort(CInt(lblM.Text) - 1))
    End Sub

    Private Sub PrePage_Click(sender As Object, e As EventArgs) Handles PrePage.Click
        If Wait Then Exit Sub
        NavigatePage("PrePage", CShort(CInt(lblM.Text) - 1))
    End Sub

    Private Sub NextPage_Click(sender As Object, e As EventArgs) Handles NextPage.Click
        If Wait Then Exit Sub
        NavigatePage("NextPage", CShort(CInt(lblM.Text) - 1))

    End Sub

    Private Sub frmPrintPreview_MouseHover(sender As Object, e As EventArgs) Handles Me.MouseHover
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Wait blocks the menus while every type is painted. Under On Error Resume Next, an error
    ''' inside PaintAllPages ends that call, but the statements after it still run, so the cursor
    ''' and Wait are always reset.
    ''' </summary>
    Private Sub frmPrintPreview_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        On Error Resume Next
        Me.Cursor = Cursors.WaitCursor
        Wait = True
        PaintAllPages()
        Me.Cursor = Cursors.Default
        Wait = False

    End Sub

    Private Sub frmPrintPreview_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Opacity is a fraction from 0 to 1, so 100 makes the form fully opaque.
        Me.Opacity = 100
        Me.TopMost = True

    End Sub
    Private Sub frmPrintPreview_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Puts the panels back to the baseline heights, writes PrintClosed=True to the INI and
        ' stops the paste polling.
        pnlOptions.Height = OptionGridHeight
        pnlType.Height = typeHeight
        cmm.INI_Write("Print", "PrintClosed", "True", strINIPath)
        PasteToAutoCAD = False
        Timer1.Enabled = False
    End Sub

    Private Sub frmPrintPreview_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = iconicon
        Me.Height = FormPreviewHeight
        Me.Width = FormPreviewWidth
        ' Places the form in the top-right corner of the primary screen's working area. For
        ' example, a working width of 1920 and a form width of 535 give x=1385.
        Me.DesktopLocation = New Point(Screen.PrimaryScreen.WorkingArea.Width - Me.Width, Screen.PrimaryScreen.WorkingArea.Top)
        Dim DisableClose As New PBComm.cDisableCloseButton
        ' The window's close button is disabled, so the form is closed through the toolbar X
        ' button.
        DisableClose.DisableCloseButton(Me.Handle)

        ' The colour labels must exist before PaintPage, which runs later from Shown, writes into
        ' them.
        SetControlArray()

        OptionGridHeight = pnlOptions.Height
        typeHeight = pnlType.Height


        ' In designer order, toolbar items 8 to 12 are the second separator, PrePage, First,
        ' NextPage and Last.
        If TypeIndex <= 1 Then
            With tbrPrint
                .Items(8).Visible = False
                .Items(9).Visible = False
                .Items(10).Visible = False
                .Items(11).Visible = False

                .Items(12).Visible = False
            End With
        Else
            With tbrPrint
                .Items(12).Visible = True
                .Items(8).Visible = True
                .Items(9).Visible = True
                .Items(10).Visible = True
                .Items(11).Visible = True

            End With
        End If
        ChangePagelayout()

        ' Inside the project spec, paste and ACAD are disabled. Otherwise they are enabled and the
        ' Target button is hidden, which also makes SetFormSize do nothing.
        If RunInsideProjectSpec Then
            mnuPasteToACAD.Enabled = False
            ACAD.Enabled = False
        Else

            mnuPasteToACAD.Enabled = True
            ACAD.Enabled = True
            Target.Visible = False
        End If
        ' GetPageLayout runs after the first ChangePagelayout and calls it again with the restored
        ' settings, so the saved layout decides the final arrangement.
        GetPageLayout()
        ' Polling starts only once the layout is complete.
        Timer1.Enabled = True

    End Sub

End Class
