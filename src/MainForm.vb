' Builds the window for planning 2D panel cuts, with a settings table and piece grid on the left,
' a sheet preview on the right, and a toolbar whose handlers all work from the last optimization.
' OptimizeClick reads the grid into Piece objects and passes them, with panel size, kerf and
' margin, to Optimizer.Run. It stores the outcome in the result field, which every other handler
' reads. CSV export, the CNC dialog and printing each stop with a message while result is Nothing,
' so Ottimizza must succeed first. DrawSheet does the drawing for both the on-screen preview and
' the print preview, and printSheet tracks which sheet the next printed page shows.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Holds the last successful optimization. It is Nothing before the first run, after Cancella
    ''' and after any failed run, and that is what the drawing, export, CNC and print handlers test.
    ''' </summary>
    Private result As OptimizationResult
    ''' <summary>
    ''' Zero-based index of the sheet the next PrintPage call draws; it is reset to 0 before each
    ''' preview and after the last page.
    ''' </summary>
    Private printSheet As Integer

    Public Sub New()
        Text = "BinPacking - Ottimizzazione taglio pannelli 2D"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(850, 550)
        StartPosition = FormStartPosition.CenterScreen
        AutoScaleMode = AutoScaleMode.Dpi
        Font = New Font("Segoe UI", 9.0F)

        Dim tools As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 54, .WrapContents = False}
        tools.AutoScroll = True
        tools.Padding = New Padding(8, 4, 8, 4)
        AddButton(tools, "Ottimizza", AddressOf OptimizeClick)
        AddButton(tools, "Esempio", AddressOf ExampleClick)
        AddButton(tools, "Esporta CSV", AddressOf ExportClick)
        AddButton(tools, "CNC / G-code", AddressOf CncClick)
        AddButton(tools, "Stampa", AddressOf PrintClick)
        AddButton(tools, "Cancella", AddressOf ClearClick)

        ' Docking is laid out from the back of the z-order, so adding split before tools lets the
        ' top-docked toolbar take its strip first and leaves the rest of the form to the
        ' fill-docked split.
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1, .Orientation = Orientation.Vertical}
        Controls.Add(split)
        Controls.Add(tools)
        ' The splitter is placed once the form has its real size, giving the left pane a third of
        ' the width, clamped to 100–440 px and to what Panel2MinSize leaves; for example, 1900 px
        ' available gives 440, and 600 gives 200.
        AddHandler Shown, Sub()
                              Dim available = split.ClientSize.Width - split.SplitterWidth
                              If available > 100 Then
                                  Dim desired = Math.Min(440, Math.Max(100, available \ 3))
                                  split.SplitterDistance = Math.Min(desired, available - split.Panel2MinSize)
                              End If
                          End Sub

        ' Three rows: 240 px for the settings, the grid takes all remaining height, and 100 px for
        ' the summary text.
        Dim leftLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(10)}
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 240))
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
        split.Panel1.Controls.Add(leftLayout)

        ' Rows 0–4 hold the five numeric settings, row 5 the CNC check box and row 6 the caption
        ' over the grid.
        Dim settings As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 7}
        settings.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57.0F))
        settings.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43.0F))
        AddSetting(settings, "Larghezza pannello (mm)", widthBox, 0, 2000)
        AddSetting(settings, "Altezza pannello (mm)", heightBox, 1, 1000)
        AddSetting(settings, "Spessore taglio (mm)", kerfBox, 2, 3)
        AddSetting(settings, "Margine esterno (mm)", marginBox, 3, 0)
        AddSetting(settings, "Diametro fresa CNC (mm)", toolBox, 4, 3)
        ' Raised after AddSetting has set the minimum to 0, so the tool diameter can't be zero;
        ' 0.01 is also the smallest step at two decimal places.
        toolBox.Minimum = 0.01D
        cncMode.Text = "Ottimizzazione compatibile CNC"
        cncMode.Checked = True
        cncMode.AutoSize = True
        cncMode.Dock = DockStyle.Fill
        settings.Controls.Add(cncMode, 0, 5)
        settings.SetColumnSpan(cncMode, 2)
        settings.Controls.Add(New Label() With {.Text = "Sottopannelli da tagliare", .Dock = DockStyle.Fill, .Font = New Font(Font, FontStyle.Bold), .TextAlign = ContentAlignment.BottomLeft}, 0, 6)
        leftLayout.Controls.Add(settings, 0, 0)

        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = True
        grid.AllowUserToDeleteRows = True
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowHeadersVisible = False
        grid.Columns.Add("code", "Codice")
        grid.Columns.Add("w", "Larghezza")
        grid.Columns.Add("h", "Altezza")
        grid.Columns.Add("qty", "Quantità")
        leftLayout.Controls.Add(grid, 0, 1)

        summary.Dock = DockStyle.Fill
        summary.AutoSize = False
        summary.Text = "Inserisci i pezzi e premi Ottimizza." & Environment.NewLine & "Il calcolo consente la rotazione di 90°."
        leftLayout.Controls.Add(summary, 0, 2)

        Dim rightLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Padding = New Padding(8)}
        rightLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        rightLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        split.Panel2.Controls.Add(rightLayout)

        Dim selectorPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        selectorPanel.Controls.Add(New Label() With {.Text = "Visualizza pannello:", .AutoSize = True, .Margin = New Padding(5, 10, 8, 0)})
        sheetSelector.Width = 180
        sheetSelector.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler sheetSelector.SelectedIndexChanged, Sub() drawing.Invalidate()
        selectorPanel.Controls.Add(sheetSelector)
        rightLayout.Controls.Add(selectorPanel, 0, 0)

        drawing.Dock = DockStyle.Fill
        drawing.BackColor = Color.WhiteSmoke
        AddHandler drawing.Paint, AddressOf DrawPanel
        AddHandler drawing.Resize, Sub() drawing.Invalidate()
        rightLayout.Controls.Add(drawing, 0, 1)

        AddHandler printer.PrintPage, AddressOf PrintPage
        ' Loads the sample rows at startup without optimizing, so the preview shows its prompt
        ' until Ottimizza is pressed.
        ExampleClick(Nothing, EventArgs.Empty)
    End Sub

    Private Sub AddSetting(ByVal t As TableLayoutPanel, ByVal caption As String, ByVal control As NumericUpDown, ByVal row As Integer, ByVal initial As Decimal)
        t.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, row)
        ' Rows 0 and 1 (panel width and height) get one decimal place, and kerf, margin and tool
        ' diameter get two.
        control.DecimalPlaces = If(row >= 2, 2, 1)
        control.Maximum = 1000000
        control.Minimum = 0
        ' Maximum and Minimum are set before Value, so the initial value always falls inside the
        ' allowed range.
        control.Value = initial
        control.Dock = DockStyle.Fill
        t.Controls.Add(control, 1, row)
    End Sub

    Private Sub AddButton(ByVal panel As FlowLayoutPanel, ByVal caption As String, ByVal handler As EventHandler)
        Dim b As New Button()
        b.Text = caption
        b.AutoSize = True
        b.MinimumSize = New Size(105, 36)
        b.Height = 36
        b.Margin = New Padding(3, 3, 3, 3)
        AddHandler b.Click, handler
        panel.Controls.Add(b)
    End Sub

    ''' <summary>
    ''' Replaces the grid contents only; any earlier result and its preview stay until the next
    ''' optimization.
    ''' </summary>
    Private Sub ExampleClick(ByVal sender As Object, ByVal e As EventArgs)
        grid.Rows.Clear()
        grid.Rows.Add("A", "600", "400", "2")
        grid.Rows.Add("B", "500", "300", "3")
        grid.Rows.Add("C", "300", "200", "4")
    End Sub

    Private Sub ClearClick(ByVal sender As Object, ByVal e As EventArgs)
        grid.Rows.Clear()
        result = Nothing
        sheetSelector.Items.Clear()
        summary.Text = "Nessun calcolo eseguito."
        drawing.Invalidate()
    End Sub

    ''' <summary>
    ''' Tries the current culture first and falls back to the invariant one. Under an Italian
    ''' culture "12,5" parses directly, while "12.5" fails there, because Float style does not allow
    ''' group separators, and then parses as 12.5 invariantly. Blank text skips the first attempt
    ''' and fails the second, so it raises the error.
    ''' </summary>
    Private Function ParseNumber(ByVal value As Object, ByVal label As String) As Double
        Dim text = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
        Dim parsed As Double
        If String.IsNullOrWhiteSpace(text) OrElse Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, parsed) Then
            If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then
                Throw New ArgumentException("Valore numerico non valido: " & label)
            End If
        End If
        ' Float style accepts words such as "NaN" or "Infinity", so those are rejected explicitly.
        If Double.IsNaN(parsed) OrElse Double.IsInfinity(parsed) Then Throw New ArgumentException("Valore non valido: " & label)
        Return parsed
    End Function

    Private Sub OptimizeClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Commits a cell still being edited; without this, the value just typed would not be
            ' read.
            grid.EndEdit()
            Dim pieces As New List(Of Piece)()
            For Each row As DataGridViewRow In grid.Rows
                ' Skips the empty placeholder row the grid keeps for adding entries.
                If row.IsNewRow Then Continue For
                ' Reads the four cells as strings; empty cells come back as empty strings, so the
                ' blank-row test below catches them.
                Dim values = Enumerable.Range(0, 4).Select(Function(i) Convert.ToString(row.Cells(i).Value)).ToArray()
                If values.All(Function(s) String.IsNullOrWhiteSpace(s)) Then Continue For
                Dim q As Integer
                ' Quantity must be a positive whole number in the current culture; error messages
                ' use 1-based row numbers.
                If Not Integer.TryParse(values(3), q) OrElse q <= 0 Then Throw New ArgumentException("Quantità non valida alla riga " & (row.Index + 1).ToString())
                ' A blank code is replaced by "P" plus the 1-based row number, so the row at index
                ' 4 becomes "P5".
                pieces.Add(New Piece With {
                    .Code = If(String.IsNullOrWhiteSpace(values(0)), "P" & (row.Index + 1).ToString(), values(0)),
                    .Width = ParseNumber(values(1), "larghezza riga " & (row.Index + 1)),
                    .Height = ParseNumber(values(2), "altezza riga " & (row.Index + 1)),
                    .Quantity = q})
            Next

            ' In CNC mode the margin is raised to at least half the tool diameter and the kerf to
            ' the full diameter, written back to the boxes. A 6 mm tool with margin 0 and kerf 3
            ' becomes margin 3 and kerf 6.
            If cncMode.Checked Then
                Dim tool = toolBox.Value
                If marginBox.Value < tool / 2D Then marginBox.Value = tool / 2D
                If kerfBox.Value < tool Then kerfBox.Value = tool
            End If
            ' Any exception from Optimizer.Run or the parsing above ends in the Catch block below,
            ' leaving result as Nothing.
            result = Optimizer.Run(pieces, Convert.ToDouble(widthBox.Value), Convert.ToDouble(heightBox.Value), Convert.ToDouble(kerfBox.Value), Convert.ToDouble(marginBox.Value))
            sheetSelector.Items.Clear()
            For i = 1 To result.Sheets.Count
                sheetSelector.Items.Add("Pannello " & i)
            Next
            ' Selecting the first sheet raises SelectedIndexChanged, which repaints the preview.
            sheetSelector.SelectedIndex = 0
            summary.Text = String.Format(Globalization.CultureInfo.CurrentCulture, "Pannelli necessari: {0}{4}Pezzi: {1}{4}Resa: {2:N2}%{4}Sfrido totale: {3:N0} mm²", result.Sheets.Count, result.Sheets.Sum(Function(s) s.Placements.Count), result.YieldPercent, result.WasteArea, Environment.NewLine)
            drawing.Invalidate()
        Catch ex As Exception
            ' Old entries can stay in sheetSelector, but DrawPanel tests result first, so the
            ' preview falls back to its prompt.
            result = Nothing
            MessageBox.Show(ex.Message, "Controllare i dati", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' A deterministic hash gives the same code the same colour on every sheet and repaint. For
    ''' each character, h becomes h*31 xor the character code, masked to a non-negative 31 bits. The
    ''' channels stay within 95–214, 110–219 and 115–224, so the black labels stay readable. For
    ''' "A", h = 527 xor 65 = 590, giving RGB (205, 144, 120).
    ''' </summary>
    Private Function PieceColor(ByVal code As String) As Color
        Dim h As Integer = 17
        For Each c In code
            h = CInt(((CLng(h) * 31) Xor AscW(c)) And &H7FFFFFFF)
        Next
        Return Color.FromArgb(95 + h Mod 120, 110 + (h \ 17) Mod 110, 115 + (h \ 113) Mod 110)
    End Function

    ''' <summary>
    ''' Fits the sheet into the bounds, less 60 px on each side, with one uniform scale and centres
    ''' it. Bounds of 1000×600 and a 2000×1000 sheet give available 880×480, a scale of min(0.44,
    ''' 0.48) = 0.44, a 880×440 board and an origin of (60, 80).
    ''' </summary>
    Private Sub DrawSheet(ByVal g As Graphics, ByVal bounds As RectangleF, ByVal index As Integer)
        If result Is Nothing OrElse index < 0 OrElse index >= result.Sheets.Count Then Return
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(Color.White)
        Dim margin = 60.0F
        ' Clamping to 1 keeps the scale positive when the bounds are smaller than the margins.
        Dim availableWidth = Math.Max(1.0F, bounds.Width - 2 * margin)
        Dim availableHeight = Math.Max(1.0F, bounds.Height - 2 * margin)
        Dim scale As Single = Math.Min(Convert.ToSingle(availableWidth / result.SheetWidth), Convert.ToSingle(availableHeight / result.SheetHeight))
        Dim x0 = bounds.X + (bounds.Width - CSng(result.SheetWidth) * scale) / 2.0F
        Dim y0 = bounds.Y + (bounds.Height - CSng(result.SheetHeight) * scale) / 2.0F
        Dim board As New RectangleF(x0, y0, CSng(result.SheetWidth) * scale, CSng(result.SheetHeight) * scale)
        Using sheet As New SolidBrush(Color.FromArgb(239, 239, 239)), outline As New Pen(Color.Black, 2.0F)
            g.FillRectangle(sheet, board)
            g.DrawRectangle(outline, board.X, board.Y, board.Width, board.Height)
        End Using

        Using font As New Font("Segoe UI", 9.0F, FontStyle.Bold), sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            For Each item In result.Sheets(index).Placements
                ' Placement coordinates are millimetres from the sheet's top-left corner, mapped
                ' by the same scale and origin as the board.
                Dim r As New RectangleF(x0 + CSng(item.X) * scale, y0 + CSng(item.Y) * scale, CSng(item.Width) * scale, CSng(item.Height) * scale)
                Using brush As New SolidBrush(PieceColor(item.Code)), pen As New Pen(Color.FromArgb(55, 55, 55), 1.0F)
                    g.FillRectangle(brush, r)
                    g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
                End Using
                ' Labels are drawn only on pieces wider than 65 px and taller than 38 px; the ↻
                ' mark flags a rotated piece.
                If r.Width > 65.0F AndAlso r.Height > 38.0F Then
                    Dim text = item.Code & Environment.NewLine & item.Width.ToString("0.#") & " × " & item.Height.ToString("0.#") & If(item.Rotated, " ↻", "")
                    g.DrawString(text, font, Brushes.Black, r, sf)
                End If
            Next
        End Using

        Using ruler As New Font("Segoe UI", 10.0F, FontStyle.Bold)
            g.DrawString(result.SheetWidth.ToString("0.#") & " mm", ruler, Brushes.Black, x0 + board.Width / 2.0F - 35.0F, y0 - 28.0F)
            ' Moves the origin to the left of the board at mid-height and turns it -90°, so the
            ' height label reads bottom to top.
            g.TranslateTransform(x0 - 30.0F, y0 + board.Height / 2.0F)
            g.RotateTransform(-90.0F)
            g.DrawString(result.SheetHeight.ToString("0.#") & " mm", ruler, Brushes.Black, -38.0F, -10.0F)
            ' Clears the rotation so the footer, and anything drawn later on the same Graphics, is
            ' not turned.
            g.ResetTransform()
            g.DrawString("Pannello " & (index + 1) & " / " & result.Sheets.Count & "  |  Pezzi: " & result.Sheets(index).Placements.Count, ruler, Brushes.Black, bounds.Left + 8.0F, bounds.Bottom - 27.0F)
        End Using
    End Sub

    Private Sub DrawPanel(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' With no result or no selected sheet, only a prompt is painted.
        If result Is Nothing OrElse sheetSelector.SelectedIndex < 0 Then
            e.Graphics.Clear(Color.White)
            e.Graphics.DrawString("Premi Ottimizza per visualizzare il piano di taglio", Font, Brushes.DimGray, 20.0F, 20.0F)
            Return
        End If
        DrawSheet(e.Graphics, drawing.ClientRectangle, sheetSelector.SelectedIndex)
    End Sub

    Private Sub CncClick(ByVal sender As Object, ByVal e As EventArgs)
        If result Is Nothing Then
            MessageBox.Show("Eseguire prima l’ottimizzazione dei pannelli.")
            Return
        End If
        Dim tool = toolBox.Value
        ' The plan must reserve at least half the tool diameter as margin and the full diameter as
        ' kerf. The 0.000001 tolerance absorbs rounding from the Decimal-to-Double conversion.
        If result.Margin + 0.000001 < Convert.ToDouble(tool / 2D) OrElse result.Kerf + 0.000001 < Convert.ToDouble(tool) Then
            cncMode.Checked = True
            MessageBox.Show("Il piano attuale non riserva spazio sufficiente per la fresa. Verrà ricalcolato automaticamente con margine e distanza CNC.", "Adeguamento CNC", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Rerunning in CNC mode raises margin and kerf to match the tool. The check is
            ' repeated because the rerun can fail and leave result as Nothing.
            OptimizeClick(sender, e)
            If result Is Nothing OrElse result.Margin + 0.000001 < Convert.ToDouble(tool / 2D) OrElse result.Kerf + 0.000001 < Convert.ToDouble(tool) Then Return
        End If
        ' The dialog gets the current result and tool diameter and is disposed once it closes.
        Using form As New CncForm(result, Convert.ToDouble(tool))
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ExportClick(ByVal sender As Object, ByVal e As EventArgs)
        If result Is Nothing Then
            MessageBox.Show("Eseguire prima l'ottimizzazione.")
            Return
        End If
        ' Sheet numbers are 1-based and fields are separated by semicolons, so a semicolon inside
        ' a code is replaced by an underscore to keep the columns intact.
        Using dialog As New SaveFileDialog() With {.Filter = "File CSV (*.csv)|*.csv", .FileName = "piano_taglio.csv"}
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            Try
                ' False overwrites an existing file, and UTF8Encoding(True) writes a byte order
                ' mark ahead of the text.
                Using w As New StreamWriter(dialog.FileName, False, New UTF8Encoding(True))
                    w.WriteLine("Pannello;Codice;X_mm;Y_mm;Larghezza_mm;Altezza_mm;Ruotato")
                    For i = 0 To result.Sheets.Count - 1
                        For Each placed In result.Sheets(i).Placements
                            w.WriteLine(String.Join(";", {
                                (i + 1).ToString(),
                                placed.Code.Replace(";", "_"),
                                placed.X.ToString(Globalization.CultureInfo.InvariantCulture),
                                placed.Y.ToString(Globalization.CultureInfo.InvariantCulture),
                                placed.Width.ToString(Globalization.CultureInfo.InvariantCulture),
                                placed.Height.ToString(Globalization.CultureInfo.InvariantCulture),
                                If(placed.Rotated, "SI", "NO")}))
                        Next
                    Next
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' A locked or read-only file is reported instead of ending the program.
                MessageBox.Show(ex.Message, "Esporta CSV", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub PrintClick(ByVal sender As Object, ByVal e As EventArgs)
        If result Is Nothing Then
            MessageBox.Show("Eseguire prima l'ottimizzazione.")
            Return
        End If
        ' Starts the preview at the first sheet even if an earlier print run stopped partway.
        printSheet = 0
        printer.DefaultPageSettings.Landscape = True
        Using preview As New PrintPreviewDialog() With {.Document = printer, .Width = 1050, .Height = 750}
            preview.ShowDialog(Me)
        End Using
    End Sub

    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        ' Draws one sheet per page inside the printer margins. With three sheets the pages show
        ' indexes 0, 1 and 2; after the third, printSheet is 3, HasMorePages is False and the
        ' index goes back to 0 for the next print from the preview.
        DrawSheet(e.Graphics, e.MarginBounds, printSheet)
        printSheet += 1
        e.HasMorePages = printSheet < result.Sheets.Count
        If Not e.HasMorePages Then printSheet = 0
    End Sub
End Class
