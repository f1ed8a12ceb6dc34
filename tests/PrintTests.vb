Imports System.IO

Public Class PrintTests
    Private ReadOnly c As New class1

    ''' <summary>Distinct named colours, none of them white or black, one for each printed row or section.</summary>
    Private Shared Function RowColors(ByVal count As Integer) As String()
        ' Named colours are narrowed to opaque, non-system, non-white, non-black ones and grouped
        ' by ARGB value, so every name returned has a pixel value of its own; the first count
        ' names are kept.
        Return [Enum].GetNames(GetType(KnownColor)).Select(Function(n) Color.FromName(n)).
            Where(Function(k) Not k.IsSystemColor AndAlso k.A = 255 AndAlso k.ToArgb() <> Color.White.ToArgb() AndAlso k.ToArgb() <> Color.Black.ToArgb()).
            GroupBy(Function(k) k.ToArgb()).Select(Function(g) g.First().Name).Take(count).ToArray()
    End Function

    ''' <summary>Prints a document and returns each page's colours found down the column at xpart of the width.</summary>
    Private Shared Function PageColors(ByVal doc As PrintDocument, ByVal xpart As Single) As List(Of HashSet(Of String))
        Dim pages As New List(Of HashSet(Of String))
        For Each p In ProgramTests.PrintToImages(doc)
            ' Only one pixel column, at xpart of the page width, is read; each pixel's ARGB value
            ' is stored as text in that page's set.
            Dim bm As New Bitmap(p.Image), found As New HashSet(Of String)
            For y = 0 To bm.Height - 1
                Dim k As Color = bm.GetPixel(CInt(bm.Width * xpart), y)
                found.Add(Color.FromArgb(k.ToArgb()).ToArgb().ToString())
            Next
            pages.Add(found)
        Next
        Return pages
    End Function

    <Fact>
    Sub PrintPageByRowCarriesTheRowThatDidNotFitToTheNextPage()
        Dim names As String() = RowColors(100)
        Dim irow, ihead, ifoot As Integer
        Dim doc As New PrintDocument
        ' BeginPrint resets the row counter, so every print of doc starts again at the first row.
        AddHandler doc.BeginPrint, Sub() irow = 0
        ' The source gives one full-width cell in the colour of row irow for detail rows while
        ' names remain, and Nothing for other kinds or past the end; since it reads names(irow -
        ' 1), PrintPageByRow must advance irow before asking for a row.
        AddHandler doc.PrintPage, Sub(s, e) c.PrintPageByRow(e, Function(kind) If(kind = class1.ReportRowKind.detail AndAlso irow <= names.Length,
                New class1.ReportCell() {New class1.ReportCell(100, "", class1.CellAlign.Right, Nothing, "Black", names(irow - 1))}, Nothing), irow, ihead, ifoot)
        Dim pages = PageColors(doc, 0.5)
        ' A hundred rows need two pages; each colour showing on exactly one page means a row that
        ' does not fit is moved whole to the next page, neither repeated nor split.
        Assert.Equal(2, pages.Count)
        For Each n In names
            Assert.Equal(1, pages.Where(Function(p) p.Contains(Color.FromName(n).ToArgb().ToString())).Count())
        Next
    End Sub

    <Fact>
    Sub PrintPageBySecFillsEveryPageWithItsSections()
        Dim names As String() = RowColors(7)
        Dim isec, fetched As Integer
        Dim doc As New PrintDocument
        AddHandler doc.BeginPrint, Sub()
                                       isec = 0 : fetched = 0
                                   End Sub
        ' Each fetch returns one cell in the next colour until the seven run out; with 3 sections
        ' per page that makes pages of 3, 3 and 1, so section i is looked for on page i \ 3.
        AddHandler doc.PrintPage, Sub(s, e) c.PrintPageBySec(e, Function()
                                                                    fetched += 1
                                                                    Return If(fetched > names.Length, Nothing, New class1.ReportCell() {New class1.ReportCell(False, 10, 0, 50, "", backcolor:=names(fetched - 1))})
                                                                End Function, 3, isec)
        Dim pages = PageColors(doc, 0.6)
        Assert.Equal(3, pages.Count)
        For i = 0 To names.Length - 1
            Assert.Contains(Color.FromName(names(i)).ToArgb().ToString(), pages(i \ 3))
        Next
    End Sub

    <Fact>
    Sub CreateBarCodeDrawsInterleaved2Of5Bars()
        Dim file As String = Path.GetTempFileName() & ".png"
        c.CreateBarCode("12", file)
        Dim bm As New Bitmap(file)
        ' Row 20 is read across the image, marking each pixel darker than half brightness as part
        ' of a bar.
        Dim row = Enumerable.Range(0, bm.Width).Select(Function(x) bm.GetPixel(x, 20).GetBrightness() < 0.5).ToList()
        Dim runs As String = "", start As Integer = row.IndexOf(True), lastbar As Integer = row.LastIndexOf(True)
        ' Each run of equal pixels from the first bar to the last is classed by width, under 4
        ' pixels narrow and otherwise wide; going one past lastbar closes the final run.
        For x = start + 1 To lastbar + 1
            If x > lastbar OrElse row(x) <> row(start) Then runs &= If(x - start < 4, "n", "w") : start = x
        Next
        ' Interleaved 2 of 5 for "12": start pattern narrow bar, space, bar, space; then 1 (wnnnw)
        ' in the bars interleaved with 2 (nwnnw) in the spaces; then the stop pattern wide bar,
        ' narrow space, narrow bar.
        Assert.Equal("nnnn" & "wnnwnnnnww" & "wnn", runs)
    End Sub
End Class
