' Stand-in for the parts of Microsoft Excel that frmExportToExcel drives through CreateObject:
' no Excel runs here. A workbook is an .xls file held by NPOI; PasteSpecial puts the clipboard
' picture at the selected cell, and Save/SaveAs write the file, which Open reads back.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Global.Microsoft.Office.Interop.Excel
    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Public Visible As Boolean
        Public WindowState As XlWindowState = XlWindowState.xlNormal
        Public DisplayAlerts As Boolean = True
        Public ReadOnly Workbooks As Workbooks
        Friend Active As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Active
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return Active.ActiveSheet.Selection
            End Get
        End Property

        Public Sub Quit()
            Active = Nothing
            Visible = False
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly app As Application
        Private added As Integer

        Friend Sub New(ByVal owner As Application)
            app = owner
        End Sub

        Public Function Add() As Workbook
            added += 1
            app.Active = New Workbook(New HSSFWorkbook, "Book" & added, Nothing)
            Return app.Active
        End Function

        Public Function Open(ByVal fileName As String) As Workbook
            Using s As System.IO.Stream = System.IO.File.OpenRead(fileName)
                app.Active = New Workbook(New HSSFWorkbook(s), Global.PBPrint.OfficeFile.LeafName(fileName), fileName)
            End Using
            Return app.Active
        End Function
    End Class

    Public Class Workbook
        Public Name As String
        Private fullName As String
        Private ReadOnly book As HSSFWorkbook
        Public ReadOnly ActiveSheet As Worksheet

        Friend Sub New(ByVal data As HSSFWorkbook, ByVal bookName As String, ByVal path As String)
            book = data
            Name = bookName
            fullName = path
            If book.NumberOfSheets = 0 Then book.CreateSheet("Sheet1")
            ActiveSheet = New Worksheet(book, book.GetSheetAt(book.ActiveSheetIndex))
        End Sub

        ''' <summary>Writes the file it was opened from or last saved as; a new workbook goes to the
        ''' current folder under its name.</summary>
        Public Sub Save()
            SaveAs(If(fullName, Name))
        End Sub

        ''' <summary>Writes the workbook; a name without an extension gets ".xls".</summary>
        Public Sub SaveAs(ByVal fileName As String)
            If Not Global.PBPrint.OfficeFile.LeafName(fileName).Contains(".") Then fileName &= ".xls"
            Using s As System.IO.Stream = System.IO.File.Create(fileName)
                book.Write(s)
            End Using
            fullName = fileName
            Name = Global.PBPrint.OfficeFile.LeafName(fileName)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly book As HSSFWorkbook
        Private ReadOnly sheet As ISheet
        Friend Selection As Range

        Friend Sub New(ByVal owner As HSSFWorkbook, ByVal data As ISheet)
            book = owner
            sheet = data
            Selection = New Range(Me, "A1")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return sheet.SheetName
            End Get
        End Property

        Public Function Range(ByVal address As String) As Range
            Return New Range(Me, address)
        End Function

        ''' <summary>Puts the clipboard picture with its top-left corner at the selected cell.</summary>
        Public Sub PasteSpecial(Optional ByVal format As Object = Nothing)
            Dim picture As Image = Global.PBPrint.Clipboard.GetImage()
            If picture Is Nothing Then Throw New InvalidOperationException("PasteSpecial method of Worksheet class failed")
            Using ms As New System.IO.MemoryStream
                picture.Save(ms, Imaging.ImageFormat.Png)
                Dim index As Integer = book.AddPicture(ms.ToArray, PictureType.PNG)
                Dim cell As New NPOI.SS.Util.CellReference(Selection.Address.Replace("$", ""))
                Dim drawing As IDrawing = If(sheet.DrawingPatriarch, sheet.CreateDrawingPatriarch())
                Dim anchor As New HSSFClientAnchor(0, 0, 0, 0, cell.Col, cell.Row, cell.Col + 1, cell.Row + 1)
                drawing.CreatePicture(anchor, index).Resize()
            End Using
        End Sub
    End Class

    Public Class Range
        Private ReadOnly sheet As Worksheet
        ''' <summary>The absolute address, e.g. "$B$3".</summary>
        Public ReadOnly Address As String

        Friend Sub New(ByVal owner As Worksheet, ByVal cell As String)
            sheet = owner
            Dim c As New NPOI.SS.Util.CellReference(cell.Replace("$", "").ToUpper)
            Address = "$" & NPOI.SS.Util.CellReference.ConvertNumToColString(c.Col) & "$" & (c.Row + 1)
        End Sub

        Public Sub [Select]()
            sheet.Selection = Me
        End Sub
    End Class
End Namespace

''' <summary>Shared by the Excel and Word stand-ins.</summary>
Friend Module OfficeFile
    ''' <summary>The file name after the last "\" or "/", as Office reads the paths the export
    ''' forms build with "\".</summary>
    Friend Function LeafName(ByVal path As String) As String
        Return path.Substring(path.LastIndexOfAny("\/".ToCharArray) + 1)
    End Function
End Module
