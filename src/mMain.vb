' The start: loads the project folder named on the command line into mPublic and shows the
' preview. A project folder holds one <type>.pty file per panel type and PBPrint.ini.
Module mMain
    <STAThread>
    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        If args.Length = 0 OrElse Not OpenProject(args(0)) Then
            MsgBox("Usage: PBPrint <project folder with .pty files>", MsgBoxStyle.Information, "ProjectPanel")
            Exit Sub
        End If
        Dim frm As New frmPrintPreview
        frm.ACAD.Visible = True
        frm.mnuPasteToACAD.Visible = True
        AddHandler frm.ACAD.Click, Sub() PasteToAutoCAD(frm)
        AddHandler frm.mnuPasteToACAD.Click, Sub() PasteToAutoCAD(frm)
        ' The Exit menu only raises ClosePrintPreview; the program that shows the form closes it.
        AddHandler Application.Idle, Sub() If frm.ClosePrintPreview Then frm.Close()
        Application.Run(frm)
    End Sub

    ''' <summary>
    ''' AutoCAD, the host, pastes the page from the clipboard: the form hides until the right mouse
    ''' button (Timer1 and cCaptureKey) marks the paste as done.
    ''' </summary>
    Public Sub PasteToAutoCAD(ByVal frm As frmPrintPreview)
        Clipboard.SetData("Bitmap", frm.PanelTypeToExport)
        frm.PasteToAutoCAD = True
        frm.Hide()
    End Sub

    ''' <summary>
    ''' Fills mPublic from the project folder; False when it holds no .pty file. The [Project]
    ''' section of PBPrint.ini names the project and the surface legend picture. Each .pty file
    ''' is an INI file: [Panel Type] Description and Picture, [Fabric Legend] Line_0 and Line_1,
    ''' [Color Labels] Outside_k/Outside_Top_k and Inside_k/Inside_Top_k, [Options] Count and
    ''' Option_r as Side|Part Number|Option Code|Description|Charge|Level, and [Notes] last.
    ''' </summary>
    Public Function OpenProject(ByVal folder As String) As Boolean
        Dim cmm As New PBComm.cComm
        strTheProjectPath = System.IO.Path.GetFullPath(folder).TrimEnd(System.IO.Path.DirectorySeparatorChar)
        Dim files() As String = If(System.IO.Directory.Exists(strTheProjectPath), System.IO.Directory.GetFiles(strTheProjectPath, "*.pty"), New String() {})
        If files.Length = 0 Then Return False
        Array.Sort(files)
        strINIPath = System.IO.Path.Combine(strTheProjectPath, "PBPrint.ini")
        strTheProjectName = cmm.INI_Read("Project", "Name", strINIPath, System.IO.Path.GetFileName(strTheProjectPath))
        RunInsideProjectSpec = CBool(cmm.INI_Read("Project", "Inside Project Spec", strINIPath, False))
        showColorLegend = CBool(cmm.INI_Read("Project", "Color Legend", strINIPath, True))
        ShowColorLabel = CBool(cmm.INI_Read("Project", "Color Labels", strINIPath, True))
        ColorLabelIndex = CInt(cmm.INI_Read("Project", "Color Label Count", strINIPath, 5)) - 1
        Dim surface As String = cmm.INI_Read("Project", "Surface Legend", strINIPath, "")
        surfaceImage = If(surface = "", Nothing, New Bitmap(System.IO.Path.Combine(strTheProjectPath, surface)))
        iconicon = SystemIcons.Application
        FormPreviewWidth = 535
        FormPreviewHeight = 800
        CurrentPage = 0

        TypeIndex = files.Length
        Dim n As Integer = TypeIndex - 1
        ReDim PanelTypeName(n), PanelTypeDescription(n), PanelTypeDocument(n), PanelTypeDocument_tmp(n)
        ReDim Notes(n, 2), Fabric_Color_Legend(n, 1), PanelOptionsView(n), OptionGridRows(n), OptionGridColWidth(n, 5)
        ReDim OutsideColorTextLabel(n, 1, ColorLabelIndex), OutsideColorTextTop(n, 1, ColorLabelIndex)
        ReDim InsideColorTextLabel(n, 1, ColorLabelIndex), InsideColorTextTop(n, 1, ColorLabelIndex)
        Dim maxRow As Integer
        For i As Integer = 0 To n
            Dim pty As String = files(i)
            PanelTypeName(i) = System.IO.Path.GetFileNameWithoutExtension(pty)
            PanelTypeDescription(i) = cmm.INI_Read("Panel Type", "Description", pty, "")
            ' Mono's PictureBox draws no bitmap read straight from a .bmp file, but draws a copy of it.
            PanelTypeDocument(i) = New Bitmap(New Bitmap(System.IO.Path.Combine(strTheProjectPath, cmm.INI_Read("Panel Type", "Picture", pty, PanelTypeName(i) & ".bmp"))))
            PanelTypeDocument_tmp(i) = PanelTypeDocument(i)
            For k As Integer = 0 To 2
                Notes(i, k) = cmm.INI_Read("Notes", "Notes_" & k, pty, "")
            Next
            For k As Integer = 0 To 1
                Fabric_Color_Legend(i, k) = cmm.INI_Read("Fabric Legend", "Line_" & k, pty, "")
            Next
            For k As Integer = 0 To ColorLabelIndex
                OutsideColorTextLabel(i, 0, k) = cmm.INI_Read("Color Labels", "Outside_" & k, pty, "")
                OutsideColorTextTop(i, 0, k) = CInt(cmm.INI_Read("Color Labels", "Outside_Top_" & k, pty, 102 + 14 * k))
                InsideColorTextLabel(i, 1, k) = cmm.INI_Read("Color Labels", "Inside_" & k, pty, "")
                InsideColorTextTop(i, 1, k) = CInt(cmm.INI_Read("Color Labels", "Inside_Top_" & k, pty, 102 + 14 * k))
            Next
            Dim o As New cPanelOptions
            o.ItemCount = CInt(cmm.INI_Read("Options", "Count", pty, 0)) - 1
            ReDim o.Side(o.ItemCount), o.PN(o.ItemCount), o.OC(o.ItemCount), o.OD(o.ItemCount), o.UL(o.ItemCount), o.IndexLevel(o.ItemCount)
            For r As Integer = 0 To o.ItemCount
                Dim f() As String = (cmm.INI_Read("Options", "Option_" & r, pty, "") & "|||||").Split("|"c)
                o.Side(r) = f(0)
                o.PN(r) = f(1)
                o.OC(r) = f(2)
                o.OD(r) = f(3)
                o.UL(r) = CDec(Val(f(4)))
                o.IndexLevel(r) = CInt(Val(f(5)))
            Next
            PanelOptionsView(i) = o
            maxRow = Math.Max(maxRow, o.ItemCount)
        Next
        ReDim OptionGridData(n, 5, maxRow), OptionGridRowHeight(n, maxRow)
        Return True
    End Function
End Module
