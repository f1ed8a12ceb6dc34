Imports System.IO

Public Class ProgramTests
    ''' <summary>Iran System bytes: the line number in DOS digits, then "reh alef beh" and "meem lam alef".</summary>
    Private Shared Function DosFile(ByVal lines As Integer) As String
        Dim path As String = IO.Path.GetTempFileName()
        Dim bytes As New List(Of Byte)
        For i = 1 To lines
            For Each c As Char In i.ToString() : bytes.Add(&H80 + Val(c)) : Next
            bytes.AddRange(New Byte() {&H20, &HA4, &H91, &H93, &H20, &HF4, &HF3, &H91})
            bytes.AddRange(New Byte() {13, 10})
        Next
        File.WriteAllBytes(path, bytes.ToArray())
        Return path
    End Function

    Friend Shared Function PrintToImages(ByVal doc As PrintDocument) As PreviewPageInfo()
        ' PreviewPrintController draws each page to an image rather than sending it to a printer;
        ' the images are read back once Print returns.
        Dim pc As New PreviewPrintController
        doc.PrintController = pc
        doc.Print()
        Return pc.GetPreviewPageInfo()
    End Function

    ''' <summary>Counts the bands of rows holding dark pixels between columns x1 and x2 of a page.</summary>
    Friend Shared Function InkLines(ByVal page As Image, ByVal x1 As Integer, Optional ByVal x2 As Integer = -1) As Integer
        Dim bm As New Bitmap(page)
        If x2 < 0 Then x2 = bm.Width - 1
        Dim bands As Integer = 0, inked As Boolean = False
        For y = 0 To bm.Height - 1
            Dim ink As Boolean = False
            For x = x1 To x2
                ' A pixel below 0.8 brightness marks the whole row as inked; a band is counted
                ' only when a blank row is followed by an inked one, so each printed line counts
                ' once.
                If bm.GetPixel(x, y).GetBrightness() < 0.8 Then ink = True : Exit For
            Next
            If ink And Not inked Then bands += 1
            inked = ink
        Next
        Return bands
    End Function

    <Fact>
    Sub PrintsDosFileThroughPreviewOnTwoPagesWithSignature()
        Dim first As PreviewPageInfo() = Nothing, again As PreviewPageInfo() = Nothing
        ' The program's preview window is caught and its document printed twice, checking that a
        ' second print of the same document gives the same page count.
        Using d As New Dialogs(Sub(f)
                                   Dim doc As PrintDocument = CType(f, PrintPreviewDialog).Document
                                   first = PrintToImages(doc)
                                   again = PrintToImages(doc)
                                   f.Close()
                               End Sub)
            Start.Main(New String() {DosFile(80)})
        End Using
        Assert.Equal(2, first.Length)
        Assert.Equal(2, again.Length)
        ' The 80 lines are expected to split 64 and 16, counted right of x = 200; ink left of x =
        ' 150 on the last page is taken as the signature.
        Assert.Equal(64, InkLines(first(0).Image, 200))
        Assert.Equal(16, InkLines(first(1).Image, 200))
        Assert.True(InkLines(first(1).Image, 0, 150) > 0, "signature")
    End Sub

    <Fact>
    Sub MissingFileShowsErrorAndEnds()
        Using d As New Dialogs
            ' A missing file and an empty argument list are each expected to show one message and
            ' return.
            Start.Main(New String() {"/nonexistent/file.txt"})
            Start.Main(New String() {})
            Assert.Equal(2, d.Shown.Count)
            Assert.StartsWith("خطا", d.Shown(0))
        End Using
    End Sub

    <Fact>
    Sub PSetXMLWritesTheNamedPermissionSet()
        Dim old As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Try
            ' PSetXML.Main writes mypermissionset.xml to the current directory, hence the
            ' temporary directory; the file is read back and must hold an unrestricted
            ' SecurityPermission.
            PSetXML.Main()
            Dim ps As New Security.NamedPermissionSet("x")
            ps.FromXml(Security.SecurityElement.FromString(File.ReadAllText("mypermissionset.xml")))
            Assert.Equal("MyPermissionSet", ps.Name)
            Assert.True(CType(ps.GetPermission(GetType(Security.Permissions.SecurityPermission)), Security.Permissions.SecurityPermission).IsUnrestricted())
        Finally
            Environment.CurrentDirectory = old
        End Try
    End Sub
End Class
