' Stand-in for the parts of Microsoft Word that frmExportToWord drives through CreateObject: no
' Word runs here. A document is held by NPOI in the Word XML format; Range.Paste adds the
' clipboard picture at the end, and Save/SaveAs write the file, which Open reads back.
Imports NPOI.XWPF.UserModel

Namespace Global.Microsoft.Office.Interop.Word
    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

    Public Enum WdAlertLevel
        wdAlertsAll = -1
        wdAlertsMessageBox = -2
        wdAlertsNone = 0
    End Enum

    <System.Runtime.InteropServices.ProgId("Word.Application")>
    Public Class Application
        Public Visible As Boolean
        Public WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
        Public DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll
        Public ReadOnly Documents As Documents
        Friend Active As Document

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Active
            End Get
        End Property

        Public Sub Quit()
            Active = Nothing
            Visible = False
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly app As Application
        Private added As Integer

        Friend Sub New(ByVal owner As Application)
            app = owner
        End Sub

        Public Function Add() As Document
            added += 1
            app.Active = New Document(app, New XWPFDocument, "Document" & added, Nothing)
            Return app.Active
        End Function

        Public Function Open(ByVal fileName As String) As Document
            Using s As System.IO.Stream = System.IO.File.OpenRead(fileName)
                app.Active = New Document(app, New XWPFDocument(s), Global.PBPrint.OfficeFile.LeafName(fileName), fileName)
            End Using
            Return app.Active
        End Function
    End Class

    Public Class Document
        Public Name As String
        Private fullName As String
        Private ReadOnly app As Application
        Friend ReadOnly Content As XWPFDocument
        Public ReadOnly Bookmarks As Bookmarks

        Friend Sub New(ByVal owner As Application, ByVal data As XWPFDocument, ByVal docName As String, ByVal path As String)
            app = owner
            Content = data
            Name = docName
            fullName = path
            Bookmarks = New Bookmarks(Me)
        End Sub

        ''' <summary>Makes this the active document.</summary>
        Public Sub Activate()
            app.Active = Me
        End Sub

        Public Function Range() As Range
            Return New Range(Me)
        End Function

        ''' <summary>Writes the file it was opened from or last saved as; a new document goes to
        ''' the current folder under its name.</summary>
        Public Sub Save()
            SaveAs(If(fullName, Name))
        End Sub

        ''' <summary>Writes the document; a name without an extension gets ".doc".</summary>
        Public Sub SaveAs(ByVal fileName As String)
            If Not Global.PBPrint.OfficeFile.LeafName(fileName).Contains(".") Then fileName &= ".doc"
            Using s As System.IO.Stream = System.IO.File.Create(fileName)
                Content.Write(s)
            End Using
            fullName = fileName
            Name = Global.PBPrint.OfficeFile.LeafName(fileName)
        End Sub
    End Class

    ''' <summary>Only the end of the selection, "\EndOfSel", which is the end of the document.</summary>
    Public Class Bookmarks
        Private ReadOnly doc As Document

        Friend Sub New(ByVal owner As Document)
            doc = owner
        End Sub

        Public Function Item(ByVal name As String) As Bookmark
            If name <> "\EndOfSel" Then Throw New ArgumentException("The requested member of the collection does not exist.")
            Return New Bookmark With {.Range = New Range(doc)}
        End Function
    End Class

    Public Class Bookmark
        Public Range As Range
    End Class

    Public Class Range
        Private ReadOnly doc As Document

        Friend Sub New(ByVal owner As Document)
            doc = owner
        End Sub

        ''' <summary>Adds the clipboard picture, at its pixel size, as a new paragraph at the end.</summary>
        Public Sub Paste()
            Dim picture As Image = Global.PBPrint.Clipboard.GetImage()
            If picture Is Nothing Then Throw New InvalidOperationException("This method or property is not available because the Clipboard is empty or not valid.")
            Using ms As New System.IO.MemoryStream
                picture.Save(ms, Imaging.ImageFormat.Png)
                ms.Position = 0
                doc.Content.CreateParagraph().CreateRun().AddPicture(ms, PictureType.PNG, "picture.png", NPOI.Util.Units.PixelToEMU(picture.Width), NPOI.Util.Units.PixelToEMU(picture.Height))
            End Using
        End Sub
    End Class
End Namespace
