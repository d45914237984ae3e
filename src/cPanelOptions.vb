''' <summary>
''' The option list of one panel type, one entry per grid row: side, part number, option code,
''' option description, charge and index level. ItemCount is the last index, so an empty list
''' has ItemCount -1.
''' </summary>
Public Class cPanelOptions
    Public ItemCount As Integer = -1
    Public Side() As String
    Public PN() As String
    Public OC() As String
    Public OD() As String
    Public UL() As Decimal
    Public IndexLevel() As Integer
End Class
