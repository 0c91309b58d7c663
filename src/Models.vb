''' <summary>
''' Data classes carry the result of a run. Each Placement holds one piece's code, its position and
''' its size as placed, with width and height swapped when Rotated. Index gives the order in which
''' the piece was placed. SheetResult groups the placements of one sheet, and OptimizationResult
''' gathers the sheets with the panel settings and works out area totals from them.
''' </summary>
Public Class Placement
    Public Property Code As String = ""
    Public Property X As Double
    Public Property Y As Double
    Public Property Width As Double
    Public Property Height As Double
    Public Property Rotated As Boolean
    Public Property Index As Integer
End Class

Public Class SheetResult
    Public Property Placements As List(Of Placement) = New List(Of Placement)()
End Class

Public Class OptimizationResult
    Public Property Sheets As List(Of SheetResult) = New List(Of SheetResult)()
    Public Property SheetWidth As Double
    Public Property SheetHeight As Double
    Public Property Kerf As Double
    Public Property Margin As Double

    Public ReadOnly Property PieceArea As Double
        Get
            ' Only piece areas are summed, so kerf strips and margins count as waste.
            Return Sheets.Sum(Function(s) s.Placements.Sum(Function(p) p.Width * p.Height))
        End Get
    End Property

    Public ReadOnly Property WasteArea As Double
        Get
            Return Sheets.Count * SheetWidth * SheetHeight - PieceArea
        End Get
    End Property

    Public ReadOnly Property YieldPercent As Double
        Get
            If Sheets.Count = 0 Then Return 0
            ' With 2 sheets of 100×50, the total is 10000; placed pieces of 7500 give 75. With no
            ' sheets it returns 0 and avoids dividing by zero.
            Return 100.0 * PieceArea / (Sheets.Count * SheetWidth * SheetHeight)
        End Get
    End Property
End Class
