''' <summary>
''' Checks the CNC window and the G-code generator. The window tests build a CncForm from an
''' optimized example plan and drive it as a user would: they press buttons, switch sheets and
''' answer save dialogs through the Ui helpers, then read the one multiline preview box. The
''' generator tests call CncGenerator directly on a one-piece sheet and trace the tool offset, the
''' depth passes, the refusal messages, the G-code lines and the CSV text.
''' </summary>
Public Class CncFormTests
    Private Shared Function Preview(form As CncForm) As String
        ' The preview is the window's only multiline TextBox, so Single also fails if a second one
        ' appears.
        Return Find(Of TextBox)(form, Function(t) t.Multiline).Single().Text
    End Function

    <Fact>
    Public Sub GeneraPercorsi_WritesTheGcodeIntoThePreview()
        Using form As New CncForm(Optimizer.Run(ExamplePieces(), 2000, 1000, 3, 1.5), 3)
            form.Show()
            ' Pannello, the eight parameters, the warning and the three buttons, one row each.
            Dim layout = Find(Of TableLayoutPanel)(form, Function(t) t.ColumnCount = 2).Single()
            Assert.Equal(Enumerable.Range(0, 13), layout.Controls.Cast(Of Control)().Where(Function(c) layout.GetColumn(c) = 0).Select(Function(c) layout.GetRow(c)))
            ' Pins the splitter position, so a layout change shows up here.
            Assert.Equal(365, Find(Of SplitContainer)(form).Single().SplitterDistance)
            Press(form, "Genera percorsi")
            ' Empty entries are dropped, so the indices below count only lines that have text.
            Dim lines = Preview(form).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("(BINPACKING CNC - Pannello 1)", lines(0))
            Assert.Equal("G21", lines(2))
            ' M5 and M2 are the standard spindle-stop and program-end words, so the program must
            ' close with them.
            Assert.Equal({"M5", "M2"}, lines.Skip(lines.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAnotherSheet_DiscardsThePath()
        Dim pieces = ExamplePieces()
        ' Ten A pieces make the plan spill onto a second sheet, so the combo box has an index 1 to
        ' choose.
        pieces(0).Quantity = 10
        Using form As New CncForm(Optimizer.Run(pieces, 2000, 1000, 3, 1.5), 3)
            form.Show()
            Press(form, "Genera percorsi")
            Assert.NotEmpty(Preview(form))
            ' Switching sheets must clear the preview, so an old path is never shown or saved for
            ' another sheet.
            Find(Of ComboBox)(form).Single().SelectedIndex = 1
            Assert.Empty(Preview(form))
        End Using
    End Sub

    <Fact>
    Public Sub Salva_WritesGcodeAndCsvAndReportsALockedFile()
        Dim path = IO.Path.GetTempFileName()
        Using form As New CncForm(Optimizer.Run(ExamplePieces(), 2000, 1000, 3, 1.5), 3)
            form.Show()
            Press(form, "Genera percorsi")
            ' FileShare.None holds the temp file open, so both saves below fail; each failure must
            ' raise a message box captioned like its button.
            Using locked As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                Assert.Contains("Salva G-code .nc", SaveAs(form, "Salva G-code .nc", path))
                Assert.Contains("Esporta coordinate CSV", SaveAs(form, "Esporta coordinate CSV", path))
            End Using
            SaveAs(form, "Salva G-code .nc", path)
            ' Once the lock is released, the saved file must match the preview text exactly.
            Assert.Equal(Preview(form), IO.File.ReadAllText(path))
            SaveAs(form, "Esporta coordinate CSV", path)
            Assert.StartsWith("X;Y;Z", IO.File.ReadAllText(path))
        End Using
        IO.File.Delete(path)
    End Sub
End Class

Public Class CncGeneratorTests
    Private Shared Function Sheet(ParamArray pieces As Placement()) As SheetResult
        Return New SheetResult With {.Placements = pieces.ToList()}
    End Function

    ''' <summary>
    ''' Shared by the generator tests: a 100 by 50 piece at 10,10, so its edges lie at 10 and 110
    ''' across and 10 and 60 down.
    ''' </summary>
    Private Shared ReadOnly Piece As New Placement With {.Code = "A", .X = 10, .Y = 10, .Width = 100, .Height = 50}

    <Fact>
    Public Sub FromSheet_OffsetsByTheRadiusAndClipsTheLastPassToTheDepth()
        ' The passes are 1.3 deep, so a 3 mm depth needs three of them, and the third stops at the
        ' depth instead of 3.9.
        Dim points = CncGenerator.FromSheet(Sheet(Piece), 200, 100, New CncOptions With {.FinalDepth = 3, .StepDown = 1.3})
        Assert.Equal(21, points.Count)
        ' The start is offset 1.5 outside the corner, 10 - 1.5 = 8.5, and sits at height 8 above
        ' the work.
        Assert.Equal({8.5, 8.5, 8.0}, {points(0).X, points(0).Y, points(0).Z})
        ' The opposite corner is 110 + 1.5 = 111.5 and 60 + 1.5 = 61.5.
        Assert.Equal({111.5, 61.5}, {points(3).X, points(3).Y})
        ' Rounding hides binary error such as 2 × 1.3 giving 2.6000000000000001, so Distinct
        ' yields exactly the three pass depths.
        Assert.Equal({-1.3, -2.6, -3.0}, points.Where(Function(p) p.Z < 0).Select(Function(p) Math.Round(p.Z, 6)).Distinct())
    End Sub

    <Fact>
    Public Sub FromSheet_RefusesPathsOutsideTheSheetCrossingOrMissing()
        Dim o As New CncOptions()
        ' With the default options the offset path reaches 111.5, as the Generate test's X8.5
        ' start shows, which passes the 111 mm sheet edge.
        Assert.Contains("troppo vicino al bordo", Message(Sub() CncGenerator.FromSheet(Sheet(Piece), 111, 100, o)))
        Dim neighbour As New Placement With {.Code = "B", .X = 112, .Y = 10, .Width = 50, .Height = 50}
        ' A gap of only 2 mm lets the two offset paths cross, since 110 + 1.5 is beyond 112 - 1.5.
        Assert.StartsWith("Spazio insufficiente fra pezzi", Message(Sub() CncGenerator.FromSheet(Sheet(Piece, neighbour), 200, 100, o)))
        Assert.Equal("Pannello senza pezzi.", Message(Sub() CncGenerator.FromSheet(Sheet(), 200, 100, o)))
    End Sub

    <Fact>
    Public Sub Validate_RefusesBadParametersAndTooManyPasses()
        Assert.StartsWith("Parametri CNC non validi", Message(Sub() CncGenerator.Validate(New CncOptions With {.SafeZ = 0})))
        Assert.StartsWith("Parametri CNC non validi", Message(Sub() CncGenerator.Validate(New CncOptions With {.FeedXY = 0})))
        ' 100 / 0.05 gives 2000 passes, which the generator refuses as too many.
        Assert.StartsWith("Troppe passate", Message(Sub() CncGenerator.Validate(New CncOptions With {.FinalDepth = 100, .StepDown = 0.05})))
    End Sub

    <Fact>
    Public Sub Generate_WritesRapidPlungeAndFeedMovesAndRefusesNonFiniteOnes()
        Dim o As New CncOptions()
        ' The sheet name goes into the header comment, and the test expects its parentheses
        ' dropped, since G-code comments are themselves enclosed in parentheses.
        Dim lines = CncGenerator.Generate(CncGenerator.FromSheet(Sheet(Piece), 200, 100, o), o, "Pannello (1)").Split({Environment.NewLine}, StringSplitOptions.None)
        Assert.Equal("(BINPACKING CNC - Pannello 1)", lines(0))
        ' After eight header lines come the rapid move to the offset start, the plunge to the
        ' first pass at the plunge feed, and the first cut along X at the cutting feed.
        Assert.Equal({"G0 X8.5 Y8.5", "G1 Z-1 F180", "G1 X111.5 Y8.5 Z-1 F600"}, lines.Skip(8).Take(3))
        Dim broken As New List(Of CncPoint) From {New CncPoint(Double.NaN, 0, 8)}
        Assert.Equal("Coordinate non finite.", Message(Sub() CncGenerator.Generate(broken, o, "x")))
    End Sub

    <Fact>
    Public Sub Csv_WritesXYZWithPointDecimals()
        Dim text = CncGenerator.Csv(New List(Of CncPoint) From {New CncPoint(1.5, 2, -3.25)})
        ' Fields use semicolons and decimals always use a point, whatever the culture.
        Assert.Equal("X;Y;Z" & Environment.NewLine & "1.5;2;-3.25" & Environment.NewLine, text)
    End Sub
End Class
