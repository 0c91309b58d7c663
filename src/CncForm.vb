' Turns one sheet of a nesting result into outer rectangular milling paths, shows them as an XY
' preview and as G-code text, and saves them as a G-code or CSV file. The form copies its numeric
' inputs into one shared CncOptions instance. It passes the selected sheet to
' CncGenerator.FromSheet to get tool-tip points, then passes those points to Generate to get the
' program text. The points and generated fields are the state that the paint handler and both save
' buttons read. Selecting another sheet clears that state, so a new generation is needed before
' saving. CncGenerator keeps no state, and each cutting pass it builds is seven points: down from
' safe Z, around the rectangle, and back up.
Imports System.Drawing.Drawing2D
Imports System.Text

Public Class CncForm

    ''' <summary>
    ''' Nesting result whose Kerf, Margin, sheet sizes and sheet list drive the tool checks, the
    ''' path generation and the preview scale.
    ''' </summary>
    Private ReadOnly source As OptimizationResult
    ''' <summary>
    ''' NumericUpDown controls keyed by the short names that ReadOptions looks up, so a key passed
    ''' to AddNumber must match the one read there.
    ''' </summary>
    Private ReadOnly inputs As New Dictionary(Of String, NumericUpDown)()
    ''' <summary>
    ''' Last generated path, where empty means nothing is generated. PlotPaint and SaveCsvClick read
    ''' it, and GenerateClick replaces the whole list.
    ''' </summary>
    Private points As New List(Of CncPoint)()
    ''' <summary>
    ''' Last G-code text, where an empty string means nothing is generated, which is what
    ''' SaveGcodeClick tests.
    ''' </summary>
    Private generated As String = ""
    ''' <summary>
    ''' Single instance overwritten by each ReadOptions call. PlotPaint also reads its SafeZ to tell
    ''' rapid moves apart from cutting moves.
    ''' </summary>
    Private ReadOnly options As New CncOptions()

    Public Sub New(result As OptimizationResult, Optional initialToolDiameter As Double = 3.0)
        source = result
        Text = "BinPacking CNC - Generazione percorsi e G-code"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1000, 650)
        Font = New Font("Segoe UI", 9.0F)

        ' Fixing Panel1 keeps the settings column at its width when the window is resized, so only
        ' the preview side grows.
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}
        Controls.Add(split)
        ' Set once the container is docked in the form and has its size, or it would be cut down.
        split.SplitterDistance = 365

        Dim left As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(12)}
        split.Panel1.Controls.Add(left)

        ' Starts with one row for the sheet selector. AddNumber and AddAction each append a row by
        ' reading RowCount, so the order of the calls below sets the vertical order of the
        ' controls.
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(0, 0, 4, 0)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        left.Controls.Add(layout)

        layout.Controls.Add(New Label() With {.Text = "Pannello", .AutoSize = True, .Margin = New Padding(3, 10, 3, 10)}, 0, 0)
        sheetBox.DropDownStyle = ComboBoxStyle.DropDownList
        sheetBox.Dock = DockStyle.Fill
        ' Item i stands for result.Sheets(i), which is why the index is used directly when
        ' generating and naming files.
        For sheetNumber As Integer = 1 To result.Sheets.Count
            sheetBox.Items.Add("Pannello " & sheetNumber.ToString())
        Next
        layout.Controls.Add(sheetBox, 1, 0)
        ' Requires at least one sheet, because selecting index 0 in an empty list throws.
        sheetBox.SelectedIndex = 0
        ' A path belongs to one sheet, so a change of selection discards the path, the text and
        ' the preview.
        AddHandler sheetBox.SelectedIndexChanged, AddressOf InvalidatePath

        ' The caller's diameter must lie between 0.01 and 1000, or assigning the NumericUpDown
        ' value throws.
        AddNumber(layout, "Diametro fresa (mm)", "diam", CDec(initialToolDiameter), 0.01D, 1000D)
        AddNumber(layout, "Z sicurezza (mm)", "safe", 8D, -10000D, 10000D)
        AddNumber(layout, "Z superficie (mm)", "surface", 0D, -10000D, 10000D)
        AddNumber(layout, "Profondità totale (mm)", "depth", 3D, 0.01D, 10000D)
        AddNumber(layout, "Passata Z (mm)", "step", 1D, 0.01D, 10000D)
        AddNumber(layout, "Avanzamento XY (mm/min)", "feed", 600D, 1D, 100000D)
        AddNumber(layout, "Avanzamento Z (mm/min)", "plunge", 180D, 1D, 100000D)
        AddNumber(layout, "Mandrino (RPM)", "rpm", 12000D, 1D, 100000D)

        Dim warning As New Label() With {
            .Text = "ATTENZIONE: percorsi rettangolari esterni, senza ponticelli, verifica collisioni con staffaggi o postprocessor macchina. Simulare prima di utilizzare la CNC.",
            .AutoSize = True,
            .MaximumSize = New Size(325, 0),
            .ForeColor = Color.DarkRed,
            .Margin = New Padding(3, 15, 3, 15)
        }
        ' Goes into the next free row and spans both columns so the long text wraps under the
        ' whole form.
        layout.Controls.Add(warning, 0, layout.RowCount)
        layout.RowCount += 1
        layout.SetColumnSpan(warning, 2)

        AddAction(layout, "Genera percorsi", AddressOf GenerateClick)
        AddAction(layout, "Salva G-code .nc", AddressOf SaveGcodeClick)
        AddAction(layout, "Esporta coordinate CSV", AddressOf SaveCsvClick)

        Dim right As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1}
        right.RowStyles.Add(New RowStyle(SizeType.Percent, 55))
        right.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        split.Panel2.Controls.Add(right)

        plot.Dock = DockStyle.Fill
        plot.BackColor = Color.White
        AddHandler plot.Paint, AddressOf PlotPaint
        right.Controls.Add(plot, 0, 0)

        preview.Dock = DockStyle.Fill
        preview.Multiline = True
        preview.ScrollBars = ScrollBars.Both
        preview.WordWrap = False
        preview.Font = New Font("Consolas", 10.0F)
        right.Controls.Add(preview, 0, 1)
    End Sub

    ''' <summary>
    ''' Appends a caption and a numeric box as a new row and registers the box under key. The With
    ''' block sets Minimum and Maximum before Value, so a value such as 12000 RPM is checked against
    ''' the new range rather than the default maximum of 100.
    ''' </summary>
    Private Sub AddNumber(layout As TableLayoutPanel, caption As String, key As String,
                          value As Decimal, minimum As Decimal, maximum As Decimal)
        Dim row As Integer = layout.RowCount
        layout.RowCount += 1
        layout.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(3, 9, 3, 9)}, 0, row)
        Dim box As New NumericUpDown() With {.Minimum = minimum, .Maximum = maximum, .Value = value,
                                             .DecimalPlaces = 2, .Increment = 0.5D, .Dock = DockStyle.Fill}
        ' Dictionary.Add throws on a repeated key, so each key must be unique.
        inputs.Add(key, box)
        layout.Controls.Add(box, 1, row)
    End Sub

    ''' <summary>
    ''' Appends a full-width button in a new row and wires its Click event to callback.
    ''' </summary>
    Private Sub AddAction(layout As TableLayoutPanel, caption As String, callback As EventHandler)
        Dim row As Integer = layout.RowCount
        layout.RowCount += 1
        Dim button As New Button() With {.Text = caption, .Height = 42, .Dock = DockStyle.Fill,
                                         .Margin = New Padding(3, 5, 3, 5)}
        AddHandler button.Click, callback
        layout.Controls.Add(button, 0, row)
        layout.SetColumnSpan(button, 2)
    End Sub

    ''' <summary>
    ''' Copies the inputs into options. The diameter is checked first against the nesting: the tool
    ''' must fit in the kerf between pieces, and its radius must fit in the outer margin. For
    ''' example, with Kerf 4 and Margin 1.5 the limit is min(4, 3) = 3, so a 3.2 mm tool fails
    ''' because its 1.6 radius exceeds 1.5. The 0.000001 slack absorbs rounding from the Decimal to
    ''' Double conversion.
    ''' </summary>
    Private Sub ReadOptions()
        options.ToolDiameter = CDbl(inputs("diam").Value)
        If options.ToolDiameter > source.Kerf + 0.000001 OrElse options.ToolDiameter / 2.0 > source.Margin + 0.000001 Then
            Throw New ArgumentException("La fresa selezionata supera lo spazio previsto dal nesting " &
                "(diametro massimo " & Math.Min(source.Kerf, source.Margin * 2.0).ToString("0.##") &
                " mm). Torna a BinPacking, imposta il diametro desiderato e premi Ottimizza.")
        End If
        options.SafeZ = CDbl(inputs("safe").Value)
        options.SurfaceZ = CDbl(inputs("surface").Value)
        options.FinalDepth = CDbl(inputs("depth").Value)
        options.StepDown = CDbl(inputs("step").Value)
        options.FeedXY = CDbl(inputs("feed").Value)
        options.FeedZ = CDbl(inputs("plunge").Value)
        ' Decimal.ToInt32 truncates toward zero, so 12000.75 becomes 12000.
        options.SpindleRPM = Decimal.ToInt32(inputs("rpm").Value)
    End Sub

    ''' <summary>
    ''' Any exception from ReadOptions, FromSheet or Generate clears the path, text and preview
    ''' before the message appears, so a failed attempt leaves nothing that could be saved.
    ''' </summary>
    Private Sub GenerateClick(sender As Object, e As EventArgs)
        Try
            ReadOptions()
            points = CncGenerator.FromSheet(source.Sheets(sheetBox.SelectedIndex), source.SheetWidth, source.SheetHeight, options)
            generated = CncGenerator.Generate(points, options, "Pannello " & (sheetBox.SelectedIndex + 1).ToString())
            preview.Text = generated
            plot.Invalidate()
        Catch ex As Exception
            generated = ""
            points.Clear()
            preview.Clear()
            plot.Invalidate()
            MessageBox.Show(ex.Message, "Controllo percorso CNC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the last generated text as UTF-8 without a byte order mark. Exceptions other than I/O
    ''' and access errors are not caught here.
    ''' </summary>
    Private Sub SaveGcodeClick(sender As Object, e As EventArgs)
        If generated.Length = 0 Then
            MessageBox.Show("Premere prima Genera percorsi.")
            Return
        End If
        Using dialog As New SaveFileDialog()
            dialog.Filter = "G-code (*.nc)|*.nc|G-code (*.gcode)|*.gcode|Testo (*.txt)|*.txt"
            dialog.FileName = "pannello_" & (sheetBox.SelectedIndex + 1).ToString() & ".nc"
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Try
                    IO.File.WriteAllText(dialog.FileName, generated, New UTF8Encoding(False))
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' A locked or read-only file is reported instead of ending the program.
                    MessageBox.Show(ex.Message, "Salva G-code .nc", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the same points shown in the preview as semicolon-separated text, with a UTF-8 byte
    ''' order mark, unlike the G-code file.
    ''' </summary>
    Private Sub SaveCsvClick(sender As Object, e As EventArgs)
        If points.Count = 0 Then
            MessageBox.Show("Premere prima Genera percorsi.")
            Return
        End If
        Using dialog As New SaveFileDialog()
            dialog.Filter = "CSV (*.csv)|*.csv"
            dialog.FileName = "percorso_pannello_" & (sheetBox.SelectedIndex + 1).ToString() & ".csv"
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Try
                    IO.File.WriteAllText(dialog.FileName, CncGenerator.Csv(points), New UTF8Encoding(True))
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' A locked or read-only file is reported instead of ending the program.
                    MessageBox.Show(ex.Message, "Esporta coordinate CSV", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Brings the form back to the not-generated state that both save handlers check for.
    ''' </summary>
    Private Sub InvalidatePath()
        points.Clear()
        generated = ""
        preview.Clear()
        plot.Invalidate()
    End Sub

    ''' <summary>
    ''' Fits the sheet into the control with one uniform scale. For example, on an 800x600 area with
    ''' a 35 margin and a 2800x2070 sheet, scaleX is 730/2800 ≈ 0.261 and scaleY is 530/2070 ≈
    ''' 0.256, so 0.256 is used. Math.Max keeps the scale positive when the control is smaller than
    ''' twice the margin. Screen Y grows downward, so sheet Y = 0 is drawn at the top.
    ''' </summary>
    Private Sub PlotPaint(sender As Object, e As PaintEventArgs)
        Dim graphics As Graphics = e.Graphics
        graphics.Clear(Color.White)
        If points.Count = 0 Then
            graphics.DrawString("Genera i percorsi per visualizzare l'anteprima XY", Font, Brushes.DimGray, 20.0F, 20.0F)
            Return
        End If
        Dim margin As Single = 35.0F
        Dim scaleX As Single = CSng((plot.ClientSize.Width - 2.0F * margin) / source.SheetWidth)
        Dim scaleY As Single = CSng((plot.ClientSize.Height - 2.0F * margin) / source.SheetHeight)
        Dim scale As Single = Math.Max(0.00001F, Math.Min(scaleX, scaleY))
        Using sheetPen As New Pen(Color.Gray, 2.0F), pathPen As New Pen(Color.DarkBlue, 1.7F)
            graphics.DrawRectangle(sheetPen, margin, margin, CSng(source.SheetWidth) * scale, CSng(source.SheetHeight) * scale)
            Dim previous As CncPoint = Nothing
            For Each point As CncPoint In points
                ' Draws a segment only when both ends are below safe Z, so the rapid moves and the
                ' plunges and retracts between rectangles are left out and only the cut outlines
                ' show.
                If previous IsNot Nothing AndAlso
                   Math.Abs(point.Z - options.SafeZ) > 0.000001 AndAlso
                   Math.Abs(previous.Z - options.SafeZ) > 0.000001 Then
                    graphics.DrawLine(pathPen, margin + CSng(previous.X) * scale, margin + CSng(previous.Y) * scale,
                                      margin + CSng(point.X) * scale, margin + CSng(point.Y) * scale)
                End If
                previous = point
            Next
        End Using
    End Sub
End Class

''' <summary>Parametri macchina per generazione percorso e G-code.</summary>
Public Class CncOptions
    ''' <summary>
    ''' Distances are in mm and feeds in mm/min. FinalDepth is measured downward from SurfaceZ, and
    ''' Validate requires SafeZ above SurfaceZ.
    ''' </summary>
    Public Property ToolDiameter As Double = 3.0
    Public Property SafeZ As Double = 8.0
    Public Property SurfaceZ As Double = 0.0
    Public Property FinalDepth As Double = 3.0
    Public Property StepDown As Double = 1.0
    Public Property FeedXY As Double = 600.0
    Public Property FeedZ As Double = 180.0
    Public Property SpindleRPM As Integer = 12000
End Class

''' <summary>Punto alla quota costante della punta dell'utensile.</summary>
Public Class CncPoint
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Sub New(xValue As Double, yValue As Double, zValue As Double)
        X = xValue
        Y = yValue
        Z = zValue
    End Sub
End Class

''' <summary>Genera percorsi esterni rettangolari e G-code RS-274 per centri di foratura/fresatura a 3 assi.</summary>
Public NotInheritable Class CncGenerator
    ''' <summary>
    ''' The private constructor stops instances from being created, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Formats with at most three decimals and an invariant dot separator, whatever the culture of
    ''' the machine, so 12.3456 becomes "12.346" and 5.0 becomes "5".
    ''' </summary>
    Private Shared Function N(v As Double) As String
        Return v.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rejects non-positive values and a safe Z that is not above the surface. It also caps the
    ''' pass count: depth 3 with a 0.001 step gives 3000 passes, which is rejected.
    ''' </summary>
    Public Shared Sub Validate(o As CncOptions)
        If o.ToolDiameter <= 0 OrElse o.SafeZ <= o.SurfaceZ OrElse o.FinalDepth <= 0 OrElse o.StepDown <= 0 OrElse
           o.FeedXY <= 0 OrElse o.FeedZ <= 0 OrElse o.SpindleRPM <= 0 Then
            Throw New ArgumentException("Parametri CNC non validi. Z sicurezza deve superare Z superficie; diametro, profondità, passata, avanzamenti e RPM devono essere positivi.")
        End If
        If o.FinalDepth / o.StepDown > 1000 Then Throw New ArgumentException("Troppe passate: aumentare la profondità per passata.")
    End Sub

    Public Shared Function FromSheet(sheet As SheetResult, sheetW As Double, sheetH As Double, o As CncOptions) As List(Of CncPoint)
        Validate(o)
        If sheet Is Nothing OrElse sheet.Placements.Count = 0 Then Throw New ArgumentException("Pannello senza pezzi.")
        If o.ToolDiameter > 0 Then
            If sheetW <= 0 OrElse sheetH <= 0 Then Throw New ArgumentException("Dimensioni pannello non valide.")
        End If
        ' Each rectangle is offset outward by the tool radius, so the cutter's edge follows the
        ' piece outline.
        Dim radius As Double = o.ToolDiameter / 2.0
        Dim result As New List(Of CncPoint)()
        For Each piece In sheet.Placements
            Dim x0 As Double = piece.X - radius
            Dim y0 As Double = piece.Y - radius
            Dim x1 As Double = piece.X + piece.Width + radius
            Dim y1 As Double = piece.Y + piece.Height + radius
            ' The offset rectangle must stay inside the sheet, within a 0.000001 tolerance.
            If x0 < -0.000001 OrElse y0 < -0.000001 OrElse x1 > sheetW + 0.000001 OrElse y1 > sheetH + 0.000001 Then
                Throw New ArgumentException("Il pezzo '" & piece.Code & "' è troppo vicino al bordo per una fresa di diametro " &
                    N(o.ToolDiameter) & " mm. Aumentare il margine esterno e ricalcolare.")
            End If
            ' Checks each pair of pieces in both directions, so the cost is quadratic in the piece
            ' count. The test asks whether this piece's offset path enters the other piece's
            ' outline grown by the radius, which means the gap between them is less than the
            ' diameter. With a 3.2 tool and a gap of 3, x1 reaches 1.6 past the edge while the
            ' other piece's limit sits at 1.4, so it throws. With a 3.0 tool both values equal 1.5
            ' and the test passes.
            For Each other In sheet.Placements
                If Object.ReferenceEquals(piece, other) Then Continue For
                If x0 < other.X + other.Width + radius - 0.000001 AndAlso x1 > other.X - radius + 0.000001 AndAlso
                   y0 < other.Y + other.Height + radius - 0.000001 AndAlso y1 > other.Y - radius + 0.000001 Then
                    Throw New ArgumentException("Spazio insufficiente fra pezzi per la compensazione utensile. " &
                        "Impostare in BinPacking uno spessore di taglio almeno pari al diametro fresa e ricalcolare.")
                End If
            Next
            ' Steps down by StepDown and clamps the last pass to FinalDepth. Depth 3 with step 1.2
            ' cuts at 1.2, 2.4 and 3.0. The 0.0000001 slack stops an extra pass caused by
            ' rounding.
            Dim depth As Double = 0.0
            While depth < o.FinalDepth - 0.0000001
                depth = Math.Min(o.FinalDepth, depth + o.StepDown)
                Dim z As Double = o.SurfaceZ - depth
                ' Each pass starts and ends at safe Z over the same corner, and between those
                ' visits the corners in the order x0y0, x1y0, x1y1, x0y1 and back to x0y0.
                result.Add(New CncPoint(x0, y0, o.SafeZ))
                result.Add(New CncPoint(x0, y0, z))
                result.Add(New CncPoint(x1, y0, z))
                result.Add(New CncPoint(x1, y1, z))
                result.Add(New CncPoint(x0, y1, z))
                result.Add(New CncPoint(x0, y0, z))
                result.Add(New CncPoint(x0, y0, o.SafeZ))
            End While
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a program for millimetres (G21), absolute coordinates (G90), the XY plane (G17) and
    ''' feed per minute (G94). Parentheses are removed from the title because parentheses delimit
    ''' G-code comments.
    ''' </summary>
    Public Shared Function Generate(points As List(Of CncPoint), o As CncOptions, title As String) As String
        Validate(o)
        If points Is Nothing OrElse points.Count = 0 Then Throw New ArgumentException("Percorso vuoto.")
        If points.Any(Function(p) Double.IsNaN(p.X) OrElse Double.IsInfinity(p.X) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.Y) OrElse Double.IsNaN(p.Z) OrElse Double.IsInfinity(p.Z)) Then
            Throw New ArgumentException("Coordinate non finite.")
        End If
        Dim g As New StringBuilder()
        g.AppendLine("(BINPACKING CNC - " & title.Replace("(", "").Replace(")", "") & ")")
        g.AppendLine("(VERIFICARE ORIGINE, STAFFAGGI, UTENSILE E SIMULARE PRIMA DI ESEGUIRE)")
        g.AppendLine("G21")
        g.AppendLine("G90")
        g.AppendLine("G17")
        g.AppendLine("G94")
        g.AppendLine("G0 Z" & N(o.SafeZ))
        g.AppendLine("M3 S" & o.SpindleRPM.ToString(Globalization.CultureInfo.InvariantCulture))
        ' z holds the previous point's height and starts at safe Z, matching the G0 above.
        Dim z As Double = o.SafeZ
        For Each p In points
            ' On one pass this gives: the first point becomes a rapid XY move, the second a Z-only
            ' plunge at FeedZ, the next four G1 moves at FeedXY, and the last a G0 retract
            ' followed by a rapid move to the same XY. The plunge omits XY, relying on the
            ' previous point having the same XY, which FromSheet provides.
            If Math.Abs(p.Z - o.SafeZ) < 0.0000001 Then
                If Math.Abs(z - o.SafeZ) > 0.0000001 Then g.AppendLine("G0 Z" & N(o.SafeZ))
                g.AppendLine("G0 X" & N(p.X) & " Y" & N(p.Y))
            ElseIf Math.Abs(z - o.SafeZ) < 0.0000001 Then
                g.AppendLine("G1 Z" & N(p.Z) & " F" & N(o.FeedZ))
            Else
                g.AppendLine("G1 X" & N(p.X) & " Y" & N(p.Y) & " Z" & N(p.Z) & " F" & N(o.FeedXY))
            End If
            z = p.Z
        Next
        ' Retracts to safe Z, stops the spindle (M5) and ends the program (M2).
        g.AppendLine("G0 Z" & N(o.SafeZ))
        g.AppendLine("M5")
        g.AppendLine("M2")
        Return g.ToString()
    End Function

    ''' <summary>
    ''' Writes an X;Y;Z header line and then one line per point, with semicolons between values and
    ''' invariant dot decimals from N.
    ''' </summary>
    Public Shared Function Csv(points As List(Of CncPoint)) As String
        Dim s As New StringBuilder("X;Y;Z" & Environment.NewLine)
        For Each p In points
            s.AppendLine(N(p.X) & ";" & N(p.Y) & ";" & N(p.Z))
        Next
        Return s.ToString()
    End Function
End Class
