<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so each test gets a fresh window from the constructor
''' and Dispose closes it. The tests run one at a time under the assembly setting because SaveAs
''' scans Application.OpenForms, which the whole process shares.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Private ReadOnly form As New MainForm()

    Public Sub New()
        form.Show()
        ' Lets the window finish showing and laying out before any control is read.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private ReadOnly Property Grid As DataGridView
        Get
            Return Find(Of DataGridView)(form).Single()
        End Get
    End Property

    Private ReadOnly Property Sheets As ComboBox
        Get
            Return Find(Of ComboBox)(form).Single()
        End Get
    End Property

    Private Function Codes() As String()
        ' The grid's trailing new-row placeholder is skipped, and cell 0 holds the code.
        Return Grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    Private Function Shows(text As String) As Boolean
        Return Find(Of Label)(form, Function(l) l.Text.Contains(text)).Any()
    End Function

    Private Function Drawing() As String
        ' The exact-type test leaves out Panel subclasses such as the layout and splitter panels,
        ' so the drawing surface is the only match.
        Dim panel = Find(Of Panel)(form, Function(p) p.GetType() Is GetType(Panel)).Single()
        Using picture As New Bitmap(panel.Width, panel.Height), stream As New IO.MemoryStream()
            panel.DrawToBitmap(picture, panel.ClientRectangle)
            picture.Save(stream, Imaging.ImageFormat.Png)
            ' The PNG bytes become a string, so two drawings compare with plain equality.
            Return Convert.ToBase64String(stream.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub Start_ShowsTheExampleRows()
        Assert.Equal({"A", "B", "C"}, Codes())
    End Sub

    <Fact>
    Public Sub Ottimizza_SkipsBlankRowsRaisesMarginToTheToolAndShowsThePlan()
        ' A row with every cell blank must be ignored, and the plan still counts 2 + 3 + 4 = 9
        ' pieces.
        Grid.Rows.Insert(1, "", "", "", "")
        Press(form, "Ottimizza")
        Assert.True(Shows("Pannelli necessari: 1"))
        Assert.True(Shows("Pezzi: 9"))
        Assert.Equal({"Pannello 1"}, Sheets.Items.Cast(Of String)())
        ' The test name ties the fourth numeric box to the margin, which must end at 1.5.
        Assert.Equal(1.5D, Find(Of NumericUpDown)(form)(3).Value)
    End Sub

    <Fact>
    Public Sub VisualizzaPannello_DrawsTheChosenSheet()
        Grid.Rows(0).Cells(3).Value = "10"
        Press(form, "Ottimizza")
        Assert.True(Shows("Pannelli necessari: 2"))
        Dim first = Drawing()
        Sheets.SelectedIndex = 1
        ' Lets the new selection repaint before the second snapshot.
        Application.DoEvents()
        Assert.NotEqual(first, Drawing())
    End Sub

    <Fact>
    Public Sub CancellaEmptiesEverythingAndEsempioRefillsTheGrid()
        Press(form, "Ottimizza")
        Press(form, "Cancella")
        Assert.Empty(Codes())
        Assert.Empty(Sheets.Items)
        Assert.True(Shows("Nessun calcolo eseguito."))
        Press(form, "Esempio")
        Assert.Equal({"A", "B", "C"}, Codes())
    End Sub

    <Fact>
    Public Sub EsportaCsv_WritesThePlanAndReportsALockedFile()
        Dim path = IO.Path.GetTempFileName()
        Press(form, "Ottimizza")
        Using locked As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Assert.Contains("Esporta CSV", SaveAs(form, "Esporta CSV", path))
        End Using
        SaveAs(form, "Esporta CSV", path)
        Dim lines = IO.File.ReadAllLines(path)
        IO.File.Delete(path)
        Assert.Equal("Pannello;Codice;X_mm;Y_mm;Larghezza_mm;Altezza_mm;Ruotato", lines(0))
        ' A header plus one line per placed piece gives 1 + 9 = 10.
        Assert.Equal(10, lines.Length)
    End Sub
End Class
