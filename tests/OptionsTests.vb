Imports System.IO

Public Class OptionsTests
    <Fact>
    Sub SetvarAndGetvarKeepOptionsPerFileAndPerUser()
        Dim c As New class1
        Dim old As String = Environment.CurrentDirectory
        ' Each run works in a new temporary directory, because the option files are written to the
        ' current directory, as the user7.xml check shows.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Try
            c.setvar("Printer", "first")
            ' Option names are expected to match regardless of case, so this write replaces
            ' "first".
            c.setvar("printer", "second")
            Assert.Equal("second", c.getvar("PRINTER"))
            Assert.Equal("none", c.getvar("missing", "options", "none"))
            ' Per-user options go to user7.xml, named after Currentusercode, and leave the shared
            ' value untouched; Finally restores user code 1 and the directory.
            class1.Currentusercode = 7
            c.setvarP("Printer", "mine")
            Assert.Equal("mine", c.getvarP("printer"))
            Assert.Equal("second", c.getvar("printer"))
            Assert.True(File.Exists("user7.xml"))
        Finally
            class1.Currentusercode = 1
            Environment.CurrentDirectory = old
        End Try
    End Sub
End Class
