''' <summary>
''' Checks the inputs, turns each quantity into single pieces and runs a greedy placement for each
''' of 4 sort orders and 3 scoring heuristics. The run that uses the fewest sheets is kept.
''' </summary>
Public NotInheritable Class Optimizer
    Private Sub New()
    End Sub

    Public Shared Function Run(pieces As List(Of Piece), width As Double, height As Double,
                               kerf As Double, margin As Double) As OptimizationResult
        ' The margins on both sides must leave a positive usable width and height.
        If width <= 0 OrElse height <= 0 OrElse kerf < 0 OrElse margin < 0 OrElse
           width <= 2 * margin OrElse height <= 2 * margin Then
            Throw New ArgumentException("Dimensioni del pannello, margini o spessore di taglio non validi.")
        End If
        If pieces.Count = 0 Then Throw New ArgumentException("Inserire almeno un sottopannello.")
        If pieces.Any(Function(p) p.Width <= 0 OrElse p.Height <= 0 OrElse p.Quantity <= 0) Then
            Throw New ArgumentException("Dimensioni o quantità dei sottopannelli non valide.")
        End If
        ' A piece is rejected only when it fits the usable area in neither orientation.
        If pieces.Any(Function(p) Not (p.Width <= width - 2 * margin AndAlso p.Height <= height - 2 * margin) AndAlso
                                  (Not (p.Height <= width - 2 * margin) OrElse Not (p.Width <= height - 2 * margin))) Then
            Throw New ArgumentException("Almeno un sottopannello non entra nella lastra, neppure ruotandolo.")
        End If
        ' Summing as Long keeps very large quantities from overflowing Integer before the limit is
        ' checked.
        If pieces.Sum(Function(p) CLng(p.Quantity)) > 10000L Then
            Throw New ArgumentException("Massimo 10.000 pezzi per elaborazione.")
        End If

        ' Each unit becomes its own piece with Quantity 1, so copies are placed separately.
        Dim expanded As New List(Of Piece)()
        For Each p In pieces
            For i = 1 To p.Quantity
                expanded.Add(New Piece() With {.Code = p.Code, .Width = p.Width, .Height = p.Height, .Quantity = 1})
            Next
        Next

        Dim bestBins As List(Of Bin) = Nothing
        Dim bestScore = Double.MaxValue

        ' OrderByDescending is a stable sort, so pieces with equal keys keep their input order.
        ' The query runs again for each heuristic.
        For sortMode = 0 To 3
            Dim ordered As IEnumerable(Of Piece)
            Select Case sortMode
                Case 0 : ordered = expanded.OrderByDescending(Function(p) p.Width * p.Height)
                Case 1 : ordered = expanded.OrderByDescending(Function(p) Math.Max(p.Width, p.Height))
                Case 2 : ordered = expanded.OrderByDescending(Function(p) p.Width + p.Height)
                Case Else : ordered = expanded.OrderByDescending(Function(p) Math.Min(p.Width, p.Height))
            End Select

            For heuristic = 0 To 2
                Dim bins As New List(Of Bin)()
                Dim index = 0
                For Each p In ordered
                    index += 1
                    Dim bestBin As Bin = Nothing
                    ' Every open bin is asked for its best spot. On equal scores the strict
                    ' comparisons keep the earlier bin.
                    Dim bestSpot As RectD = Nothing, bestTurned = False
                    Dim bs1 = Double.MaxValue, bs2 = Double.MaxValue
                    For Each sheetBin In bins
                        Dim spot As RectD = Nothing, rotated = False
                        Dim s1 = 0R, s2 = 0R
                        If sheetBin.FindSpot(p, kerf, heuristic, spot, rotated, s1, s2) Then
                            If s1 < bs1 OrElse
                               (Math.Abs(s1 - bs1) < 0.000001 AndAlso s2 < bs2) Then
                                bestBin = sheetBin : bestSpot = spot : bestTurned = rotated
                                bs1 = s1 : bs2 = s2
                            End If
                        End If
                    Next
                    ' A new sheet is opened only when no open bin fits the piece. On an empty
                    ' sheet the margin corner is a candidate and the checks above make one
                    ' orientation fit there, so the throw does not trigger for valid input.
                    If bestBin Is Nothing Then
                        bestBin = New Bin(width, height, margin)
                        bins.Add(bestBin)
                        Dim s1 = 0R, s2 = 0R
                        If Not bestBin.FindSpot(p, kerf, heuristic, bestSpot, bestTurned, s1, s2) Then
                            Throw New InvalidOperationException("Impossibile posizionare un pezzo.")
                        End If
                    End If
                    bestBin.Add(p, bestSpot, bestTurned, kerf, index)
                Next

                ' The bin count times 1e12 outweighs the small second term, so fewer sheets always
                ' wins. Strict < keeps the earliest run on a tie.
                Dim score = bins.Count * 1000000000000.0 + bins.Sum(Function(b) b.FreeRects.Count) * 0.001
                If bestBins Is Nothing OrElse score < bestScore Then
                    bestBins = bins
                    bestScore = score
                End If
            Next
        Next

        Dim result As New OptimizationResult() With {
            .SheetWidth = width, .SheetHeight = height, .Kerf = kerf, .Margin = margin
        }
        For Each sheetBin In bestBins
            result.Sheets.Add(New SheetResult() With {.Placements = sheetBin.Items})
        Next
        Return result
    End Function
End Class
