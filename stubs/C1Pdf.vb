' Stand-in for the commercial PDF control that frmPrintPreview holds: the pictures drawn since it
' was created or cleared go on one page, and Save writes that page as a PDF file through PDFsharp.
Imports PdfSharp.Drawing

Namespace Global.C1.C1Pdf
    Public Class C1PdfDocument
        Private ReadOnly pictures As New List(Of KeyValuePair(Of Image, RectangleF))

        ''' <summary>A Letter page, in points.</summary>
        Public ReadOnly Property PageRectangle As RectangleF
            Get
                Return New RectangleF(0, 0, 612, 792)
            End Get
        End Property

        ''' <summary>Draws the picture as large as fits in rc, keeping its proportions, centred.</summary>
        Public Sub DrawImage(ByVal picture As Image, ByVal rc As RectangleF)
            Dim scale As Single = Math.Min(rc.Width / picture.Width, rc.Height / picture.Height)
            Dim w As Single = picture.Width * scale, h As Single = picture.Height * scale
            pictures.Add(New KeyValuePair(Of Image, RectangleF)(picture, New RectangleF(rc.X + (rc.Width - w) / 2, rc.Y + (rc.Height - h) / 2, w, h)))
        End Sub

        Public Sub Clear()
            pictures.Clear()
        End Sub

        Public Sub Save(ByVal fileName As String)
            Dim streams As New List(Of System.IO.MemoryStream)
            Using pdf As New PdfSharp.Pdf.PdfDocument
                Dim page As PdfSharp.Pdf.PdfPage = pdf.AddPage()
                page.Width = XUnit.FromPoint(PageRectangle.Width)
                page.Height = XUnit.FromPoint(PageRectangle.Height)
                Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                    For Each p As KeyValuePair(Of Image, RectangleF) In pictures
                        Dim ms As New System.IO.MemoryStream
                        streams.Add(ms)
                        p.Key.Save(ms, Imaging.ImageFormat.Png)
                        ms.Position = 0
                        gfx.DrawImage(XImage.FromStream(ms), p.Value.X, p.Value.Y, p.Value.Width, p.Value.Height)
                    Next
                End Using
                pdf.Save(fileName)
            End Using
            For Each ms As System.IO.MemoryStream In streams
                ms.Dispose()
            Next
        End Sub
    End Class
End Namespace
