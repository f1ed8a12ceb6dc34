Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Prints a text file named on the command line, one line per detail row. Main reads every line
''' with code page 1256 under the fa-IR culture, hooks BeginPrint and PrintPage to a PrintDocument
''' and passes it to printer.report. BeginPrint zeroes the counters that PrintPage shares with
''' printer.PrintPageByRow, which takes its rows from GetRow.
''' </summary>
Module Start
    Private printer As New myclass1
    Private lines() As String
    Private irow, ihead, ifoot As Integer

    ''' <summary>
    ''' Prints the DOS (Iran System / Sina) text file named by the first argument.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fa-IR")
        If args.Length = 0 OrElse Not File.Exists(args(0)) Then
            printer.msg(class1.MsgKind.error, "فايل متن يافت نشد", String.Join(" ", args))
            Return
        End If
        lines = File.ReadAllLines(args(0), Encoding.GetEncoding(1256))
        Dim pd As New PrintDocument
        AddHandler pd.BeginPrint, AddressOf BeginPrint
        AddHandler pd.PrintPage, AddressOf PrintPage
        printer.report(pd)
    End Sub

    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        irow = 0 : ihead = 0 : ifoot = 0
    End Sub

    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        printer.PrintPageByRow(e, AddressOf GetRow, irow, ihead, ifoot)
    End Sub

    Private Function GetRow(ByVal rowkind As class1.ReportRowKind) As class1.ReportCell()
        ' irow counts from 1. For a 3-line file, irow 1 to 3 gives lines(0) to lines(2), and irow
        ' 4 gives Nothing. Any row kind other than detail also gives Nothing.
        If rowkind <> class1.ReportRowKind.detail OrElse irow > lines.Length Then Return Nothing
        Return New class1.ReportCell() {New class1.ReportCell(100, printer.sinatowin(lines(irow - 1), True), class1.CellAlign.Right, Nothing, "Black", "White", False)}
    End Function
End Module
