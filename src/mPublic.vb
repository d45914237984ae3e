' The state that the forms share: the project that mMain.OpenProject loaded, one array entry per
' panel type, the grid copies that PaintAllPages makes for printing, and the Office objects of
' the two export forms.
Module mPublic
    Public strTheProjectPath As String
    Public strTheProjectName As String
    Public strINIPath As String
    Public RunInsideProjectSpec As Boolean
    Public iconicon As Icon
    Public FormPreviewHeight As Integer
    Public FormPreviewWidth As Integer

    ''' <summary>Number of panel types; each array below has one entry per type.</summary>
    Public TypeIndex As Integer
    Public CurrentPage As Integer
    Public PanelTypeName() As String
    Public PanelTypeDescription() As String
    ''' <summary>The pictures the page shows; the exports resize them and then restore them from
    ''' PanelTypeDocument_tmp, which keeps the pictures as loaded.</summary>
    Public PanelTypeDocument() As Bitmap
    Public PanelTypeDocument_tmp() As Bitmap
    ''' <summary>Notes(type, 0 to 2): the three note lines.</summary>
    Public Notes(,) As String
    Public PanelOptionsView() As cPanelOptions

    Public showColorLegend As Boolean
    Public ShowColorLabel As Boolean
    Public surfaceImage As Bitmap
    ''' <summary>Fabric_Color_Legend(type, 0 to 1): the two fabric legend lines.</summary>
    Public Fabric_Color_Legend(,) As String
    Public ColorLegend_Text(1) As Label
    ''' <summary>Upper bound of the colour labels of each side.</summary>
    Public ColorLabelIndex As Integer
    Public ColorText_Out() As Label
    Public ColorText_In() As Label
    ''' <summary>(type, side, label): side 0 is read for the outside labels, side 1 for the
    ''' inside ones.</summary>
    Public OutsideColorTextLabel(,,) As String
    Public OutsideColorTextTop(,,) As Integer
    Public InsideColorTextLabel(,,) As String
    Public InsideColorTextTop(,,) As Integer

    ''' <summary>Copies of the option grid of each type: rows, cells (type, column, row), row
    ''' heights (type, row) and column widths (type, column).</summary>
    Public OptionGridRows() As Integer
    Public OptionGridData(,,) As Object
    Public OptionGridRowHeight(,) As Integer
    Public OptionGridColWidth(,) As Integer

    Public xlAPP As Microsoft.Office.Interop.Excel.Application
    Public XlBook As Microsoft.Office.Interop.Excel.Workbook
    Public XlSheet As Microsoft.Office.Interop.Excel.Worksheet
    Public BookName As String
    Public PreBookName As String
    Public SheetName As String
    Public SelectedRange As String

    Public wdApp As Microsoft.Office.Interop.Word.Application
    Public wdDoc As Microsoft.Office.Interop.Word.Document
    Public wdDocRng As Microsoft.Office.Interop.Word.Range
    Public DocName As String
    Public PreDocName As String
End Module
