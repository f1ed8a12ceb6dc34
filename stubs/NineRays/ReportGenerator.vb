' Stand-in for the NineRays reporting engine: the report generator (NineRays.Reporting). It keeps the
' data sources and the template, saves and loads templates as XML, prepares the pages from the data
' and opens a plain window over the template.
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml
Imports NineRays.Basics.Drawing
Imports NineRays.Reporting.DOM

Namespace NineRays.Reporting

    Public Class DataSourceCollection
        Friend ReadOnly Items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' Adding a name again replaces its source.
        Public Sub Add(name As String, source As Object)
            Items(name) = source
        End Sub
    End Class

    Friend Class PreparedPage
        Friend Size As Vector, Items As New List(Of PreparedItem)
    End Class

    ' A control placed on a prepared page, with the data row it was placed for.
    Friend Class PreparedItem
        Friend Control As ReportControl, Bounds As RectangleF, Style As Style, Text As String
        Friend Row As DataRow, Line As Integer, Page As Integer, Rows As DataRow() = {}
    End Class

    Public Class ReportGenerator
        Public ReadOnly DataSources As New DataSourceCollection
        Public Template As Document
        Friend Pages As List(Of PreparedPage)
        Private Const Margin As Single = 1000
        Private pg As Page, cur As PreparedPage, pageStyle As Style, bottom As Single

        Public Sub SaveTemplate(path As String)
            ToXml(Template).Save(path)
        End Sub

        Public Sub LoadTemplate(path As String)
            Dim x As New XmlDocument
            x.Load(path)
            Template = ReadObj(x.DocumentElement)
        End Sub

        Public Sub DesignTemplate()
            ' This stub shows only a tree of the template's XML and does not write any change back
            ' to Template. The library opens its report designer, where the template can be
            ' edited.
            Using f As New View.TemplateForm(ToXml(Template))
                f.ShowDialog()
            End Using
        End Sub

        ' Lays the bands out page by page, then evaluates the text boxes once the page count is known.
        Public Sub Prepare()
            ' Document.DoublePass is never read. Text is always evaluated after every page has
            ' been laid out, so PageCount is known in this single pass. In the library, that flag
            ' is what turns on a second pass.
            Pages = New List(Of PreparedPage)
            For Each tp In Template.Pages
                pg = tp
                Dim foot = pg.Controls.OfType(Of PageFooter).FirstOrDefault
                bottom = pg.Size.Y - Margin - If(foot Is Nothing, 0, foot.Size.Y)
                NewPage()
                Dim y As Single = 0
                For Each db In pg.Controls.OfType(Of DataBand)
                    Dim all As New PreparedItem With {.Rows = GetRows(db.DataSource)}
                    Dim top = db.Location.Y, x = db.Location.X
                    y = Math.Max(y, top)
                    EmitBand(db, x, y, all)
                    For Each b In db.Controls.OfType(Of Header)
                        Place(b, x, y, top, all)
                    Next
                    For i = 0 To all.Rows.Length - 1
                        Dim one As New PreparedItem With {.Rows = all.Rows, .Row = all.Rows(i), .Line = i + 1}
                        For Each b In db.Controls.OfType(Of Detail)
                            Place(b, x, y, top, one)
                        Next
                    Next
                    For Each b In db.Controls.OfType(Of Footer)
                        Place(b, x, y, top, all)
                    Next
                Next
            Next
            For Each p In Pages
                For Each it In p.Items
                    Dim tb = TryCast(it.Control, DOM.TextBox)
                    If tb Is Nothing Then Continue For
                    it.Text = tb.Text
                    For Each d In tb.DataBindings
                        Dim v = Eval(d.Expression, it)
                        If v Is Nothing Then Continue For
                        If LCase(d.PropertyName) = "stylename" Then it.Style = If(FindStyle(CStr(v)), it.Style) Else it.Text = CStr(v)
                    Next
                Next
            Next
        End Sub

        Private Sub NewPage()
            cur = New PreparedPage With {.Size = pg.Size}
            Pages.Add(cur)
            pageStyle = FindStyle(pg.StyleName)
            Dim none As New PreparedItem
            If pageStyle IsNot Nothing Then Add(Nothing, New RectangleF(0, 0, cur.Size.X, cur.Size.Y), pageStyle, none)
            EmitControls(pg.Controls, 0, 0, pageStyle, none)
            For Each b In pg.Controls.OfType(Of PageHeader)
                EmitBand(b, b.Location.X, b.Location.Y, none)
            Next
            For Each b In pg.Controls.OfType(Of PageFooter)
                EmitBand(b, b.Location.X, bottom, none)
            Next
        End Sub

        ' Puts a band at y, on a new page when it does not fit above the page footer.
        Private Sub Place(b As Band, x As Single, ByRef y As Single, top As Single, ctx As PreparedItem)
            If y + b.Size.Y > bottom AndAlso y > top Then NewPage() : y = top
            EmitBand(b, x + b.Location.X, y, ctx)
            y += b.Size.Y
        End Sub

        Private Sub EmitBand(b As Band, x As Single, y As Single, ctx As PreparedItem)
            Dim st = FindStyle(b.StyleName)
            For Each d In b.DataBindings
                If LCase(d.PropertyName) = "stylename" Then st = If(FindStyle(CStr(Eval(d.Expression, ctx))), st)
            Next
            If st IsNot Nothing Then Add(b, New RectangleF(x, y, b.Size.X, b.Size.Y), st, ctx)
            EmitControls(b.Controls, x, y, If(st, pageStyle), ctx)
        End Sub

        Private Sub EmitControls(list As List(Of ReportControl), x As Single, y As Single, st As Style, ctx As PreparedItem)
            For Each c In list
                If TypeOf c Is Band Then Continue For
                Add(c, New RectangleF(x + c.Location.X, y + c.Location.Y, c.Size.X, c.Size.Y), If(FindStyle(c.StyleName), st), ctx)
            Next
        End Sub

        Private Sub Add(c As ReportControl, r As RectangleF, st As Style, ctx As PreparedItem)
            cur.Items.Add(New PreparedItem With {.Control = c, .Bounds = r, .Style = st, .Row = ctx.Row, .Line = ctx.Line, .Rows = ctx.Rows, .Page = Pages.Count})
        End Sub

        Private Function FindStyle(name As String) As Style
            If name = "" Then Return Nothing
            Return Template.StyleSheet.Styles.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function GetRows(src As String) As DataRow()
            Dim p = If(src, "").Split(New Char() {"."c}, 2), o As Object = Nothing
            DataSources.Items.TryGetValue(p(0), o)
            Dim ds = TryCast(o, DataSet)
            If ds IsNot Nothing Then o = If(p.Length > 1, ds.Tables(p(1)), If(ds.Tables.Count > 0, ds.Tables(0), Nothing))
            Dim t = TryCast(o, DataTable)
            Return If(t Is Nothing, New DataRow() {}, t.Rows.Cast(Of DataRow).ToArray)
        End Function

        ' The value of a binding expression, or Nothing when it cannot be evaluated.
        Friend Function Eval(expr As String, it As PreparedItem) As Object
            ' Here, bindings are read by the small grammar of Evaluator. Anything else gives
            ' Nothing and leaves the text or style unchanged. The library runs bindings as script
            ' in the document's ScriptLanguage.
            Try
                Return New Evaluator(Me, it, expr).Run()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ' Templates are XML: one element per object, simple fields as attributes, object fields as
        ' elements named by the field (with the Type when it is not the field's own) and list fields
        ' as elements holding one element per item, named by its type.
        Friend Shared Function ToXml(d As Document) As XmlDocument
            Dim sb As New System.Text.StringBuilder
            Using w = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                WriteObj(w, d, "Document", GetType(Document))
            End Using
            ToXml = New XmlDocument
            ToXml.LoadXml(sb.ToString)
        End Function

        ' Inherited fields first, so Name leads.
        Private Shared Function Fields(t As Type) As IEnumerable(Of FieldInfo)
            Return t.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).OrderBy(Function(f) f.DeclaringType Is t)
        End Function

        Private Shared Sub WriteObj(w As XmlWriter, o As Object, name As String, t As Type)
            w.WriteStartElement(name)
            If o.GetType IsNot t Then w.WriteAttributeString("Type", o.GetType.Name)
            Dim nested As New List(Of FieldInfo)
            For Each f In Fields(o.GetType)
                Dim v = f.GetValue(o)
                If v Is Nothing OrElse (TypeOf v Is IList AndAlso CType(v, IList).Count = 0) Then Continue For
                Dim s = ToText(v)
                If s Is Nothing Then nested.Add(f) Else w.WriteAttributeString(f.Name, s)
            Next
            For Each f In nested
                Dim v = f.GetValue(o)
                If TypeOf v Is IList Then
                    w.WriteStartElement(f.Name)
                    For Each i In CType(v, IList)
                        WriteObj(w, i, i.GetType.Name, i.GetType)
                    Next
                    w.WriteEndElement()
                Else
                    WriteObj(w, v, f.Name, f.FieldType)
                End If
            Next
            w.WriteEndElement()
        End Sub

        Private Shared Function ToText(v As Object) As String
            If TypeOf v Is Unit Then Return CType(v, Unit).Name
            If TypeOf v Is Vector Then Return CType(v, Vector).X.ToString(CultureInfo.InvariantCulture) & " " & CType(v, Vector).Y.ToString(CultureInfo.InvariantCulture)
            If TypeOf v Is Image Then
                Using ms As New MemoryStream
                    CType(v, Image).Save(ms, Imaging.ImageFormat.Png)
                    Return Convert.ToBase64String(ms.ToArray)
                End Using
            End If
            If TypeOf v Is String OrElse TypeOf v Is Font OrElse v.GetType.IsValueType Then Return TypeDescriptor.GetConverter(v).ConvertToInvariantString(v)
            Return Nothing
        End Function

        Private Shared Function FromText(t As Type, s As String) As Object
            If t Is GetType(Unit) Then Return If(s = Unit.Millimeter.Name, Unit.Millimeter, Unit.InternalUnit)
            If t Is GetType(Vector) Then
                Dim p = s.Split(" "c)
                Return New Vector(Single.Parse(p(0), CultureInfo.InvariantCulture), Single.Parse(p(1), CultureInfo.InvariantCulture))
            End If
            If t Is GetType(Image) Then Return Image.FromStream(New MemoryStream(Convert.FromBase64String(s)))
            Return TypeDescriptor.GetConverter(t).ConvertFromInvariantString(s)
        End Function

        Private Shared Function ReadObj(e As XmlElement, Optional t As Type = Nothing) As Object
            If t Is Nothing OrElse e.HasAttribute("Type") Then
                Dim n = If(e.HasAttribute("Type"), e.GetAttribute("Type"), e.Name)
                t = GetType(ReportGenerator).Assembly.GetTypes().First(Function(k) k.IsPublic AndAlso k.Name = n)
            End If
            Dim o = Activator.CreateInstance(t, True), fs = Fields(t)
            For Each a As XmlAttribute In e.Attributes
                If a.Name = "Type" Then Continue For
                Dim f = fs.First(Function(k) k.Name = a.Name)
                f.SetValue(o, FromText(f.FieldType, a.Value))
            Next
            For Each c As XmlElement In e.SelectNodes("*")
                Dim f = fs.First(Function(k) k.Name = c.Name)
                If GetType(IList).IsAssignableFrom(f.FieldType) Then
                    For Each i As XmlElement In c.SelectNodes("*")
                        CType(f.GetValue(o), IList).Add(ReadObj(i))
                    Next
                Else
                    f.SetValue(o, ReadObj(c, f.FieldType))
                End If
            Next
            Return o
        End Function
    End Class

    ' Binding expressions: "text", numbers, ( ), == then + (adds numbers, joins text) then %, c ? a : b,
    ' Band["column"], Band.LineNumber, PageNumber, PageCount, Document.Description, Band.Sum(expression).
    Friend Class Evaluator
        Private ReadOnly gen As ReportGenerator, it As PreparedItem, toks As New List(Of String)
        Private pos As Integer

        Friend Sub New(gen As ReportGenerator, it As PreparedItem, expr As String)
            Me.gen = gen : Me.it = it
            For Each m As Match In Regex.Matches(expr, """[^""]*""|\d+(\.\d+)?|[\p{L}_][\w.]*|==|\S")
                toks.Add(m.Value)
            Next
        End Sub

        Friend Function Run() As Object
            Run = Cond()
            If pos < toks.Count Then Throw New FormatException
        End Function

        Private Function Peek() As String
            Return If(pos < toks.Count, toks(pos), "")
        End Function

        Private Function Take(Optional want As String = Nothing) As String
            If pos >= toks.Count OrElse (want IsNot Nothing AndAlso toks(pos) <> want) Then Throw New FormatException
            pos += 1
            Return toks(pos - 1)
        End Function

        Private Function Cond() As Object
            Dim c = Bin(0)
            If Peek() <> "?" Then Return c
            Take()
            Dim a = Cond()
            Take(":")
            Dim b = Cond()
            Return If(CBool(c), a, b)
        End Function

        Private Function Bin(level As Integer) As Object
            If level = 3 Then Return Prim()
            Dim a = Bin(level + 1), op = {"==", "+", "%"}(level)
            Do While Peek() = op
                Take()
                Dim b = Bin(level + 1), num = IsNum(a) AndAlso IsNum(b)
                Select Case op
                    Case "==" : a = If(num, CDbl(a) = CDbl(b), CStr(a) = CStr(b))
                    Case "+" : a = If(num, CObj(CDbl(a) + CDbl(b)), CStr(a) & CStr(b))
                    Case Else : a = CDbl(a) Mod CDbl(b)
                End Select
            Loop
            Return a
        End Function

        Private Shared Function IsNum(v As Object) As Boolean
            Return v IsNot Nothing AndAlso Type.GetTypeCode(v.GetType) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType) <= TypeCode.Decimal
        End Function

        Private Function Prim() As Object
            Dim t = Take()
            If t = "(" Then
                Prim = Cond()
                Take(")")
            ElseIf t(0) = """"c Then
                Prim = t.Trim(""""c)
            ElseIf Char.IsDigit(t(0)) Then
                Prim = Val(t)
            ElseIf Peek() = "[" Then
                Take()
                Prim = it.Row(CStr(Cond()))
                Take("]")
                If IsDBNull(Prim) Then Prim = Nothing
            Else
                Select Case LCase(t.Substring(t.LastIndexOf("."c) + 1))
                    Case "pagenumber" : Prim = it.Page
                    Case "pagecount" : Prim = gen.Pages.Count
                    Case "linenumber" : Prim = it.Line
                    Case "description" : Prim = gen.Template.Description
                    Case "sum" : Prim = Sum()
                    Case Else : Throw New FormatException
                End Select
            End If
        End Function

        ' The argument summed over the rows of the data band.
        Private Function Sum() As Double
            Take("(")
            Dim start = pos, keep = it.Row, depth = 1
            For Each r In it.Rows
                it.Row = r : pos = start
                Sum += CDbl(Cond())
            Next
            it.Row = keep : pos = start
            Do While depth > 0
                Dim s = Take()
                depth += If(s = "(", 1, If(s = ")", -1, 0))
            Loop
        End Function
    End Class
End Namespace
