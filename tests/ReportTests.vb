Imports System.IO
Imports System.Reflection

Public Class ReportTests
    ''' <summary>The texts of the report's prepared pages, as its preview draws them.</summary>
    Private Shared Function Prepared(ByVal r As ClassReport) As List(Of String)
        ' The helper reads private fields through reflection, so Rep_Generator, Pages, Items and
        ' Text must keep these names or it fails.
        Const all As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim gen As Object = GetType(ClassReport).GetField("Rep_Generator", all).GetValue(r)
        Dim texts As New List(Of String)
        For Each page In gen.GetType().GetField("Pages", all).GetValue(gen)
            For Each item In page.GetType().GetField("Items", all).GetValue(page)
                texts.Add(item.GetType().GetField("Text", all).GetValue(item))
            Next
        Next
        Return texts
    End Function

    <Fact>
    Sub AutoReportSavesItsTemplateAndPreviewsTheQueryRows()
        Dim c As class1 = Db.Use()
        ' Db.Table drops and recreates sales on every run, so the table holds exactly the three
        ' rows inserted below.
        Db.Table("sales", Db.Text("item"), Db.Int("qty"))
        c.setinsertrecord("sales", "item,qty", "'tea',3")
        c.setinsertrecord("sales", "item,qty", "'rice',5")
        c.setinsertrecord("sales", "item,qty", "'salt',0")
        Dim r As New ClassReport With {.DataSource = "localhost", .DataBase = "dostest", .Title = "فروش", .Description = "desc",
            .ShowPageNumber = True, .ColumnsCaption = New String() {"كالا", "تعداد"}}
        Dim file As String = Path.GetTempFileName()
        ' The template is expected at the given path with ".rst" added, holding the captions as
        ' given and each column bound as DataBand1["name"], with the quotes escaped as &quot; in
        ' the file.
        Assert.True(r.Auto_Rep_Cretae("item,qty", "sales", "qty>0", file))
        Dim rst As String = IO.File.ReadAllText(file & ".rst")
        For Each part In New String() {"كالا", "تعداد", "DataBand1[&quot;item&quot;]", "DataBand1[&quot;qty&quot;]"}
            Assert.Contains(part, rst)
        Next
        Using d As New Dialogs
            ' Preview and Design each open one modal window, which Dialogs records and closes.
            r.Preview(Nothing, file)
            Assert.Single(d.Shown)
            r.Design(file)
            Assert.Equal(2, d.Shown.Count)
        End Using
        Dim texts As List(Of String) = Prepared(r)
        For Each part In New String() {"فروش", "desc", "كالا", "tea", "3", "rice", "5", " صفحه 1 از 1 صفحه "}
            Assert.Contains(part, texts)
        Next
        ' The filter qty>0 keeps tea and rice and leaves out salt, whose qty is 0.
        Assert.DoesNotContain("salt", texts)
        ' Con_Fill is expected to return 0 for this query and to leave the report's SqlCon
        ' connection closed afterwards.
        Assert.Equal(0, r.Con_Fill("select item from sales"))
        Dim con As SqlClient.SqlConnection = GetType(ClassReport).GetField("SqlCon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(r)
        Assert.Equal(ConnectionState.Closed, con.State)
    End Sub
End Class
