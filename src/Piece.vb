''' <summary>
''' Width and Height are entered sizes in mm.
''' </summary>
Public Class Piece
    Public Property Code As String = ""
    Public Property Width As Double
    Public Property Height As Double
    Public Property Quantity As Integer
End Class
