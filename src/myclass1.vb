' Overrides the inherited signature printing to draw AuthorSt1 as a small gray cell at x 20 on the
' page's top margin.
Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO.File
Imports System.Drawing.Imaging


Friend Class myclass1
    Inherits class1

    Public Overrides Sub printsignature(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim fn1 As New Font("Tahoma", 4, FontStyle.Regular)
        ' Measuring with the font the cell uses keeps the cell as wide as the text.
        Dim AuthorSt1Width As Single = e.Graphics.MeasureString(AuthorSt1, fn1).Width
        Me.printstring(e, New ReportCell(1, AuthorSt1, CellAlign.Vertical, fn1, "Gray", "White", False, "Black", "", False), 20, e.MarginBounds.Top, 10, AuthorSt1Width)
        ' A new font is made on each call, so it is disposed here.
        fn1.Dispose()
    End Sub

End Class
