''' <summary>
''' Checks Optimizer.Run on small plans and OptimizationResult's area arithmetic. Each Run test
''' passes pieces, sheet width and height, kerf and margin, then inspects the returned sheets and
''' placements, or catches the ArgumentException message that Run raises for bad input. The last
''' test fills a result by hand to check waste and yield without running the optimizer.
''' </summary>
Public Class OptimizerTests
    ''' <summary>
    ''' Absorbs floating-point error in the bound comparisons.
    ''' </summary>
    Private Const Tolerance As Double = 0.000001

    Private Shared Function One(width As Double, height As Double, Optional quantity As Integer = 1) As List(Of Piece)
        Return New List(Of Piece) From {New Piece With {.Code = "X", .Width = width, .Height = height, .Quantity = quantity}}
    End Function

    <Fact>
    Public Sub Run_PlacesEveryUnitInsideTheMarginsAtLeastOneKerfApart()
        Dim result = Optimizer.Run(ExamplePieces(), 1000, 800, 5, 20)
        Dim placed = result.Sheets.SelectMany(Function(s) s.Placements).ToList()
        Assert.Equal({"A", "A", "B", "B", "B", "C", "C", "C", "C"}, placed.Select(Function(p) p.Code).OrderBy(Function(c) c))
        For Each sheet In result.Sheets
            For Each a In sheet.Placements
                ' With a margin of 20 on a 1000 by 800 sheet, every piece must lie within 20 to
                ' 980 across and 20 to 780 down.
                Assert.True(a.X >= 20 - Tolerance AndAlso a.Y >= 20 - Tolerance AndAlso
                            a.X + a.Width <= 980 + Tolerance AndAlso a.Y + a.Height <= 780 + Tolerance)
                For Each b In sheet.Placements.Where(Function(p) p IsNot a)
                    ' Any two pieces are apart by at least the 5 mm kerf on one axis or the other.
                    Assert.True(a.X + a.Width + 5 <= b.X + Tolerance OrElse b.X + b.Width + 5 <= a.X + Tolerance OrElse
                                a.Y + a.Height + 5 <= b.Y + Tolerance OrElse b.Y + b.Height + 5 <= a.Y + Tolerance)
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub Run_TurnsOnlyAPieceThatFitsOnlyTurned()
        Assert.False(Optimizer.Run(One(900, 400), 1000, 500, 0, 0).Sheets(0).Placements(0).Rotated)
        Dim turned = Optimizer.Run(One(400, 900), 1000, 500, 0, 0).Sheets(0).Placements(0)
        Assert.True(turned.Rotated)
        Assert.Equal({900.0, 400.0}, {turned.Width, turned.Height})
    End Sub

    <Fact>
    Public Sub Run_OpensANewSheetWhenOneIsFull()
        ' Two 600 mm widths plus kerf need 1203, two 400 mm heights need 803, and turned the piece
        ' is 600 high, so each sheet takes only one.
        Dim result = Optimizer.Run(One(600, 400, 3), 1000, 500, 3, 0)
        Assert.Equal({1, 1, 1}, result.Sheets.Select(Function(s) s.Placements.Count))
    End Sub

    <Fact>
    Public Sub Run_RejectsBadInputWithItsMessage()
        Assert.Equal("Dimensioni del pannello, margini o spessore di taglio non validi.", Message(Sub() Optimizer.Run(One(10, 10), 100, 100, 3, 50)))
        Assert.Equal("Inserire almeno un sottopannello.", Message(Sub() Optimizer.Run(New List(Of Piece)(), 100, 100, 3, 0)))
        Assert.Equal("Dimensioni o quantità dei sottopannelli non valide.", Message(Sub() Optimizer.Run(One(10, 10, 0), 100, 100, 3, 0)))
        ' A margin of 5 leaves 90 mm on each side, which 95 mm misses either way round.
        Assert.Equal("Almeno un sottopannello non entra nella lastra, neppure ruotandolo.", Message(Sub() Optimizer.Run(One(95, 95), 100, 100, 3, 5)))
        Assert.Equal("Massimo 10.000 pezzi per elaborazione.", Message(Sub() Optimizer.Run(One(10, 10, 10001), 100, 100, 3, 0)))
    End Sub

    <Fact>
    Public Sub Result_ChargesEveryUsedSheetInFull()
        Dim result As New OptimizationResult With {.SheetWidth = 1000, .SheetHeight = 500}
        ' With no sheets the yield is 0 instead of a division by zero.
        Assert.Equal(0.0, result.YieldPercent)
        For i = 1 To 2
            result.Sheets.Add(New SheetResult With {.Placements = New List(Of Placement) From {New Placement With {.Width = 600, .Height = 500}}})
        Next
        ' Two 500,000 mm² sheets hold 2 × 300,000 of pieces, so waste is 400,000 and yield is 60
        ' percent.
        Assert.Equal(400000.0, result.WasteArea)
        Assert.Equal(60.0, result.YieldPercent, 6)
    End Sub
End Class
