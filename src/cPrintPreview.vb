''' <summary>
''' Draws the printed sheets for frmPrintPreview's PrintPage handler from the shared state: the
''' surface legend, the fabric legend, the picture with its colour labels, names and "Type m of
''' n", the notes and the option grid copy that PaintAllPages made. A grid that does not fit
''' goes on over the next sheets. CurrentY is where the next part goes; Calculate puts it back at
''' the top of each sheet. With centered, each part is centred between the margins.
''' </summary>
Public Class cPrintPreview
    Public CurrentX As Single
    Public CurrentY As Single
    Private ReadOnly grid As DataGridView
    Private ReadOnly doc As Printing.PrintDocument
    Private ReadOnly centered As Boolean
    Private ReadOnly pageNumbers As Boolean
    Private ReadOnly textFont As New Font("Arial", 8.25!)
    Private bounds As RectangleF
    Private bottomLimit As Single
    Private lineHeight As Single
    Private sheet As Integer
    ''' <summary>The type on the sheet, for the fabric legend.</summary>
    Private typeNo As Integer
    ''' <summary>The first grid row of the next sheet, and whether that sheet goes on with a
    ''' grid.</summary>
    Private nextRow As Integer
    Private continuing As Boolean

    Public Sub New(ByVal optionGrid As DataGridView, ByVal document As Printing.PrintDocument, ByVal centerOnPage As Boolean, ByVal printPageNumbers As Boolean)
        grid = optionGrid
        doc = document
        centered = centerOnPage
        pageNumbers = printPageNumbers
        AddHandler doc.BeginPrint, Sub()
                                       sheet = 0
                                       typeNo = 0
                                       nextRow = 0
                                       continuing = False
                                   End Sub
    End Sub

    ''' <summary>Counts the sheet, measures the space between the margins, keeps a line at the
    ''' bottom for the page number and puts the drawing position at the top.</summary>
    Public Sub Calculate(ByVal g As Graphics)
        Dim ps As Printing.PageSettings = doc.DefaultPageSettings
        Dim width As Single = If(ps.Landscape, ps.PaperSize.Height, ps.PaperSize.Width), height As Single = If(ps.Landscape, ps.PaperSize.Width, ps.PaperSize.Height)
        bounds = New RectangleF(ps.Margins.Left, ps.Margins.Top, width - ps.Margins.Left - ps.Margins.Right, height - ps.Margins.Top - ps.Margins.Bottom)
        lineHeight = textFont.GetHeight(g)
        bottomLimit = bounds.Bottom - If(pageNumbers, lineHeight * 2, 0)
        sheet += 1
        CurrentX = bounds.Left
        CurrentY = bounds.Top
    End Sub

    ''' <summary>Draws text at x, y, within size when one is given. Mono's printer Graphics takes
    ''' DrawString's own coordinates in points, not in the page unit, but its transform in the page
    ''' unit, so the transform moves the text there.</summary>
    Private Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal x As Single, ByVal y As Single, Optional ByVal size As SizeF = Nothing)
        Dim state As Drawing2D.GraphicsState = g.Save()
        g.TranslateTransform(x, y)
        If size.IsEmpty Then g.DrawString(text, textFont, Brushes.Black, 0, 0) Else g.DrawString(text, textFont, Brushes.Black, New RectangleF(PointF.Empty, size))
        g.Restore(state)
    End Sub

    Private Function LeftFor(ByVal width As Single) As Single
        Return If(centered, bounds.Left + Math.Max(0, bounds.Width - width) / 2, bounds.Left)
    End Function

    Public Sub DrawPageNumber(ByVal g As Graphics)
        If Not pageNumbers Then Exit Sub
        Dim text As String = "Page " & sheet
        DrawText(g, text, bounds.Left + (bounds.Width - g.MeasureString(text, textFont).Width) / 2, bounds.Bottom - lineHeight)
    End Sub

    Private Sub DrawPicture(ByVal g As Graphics, ByVal picture As Image, ByVal maxHeight As Single, ByRef x As Single, ByRef scale As Single)
        scale = Math.Min(1, Math.Min(bounds.Width / picture.Width, Math.Max(1, maxHeight) / picture.Height))
        x = LeftFor(picture.Width * scale)
        g.DrawImage(picture, x, CurrentY, picture.Width * scale, picture.Height * scale)
        CurrentY += picture.Height * scale + 4
    End Sub

    Public Sub DrawSurfaceImage(ByVal g As Graphics, ByVal show As Boolean)
        If Not show OrElse surfaceImage Is Nothing Then Exit Sub
        DrawPicture(g, surfaceImage, bottomLimit - CurrentY, 0, 0)
    End Sub

    Public Sub DrawFabricLegend(ByVal g As Graphics, ByVal show As Boolean)
        If Not show Then Exit Sub
        For k As Integer = 0 To 1
            DrawLine(g, Fabric_Color_Legend(typeNo, k))
        Next
        CurrentY += 4
    End Sub

    Private Sub DrawLine(ByVal g As Graphics, ByVal text As String)
        DrawText(g, text, LeftFor(g.MeasureString(text, textFont).Width), CurrentY)
        CurrentY += lineHeight
    End Sub

    ''' <summary>The picture of type i, at most 60% of the space left, with the colour labels at
    ''' their places on screen, then the names, and "Type m of n" when showTypeNumber.</summary>
    Public Sub DrawPanelType(ByVal g As Graphics, ByVal i As Integer, ByVal showTypeNumber As Boolean)
        typeNo = i
        Dim top As Single = CurrentY, x As Single, scale As Single
        DrawPicture(g, PanelTypeDocument(i), (bottomLimit - CurrentY) * 0.6!, x, scale)
        If showColorLegend AndAlso ShowColorLabel Then
            ' On screen the picture sits 71 pixels into its panel, the labels at 40 and 370.
            For k As Integer = 0 To ColorLabelIndex
                If OutsideColorTextLabel(i, 0, k) <> "" Then DrawText(g, OutsideColorTextLabel(i, 0, k), x + (40 - 71) * scale, top + OutsideColorTextTop(i, 0, k) * scale)
                If InsideColorTextLabel(i, 1, k) <> "" Then DrawText(g, InsideColorTextLabel(i, 1, k), x + (370 - 71) * scale, top + InsideColorTextTop(i, 1, k) * scale)
            Next
        End If
        If showTypeNumber Then DrawLine(g, "Type " & (i + 1) & " of " & TypeIndex)
        DrawLine(g, "Panel Type : " & PanelTypeName(i))
        DrawLine(g, "Type Description: " & PanelTypeDescription(i))
        DrawLine(g, "Project Name : " & strTheProjectName)
        CurrentY += 4
    End Sub

    Public Sub DrawNotes(ByVal g As Graphics, ByVal show As Boolean, ByVal i As Integer)
        If Not show Then Exit Sub
        For k As Integer = 0 To 2
            If Notes(i, k) <> "" Then DrawLine(g, Notes(i, k))
        Next
        CurrentY += 4
    End Sub

    ''' <summary>
    ''' Draws the header and the rows of type i's grid copy, from the first column up to columns-1
    ''' and only those visible on screen, from the row the last sheet stopped at. Returns True when
    ''' a row did not fit, so the next sheet goes on with it.
    ''' </summary>
    Public Function DrawDataGridView(ByVal g As Graphics, ByVal i As Integer, ByVal columns As Integer, ByVal rows As Integer) As Boolean
        Dim cols As New List(Of Integer)
        Dim total As Single
        For c As Integer = 0 To columns - 1
            If grid.Columns(c).Visible Then
                cols.Add(c)
                total += OptionGridColWidth(i, c)
            End If
        Next
        Dim left As Single = LeftFor(total)
        Dim header(cols.Count - 1) As String
        For k As Integer = 0 To cols.Count - 1
            header(k) = grid.Columns(cols(k)).HeaderText
        Next
        DrawRow(g, i, cols, left, header, lineHeight * 2)
        For r As Integer = nextRow To rows - 1
            Dim h As Single = OptionGridRowHeight(i, r)
            If CurrentY + h > bottomLimit AndAlso Not (continuing AndAlso r = nextRow) Then
                nextRow = r
                continuing = True
                Return True
            End If
            Dim cells(cols.Count - 1) As String
            For k As Integer = 0 To cols.Count - 1
                Dim format As String = grid.Columns(cols(k)).DefaultCellStyle.Format
                cells(k) = If(format = "", CStr(OptionGridData(i, cols(k), r)), String.Format("{0:" & format & "}", OptionGridData(i, cols(k), r)))
            Next
            DrawRow(g, i, cols, left, cells, h)
        Next
        nextRow = 0
        continuing = False
        typeNo = i + 1
        Return False
    End Function

    Private Sub DrawRow(ByVal g As Graphics, ByVal i As Integer, ByVal cols As List(Of Integer), ByVal x As Single, ByVal cells() As String, ByVal h As Single)
        For k As Integer = 0 To cols.Count - 1
            Dim cell As New RectangleF(x, CurrentY, OptionGridColWidth(i, cols(k)), h)
            g.DrawRectangle(Pens.Black, cell.X, cell.Y, cell.Width, cell.Height)
            DrawText(g, cells(k), cell.X, cell.Y, cell.Size)
            x += cell.Width
        Next
        CurrentY += h
    End Sub
End Class
