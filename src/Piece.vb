''' <summary>
''' Number is the quantity; Width and Height are entered sizes in mm.
''' </summary>
Public Class Piece
    Public Property Code As String = ""
    Public Property Width As Double
    Public Property Height As Double
    Public Property Number As Integer
End Class
