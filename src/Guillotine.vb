''' <summary>
''' Bin records the pieces placed on one sheet and finds where a new piece can go. Candidate x and y
''' values come from the margin and from each placed piece's right or bottom edge plus the kerf.
''' Each candidate corner is tried in both orientations. IsFree checks it against the sheet margins
''' and against every placed piece grown by the gap. A two-stage score picks the winner. Callers
''' call FindSpot first and then pass the returned rectangle to Add, which checks it again and
''' throws if the space is taken.
''' </summary>
Friend Structure RectD
    Public X, Y, W, H As Double
    Public Sub New(px As Double, py As Double, pw As Double, ph As Double)
        X = px : Y = py : W = pw : H = ph
    End Sub
End Structure

Friend Class Bin
    Public FreeRects As List(Of RectD) = New List(Of RectD)()
    Public Items As List(Of Placement) = New List(Of Placement)()

    ''' <summary>
    ''' The margin applies on all four sides, so the usable area runs from margin to sheetW - margin
    ''' and from margin to sheetH - margin.
    ''' </summary>
    Private ReadOnly sheetW, sheetH, margin As Double

    Public Sub New(w As Double, h As Double, m As Double)
        sheetW = w : sheetH = h : margin = m
    End Sub

    ' Verifica se il rettangolo (x,y,w,h) non interseca alcun pezzo già inserito
    ' e rispetta margini + distanza (kerf) da ogni pezzo.
    Private Function IsFree(x As Double, y As Double, w As Double, h As Double, gap As Double) As Boolean
        ' The 1e-6 tolerance lets a piece that touches the margin exactly pass despite
        ' floating-point rounding.
        If x < margin - 0.000001 OrElse y < margin - 0.000001 OrElse
           x + w > sheetW - margin + 0.000001 OrElse y + h > sheetH - margin + 0.000001 Then
            Return False
        End If
        For Each p In Items
            ' Overlap test against each placed piece grown by gap on every side, so a gap of
            ' exactly gap is allowed: a piece at X=10 with Width=20 and gap 3 rejects x=32 but
            ' accepts x=33.
            If x < p.X + p.Width + gap - 0.000001 AndAlso x + w > p.X - gap + 0.000001 AndAlso
               y < p.Y + p.Height + gap - 0.000001 AndAlso y + h > p.Y - gap + 0.000001 Then
                Return False
            End If
        Next
        Return True
    End Function

    ' Cerca la posizione migliore per il pezzo: candidati ai bordi dei pezzi già
    ' inseriti e ai margini, in rotazione 0°/90°. Scoring a due stadi configurabile.
    Public Function FindSpot(p As Piece, kerf As Double, heuristic As Integer,
                             ByRef spot As RectD, ByRef rotated As Boolean,
                             ByRef score1 As Double, ByRef score2 As Double) As Boolean
        FindSpot = False
        score1 = Double.MaxValue
        score2 = Double.MaxValue

        ' Insieme di ascisse/ordinate candidate.
        Dim xs As New SortedSet(Of Double) From {margin}
        ' Starting both sets with the margin makes the margin corner a candidate, so an empty bin
        ' can always offer one spot.
        Dim ys As New SortedSet(Of Double) From {margin}
        For Each pl In Items
            xs.Add(pl.X + pl.Width + kerf)
            ys.Add(pl.Y + pl.Height + kerf)
        Next

        For orient = 0 To 1
            Dim w = If(orient = 0, p.Width, p.Height)
            Dim h = If(orient = 0, p.Height, p.Width)
            ' For a square piece the rotated pass would repeat the same sizes, so it is skipped.
            If orient = 1 AndAlso Math.Abs(p.Width - p.Height) < 0.000001 Then Exit For
            For Each y In ys
                ' Rows where the piece would cross the bottom margin are dropped before any x is
                ' tried.
                If y + h > sheetH - margin + 0.000001 Then Continue For
                For Each x In xs
                    If Not IsFree(x, y, w, h, kerf) Then Continue For
                    Dim s1 As Double, s2 As Double
                    ' Heuristic 0 lowers the bottom edge first and then the right edge. Heuristic
                    ' 1 lowers the larger far edge and then x+y. Any other value lowers the right
                    ' edge and then the bottom edge.
                    Select Case heuristic
                        Case 0
                            s1 = y + h
                            s2 = x + w
                        Case 1
                            s1 = Math.Max(x + w, y + h)
                            s2 = x + y
                        Case Else
                            s1 = x + w
                            s2 = y + h
                    End Select
                    ' The first free candidate is taken as is. A later one replaces it only if s1
                    ' is lower by more than the tolerance, or s1 ties and s2 is strictly lower, so
                    ' ties keep the smaller y, then the smaller x, then the unrotated orientation.
                    If Not FindSpot OrElse s1 < score1 - 0.000001 OrElse
                       (Math.Abs(s1 - score1) < 0.000001 AndAlso s2 < score2) Then
                        FindSpot = True
                        spot = New RectD(x, y, w, h)
                        rotated = (orient = 1)
                        score1 = s1
                        score2 = s2
                    End If
                Next
            Next
        Next
    End Function

    Public Sub Add(p As Piece, r As RectD, turned As Boolean, kerf As Double, index As Integer)
        ' The rectangle is checked again, so a stale spot from another bin state is refused.
        If Not IsFree(r.X, r.Y, r.W, r.H, kerf) Then
            Throw New InvalidOperationException("Posizionamento non valido: distanza fra pezzi insufficiente.")
        End If
        Items.Add(New Placement() With {
            .Code = p.Code, .X = r.X, .Y = r.Y, .Width = r.W, .Height = r.H,
            .Rotated = turned, .Index = index
        })
    End Sub
End Class
