Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports NineRays.Reporting
Imports NineRays.Reporting.DOM
Imports NineRays.Reporting.Components
Imports NineRays.Reporting.View
Imports System.ComponentModel
Imports System.Text
Imports System.Data.SqlClient
Imports NineRays.Basics.Drawing


Public Class ClassReport


    ''' <summary>
    ''' Machine name passed as the workstation id in the connection string that Con_Fill builds.
    ''' </summary>
    Public SystemName As String
    ' ***Main Properties
    Public DataSource As String = "(local)"
    ''' <summary>
    ''' Copied onto the page by Page_Create, so it must be set before the page is built.
    ''' </summary>
    Public PaperKind As PaperKind = PaperKind.A4
    Public DataBase As String
    Public Orientation As System.Windows.Forms.Orientation = System.Windows.Forms.Orientation.Horizontal
    ''' <summary>
    ''' When True, Auto_Rep_Cretae binds alternating row styles on the detail band and gives header
    ''' captions RightToLeft.No; when False every detail cell uses style "aa" and captions are
    ''' right-to-left.
    ''' </summary>
    Public Style As Boolean
    ''' <summary>
    ''' Read only by the first CreateStyle overload, which then gives each style it makes a 1-unit
    ''' solid black border.
    ''' </summary>
    Public TableStyle As Boolean
    ''' <summary>
    ''' When True, Auto_Rep_Cretae adds a page footer holding a page-number text box.
    ''' </summary>
    Public ShowPageNumber As Boolean = False
    ''' <summary>
    ''' Copied into the document by Doc_Create; a non-empty value also makes Auto_Rep_Cretae place a
    ''' text box bound to Document.Description.
    ''' </summary>
    Public Description As String
    ''' <summary>
    ''' Header captions indexed from 0; Auto_Rep_Cretae reads one entry per result column, so it
    ''' needs at least as many entries as the query returns columns.
    ''' </summary>
    Public ColumnsCaption As Array
    Public Title As String
    ''' <summary>
    ''' Compared in lower case: "pageheader" puts the title in the page header, "header" creates a
    ''' data-band header for it, and any other value shows no title.
    ''' </summary>
    Public TitleShowOn As String = "pageheader"
    ' Objects for define Report
    Private Doc As New Document
    Private Page As New Page
    ''' <summary>
    ''' Each of these fields holds the most recently created band of its kind, and the text box,
    ''' picture and shape creators attach to whichever instance is current, so a band must exist
    ''' before anything is added to it.
    ''' </summary>
    Private PageHeader As PageHeader
    Private Header As Header
    Private DataBand As DataBand
    Private Detail As Detail
    Private PageFooter As PageFooter
    Private Footer As Footer
    ''' <summary>
    ''' Holds only the latest text box made by TextBox_Create.
    ''' </summary>
    Private TextBox As NineRays.Reporting.DOM.TextBox
    Private PictureBox As Picture
    Private Shape As Shape
    ' ----------------------------
    Private Rep_Generator As New ReportGenerator
    Private SqlCon As SqlConnection
    ''' <summary>
    ''' Refilled by Con_Fill; SqlDataAdapter names the first result table "Table", which is why
    ''' bands bind to "DataSet.Table".
    ''' </summary>
    Private SqlD_Set As New DataSet("Dataset")
    Private Aggregate As Aggregate
 
    ' Behavior For Crate Components
    Function SetStyle(ByVal ObjName As Object, ByVal S_Name As String)

        ' Late-bound assignment, so any object exposing a Stylename property is accepted; the
        ' result is always True.
        ObjName.Stylename = S_Name
        Return True
    End Function
    ''' <summary>
    ''' Styles are added to Doc.StyleSheet, so call this after Doc_Create or the style goes into a
    ''' document that Doc_Create then replaces.
    ''' </summary>
    Function CreateStyle(ByVal Name As String, ByVal FillColor As Color, ByVal TextColor As Color, Optional ByVal FontName As String = "tahoma", Optional ByVal FontSize As Integer = 8, Optional ByVal Style As FontStyle = FontStyle.Regular)
        Dim S As New Style

        S.Name = Name
       
        ' An empty font name or a zero size resets both to tahoma 8, so ("", 12) yields tahoma 8,
        ' not 12; the other overloads apply the same fallback.
        If FontName = "" Or FontSize = 0 Then
            FontName = "tahoma"
            FontSize = 8
            S.Font = New Font(FontName, FontSize, Style)
        Else
            S.Font = New Font(FontName, FontSize, Style)

        End If
        ' Only this overload reads TableStyle; gradient and hatch styles get no border.
        If Me.TableStyle Then
            S.Border = New NineRays.Basics.Drawing.Border(New BorderLine(LineStyle.Solid, Color.Black, 1))
        End If
        S.Fill = New SolidFill(FillColor)
       
        S.TextFill = New SolidFill(TextColor)
        Doc.StyleSheet.Styles.Add(S)
        Return True
    End Function
    ''' <summary>
    ''' Solid background with the text colour drawn as a linear gradient between the two text
    ''' colours.
    ''' </summary>
    Function CreateStyle(ByVal Name As String, ByVal FillColor As Color, ByVal TextColorStart As Color, ByVal TextColorEnd As Color, Optional ByVal FontName As String = "tahoma", Optional ByVal FontSize As Integer = 8, Optional ByVal Style As FontStyle = FontStyle.Regular)
        Dim S As New Style

        S.Name = Name

        If FontName = "" Or FontSize = 0 Then
            FontName = "tahoma"
            FontSize = 8
            S.Font = New Font(FontName, FontSize, Style)
        Else
            S.Font = New Font(FontName, FontSize, Style)

        End If
        S.Fill = New SolidFill(FillColor)

        S.TextFill = New LinearGradientFill(TextColorStart, TextColorEnd, 2)
        Doc.StyleSheet.Styles.Add(S)
        Return True
    End Function
    ''' <summary>
    ''' Both background and text use linear gradients, each built with the same mode argument 3.
    ''' </summary>
    Function CreateStyle(ByVal Name As String, ByVal FillColorStart As Color, ByVal FillColorEnd As Color, ByVal TextColorStart As Color, ByVal TextColorEnd As Color, Optional ByVal FontName As String = "tahoma", Optional ByVal FontSize As Integer = 8, Optional ByVal Style As FontStyle = FontStyle.Regular)
        Dim S As New Style

        S.Name = Name

        If FontName = "" Or FontSize = 0 Then
            FontName = "tahoma"
            FontSize = 8
            S.Font = New Font(FontName, FontSize, Style)
        Else
            S.Font = New Font(FontName, FontSize, Style)

        End If
        S.Fill = New LinearGradientFill(FillColorStart, FillColorEnd, 3)
        S.TextFill = New LinearGradientFill(TextColorStart, TextColorEnd, 3)
        Doc.StyleSheet.Styles.Add(S)
        Return True
    End Function
    ''' <summary>
    ''' The hatch pattern and its fore and back colours apply to both fill and text; the font here
    ''' takes no FontStyle.
    ''' </summary>
    Function CreateStyle(ByVal Name As String, ByVal ForColor As Color, ByVal BackColor As Color, ByVal Style As Drawing2D.HatchStyle, Optional ByVal FontName As String = "tahoma", Optional ByVal FontSize As Integer = 8)
        Dim S As New Style

        S.Name = Name

        If FontName = "" Or FontSize = 0 Then
            FontName = "tahoma"
            FontSize = 8
            S.Font = New Font(FontName, FontSize)
        Else
            S.Font = New Font(FontName, FontSize)

        End If
        S.Fill = New HatchFill(ForColor, BackColor, Style)
        S.TextFill = New HatchFill(ForColor, BackColor, Style)
        Doc.StyleSheet.Styles.Add(S)
        Return True
    End Function
    Function Doc_Create(ByVal Name As String)
        ' A new document on each call, so styles, pages and the DoublePass setting from an earlier
        ' build do not carry over.
        Doc = New Document
        Doc.Name = Name
        ' Millimetres are the document unit; every position and size passed to the creators below
        ' is given in mm and converted to internal units.
        Doc.MetricUnit = Unit.Millimeter
        Doc.ScriptLanguage = ScriptLanguage.VBScript
        ' Description is copied now; later changes to the field do not reach this document.
        Doc.Description = Description

        Return True
    End Function
    ''' <summary>
    ''' Needs Doc_Create first. PaperKind and Orientation are read from the fields at this point,
    ''' and a non-empty Style names a stylesheet entry.
    ''' </summary>
    Function Page_Create(ByVal Name As String, ByVal Style As String)
        Page = New Page
        Page.Name = Name
        Doc.Pages.Add(Page)
        If Style <> "" Then SetStyle(Page, Style)
        Page.PaperKind = Me.PaperKind
        Page.Orientation = Me.Orientation

        Return True
    End Function
    Function PageHeader_Create(ByVal Name As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        PageHeader = New PageHeader
        PageHeader.Name = Name
        ' With all arguments left at their defaults, the band sits at the origin with zero size.
        PageHeader.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        PageHeader.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        ' Page headers and page footers belong to the page, while Header, Detail and Footer belong
        ' to the current DataBand.
        Page.Controls.Add(PageHeader)

        Return True
    End Function
    Function Header_Create(ByVal Name As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        Header = New Header
        Header.Name = Name
        Header.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Header.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        ' Requires DataBand_Create first, since the header is added to the DataBand field.
        DataBand.Controls.Add(Header)

        Return True
    End Function
    Function DataBand_Create(ByVal Name As String, ByVal DataSource As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        DataBand = New DataBand
        DataBand.Name = Name
        DataBand.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        DataBand.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        ' A name path such as "DataSet.Table"; its first part matches the name under which
        ' Auto_Rep_Cretae, Design and Preview add SqlD_Set to Rep_Generator.
        DataBand.DataSource = DataSource
        Page.Controls.Add(DataBand)

        Return True
    End Function
    Function Detail_Create(ByVal Name As String, ByVal Style1 As String, ByVal Style2 As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        Detail = New Detail
        Detail.Name = Name
        Detail.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Detail.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        ' CanGrow and CanShrink let each row's height follow its content.
        Detail.CanGrow = True
        Detail.CanShrink = True
        ' Builds a script expression; for band "DataBand1" with "bb" and "aa" it reads
        ' DataBand1.LineNumber%2==0?"bb":"aa", so rows with an even line number take Style1 and
        ' odd rows Style2.
        Detail.DataBindings.Add(New ReportDataBinding("StyleName", DataBand.Name & ".LineNumber%2==0?" & """" & Style1 & """" & ":" & """" & Style2 & """"))
        DataBand.Controls.Add(Detail)

        Return True
    End Function
    ''' <summary>
    ''' Same as the overload above without the alternating style binding, so rows keep whatever
    ''' style their text boxes carry.
    ''' </summary>
    Function Detail_Create(ByVal Name As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        Detail = New Detail
        Detail.Name = Name
        Detail.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Detail.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Detail.CanGrow = True
        Detail.CanShrink = True
        DataBand.Controls.Add(Detail)

        Return True
    End Function
    Function PageFooter_Create(ByVal Name As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        PageFooter = New PageFooter
        PageFooter.Name = Name
        PageFooter.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        PageFooter.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Page.Controls.Add(PageFooter)

        Return True
    End Function
    Function Footer_Create(ByVal Name As String, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0) As Boolean
        Footer = New Footer
        Footer.Name = Name
        Footer.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Footer.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        DataBand.Controls.Add(Footer)

        Return True
    End Function
    ''' <summary>
    ''' IsField selects a data binding instead of literal text, and AddTo, compared
    ''' case-insensitively, picks the container; an unknown AddTo returns False and leaves the box
    ''' unattached.
    ''' </summary>
    Function TextBox_Create(ByVal Name As String, ByVal Value As String, ByVal IsField As Boolean, ByVal AddTo As String, ByVal TextAlgin As System.Drawing.ContentAlignment, _
        ByVal RightToLeft As System.Windows.Forms.RightToLeft, Optional ByVal StyleName As String = "", Optional ByVal Location_X As Single = 0, Optional ByVal Location_Y As Single = 0, _
        Optional ByVal Size_X As Single = 0, Optional ByVal Size_Y As Single = 0) As Boolean

        TextBox = New NineRays.Reporting.DOM.TextBox
        TextBox.Name = Name

        TextBox.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)


        TextBox.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        TextBox.TextAlign = TextAlgin
        TextBox.RightToLeft = RightToLeft
        TextBox.CanGrow = True
        TextBox.CanShrink = True

        ' An empty StyleName leaves the box's style unset.
        If StyleName <> "" Then TextBox.StyleName = StyleName


        If IsField Then
            ' Because Or evaluates every operand, Detail must exist for any field text box. Three
            ' forms are bound as written: the page-number string from Auto_Rep_Cretae,
            ' Document.Description, and a detail-band Sum matched by prefix; with Detail named
            ' "Detail1", Mid takes the first 7 + 5 = 12 characters and compares them with
            ' "Detail1.Sum(".
            If Value = """ صفحه ""+ PageNumber + "" از "" + PageCount + "" صفحه """ Or Value = "Document.Description" Or Mid(Value, 1, Len(Detail.Name) + 5) = Detail.Name & ".Sum(" Then
                TextBox.DataBindings.Add(New ReportDataBinding("Value", Value))
                ' DoublePass is switched on whenever one of these expressions is bound and stays
                ' on for this document.
                Doc.DoublePass = True
            Else
                ' Any other value is taken as a column name, so "Price" becomes
                ' DataBand1["Price"].
                TextBox.DataBindings.Add(New ReportDataBinding("Value", DataBand.Name & "[""" & Value & """]"))
            End If

        Else
            ' Shown as fixed text with no binding.
            TextBox.Text = Value
        End If

        Select Case LCase(AddTo)
            Case "databand"
                DataBand.Controls.Add(TextBox)
            Case "header"
                Header.Controls.Add(TextBox)
            Case "footer"
                Footer.Controls.Add(TextBox)
            Case "detail"
                Detail.Controls.Add(TextBox)
            Case "page"
                Page.Controls.Add(TextBox)
            Case "pageheader"
                PageHeader.Controls.Add(TextBox)
            Case "pagefooter"
                PageFooter.Controls.Add(TextBox)
            Case Else
                Return False
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Uses the same AddTo routing as TextBox_Create, with sizes in whole millimetres;
    ''' Image.FromFile loads the image at once, so a missing or unreadable file throws before
    ''' anything is attached.
    ''' </summary>
    Function PictureBox_Create(ByVal Name As String, ByVal FileName As String, ByVal AddTo As String, Optional ByVal SizeMode As PictureSizeMode = PictureSizeMode.Normal, Optional ByVal Location_X As Integer = 0, Optional ByVal Location_Y As Integer = 0, Optional ByVal Size_X As Integer = 0, Optional ByVal Size_Y As Integer = 0)
        Dim PB As New Picture
        PB.Name = Name
        PB.Image = Image.FromFile(FileName)
        PB.SizeMode = SizeMode
        PB.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)

        PB.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Select Case LCase(AddTo)
            Case "databand"
                DataBand.Controls.Add(PB)
            Case "header"
                Header.Controls.Add(PB)
            Case "footer"
                Footer.Controls.Add(PB)
            Case "detail"
                Detail.Controls.Add(PB)
            Case "page"
                Page.Controls.Add(PB)
            Case "pageheader"
                PageHeader.Controls.Add(PB)
            Case "pagefooter"
                PageFooter.Controls.Add(PB)
            Case Else
                Return False
        End Select
        Return True
    End Function
    Function Shape_Create(ByVal Name As String, ByVal Kind As Byte, ByVal AddTo As String, ByVal Location_X As Integer, ByVal Location_Y As Integer, ByVal Size_X As Integer, ByVal Size_Y As Integer)
        Dim oShape As New Shape
        oShape.Name = Name
        ' Kind 1 to 10 selects the shape; any other value leaves ShapeStyle unassigned by this
        ' method.
        Select Case Kind
            Case 1
                oShape.ShapeStyle = New ArrowShape
            Case 2
                oShape.ShapeStyle = New DiamondShape
            Case 3
                oShape.ShapeStyle = New EllipseShape
            Case 4
                oShape.ShapeStyle = New LineShape
            Case 5
                oShape.ShapeStyle = New ParallelogramShape
            Case 6
                oShape.ShapeStyle = New RectangleShape
            Case 7
                oShape.ShapeStyle = New RectTriangleShape
            Case 8
                oShape.ShapeStyle = New RoundRectangleShape
            Case 9
                oShape.ShapeStyle = New StarShape
            Case 10
                oShape.ShapeStyle = New TriangleShape
        End Select
        oShape.Location = New Vector(Location_X, Location_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)

        oShape.Size = New Vector(Size_X, Size_Y).ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
        Select Case LCase(AddTo)
            Case "databand"
                DataBand.Controls.Add(oShape)
            Case "header"
                Header.Controls.Add(oShape)
            Case "footer"
                Footer.Controls.Add(oShape)
            Case "detail"
                Detail.Controls.Add(oShape)
            Case "page"
                Page.Controls.Add(oShape)
            Case "pageheader"
                PageHeader.Controls.Add(oShape)
            Case "pagefooter"
                PageFooter.Controls.Add(oShape)
            Case Else
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Builds an integrated-security connection from SystemName, DataSource and DataBase, runs cmd
    ''' into SqlD_Set, and returns the index of the last column, so a four-column result returns 3.
    ''' </summary>
    Function Con_Fill(ByVal cmd As String) As Int32
        SqlCon = New SqlConnection("workstation id=" & Me.SystemName & ";packet size=4096;integrated security=SSPI;data source=" & Chr(34) & Me.DataSource & Chr(34) & ";persist security info=False;initial catalog=" & Chr(34) & Me.DataBase & Chr(34))
        ' The Finally below closes the connection after the fill even when the query throws; a
        ' failure to open throws before the adapter is created.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlD_Adapter As New SqlDataAdapter(cmd, SqlCon)
        ' Reset clears tables from the previous query, so Tables(0) holds this query's result
        ' rather than a leftover one.
        SqlD_Set.Reset()
        Try
            SqlD_Adapter.Fill(SqlD_Set)
        Finally
            SqlCon.Close()
        End Try
        Return SqlD_Set.Tables(0).Columns.Count - 1
    End Function
    ' Auto Design Report
    Public Function Auto_Rep_Cretae(ByVal Field As String, ByVal Table As String, ByVal Article_without_where As String, Optional ByVal FileSaveAs As String = "") As Boolean
        ' Field "Name, Price", Table "Items" and filter "Price > 10" give select Name, Price from
        ' Items where Price > 10; an empty filter drops the where clause.
        Dim Q01 As String = "select " & Field & " from " & Table
        If Article_without_where <> "" Then Q01 = Q01 & " where " & Article_without_where
        '-------------------- Set the data set 
        Con_Fill(Q01)
        ' Registers the filled DataSet under "DataSet", the name that DataBand1's "DataSet.Table"
        ' source refers to.
        Rep_Generator.DataSources.Add("DataSet", SqlD_Set)
        '---------------- Ceate The Report 
        Doc_Create("Doc1")
        ''--------- Create the Default Style
        CreateStyle("aa", Color.White, Color.Black, "tahoma", 9)
        ' "aa" and "bb" are the alternating row styles, and "bb" also styles the page.
        CreateStyle("bb", Color.GhostWhite, Color.Black, "tahoma", 9)

        ''--------- Create the Page
        Page_Create("Page1", "bb")
        ' Band positions and sizes are in millimetres; the detail row below is 210 mm wide and 5
        ' mm high.
        PageHeader_Create("PageHeader1", 0, 5, 210, 15)
        DataBand_Create("DataBand1", "DataSet.Table", 0, 25, 210, 40)
        ' "dd" is the bold 16-point title style.
        CreateStyle("dd", Color.White, Color.Black, "tahoma", 16, FontStyle.Bold)
        If Style Then
            Detail_Create("Detail1", "bb", "aa", 0, 15, 210, 5)
        Else
            Detail_Create("Detail1", 0, 15, 210, 5)
        End If
        ' "cc" is the column caption style, filled with the system ActiveBorder colour.
        CreateStyle("cc", Color.FromName("ActiveBorder"), Color.Black, "tahoma", 10)

        ' Last index of the result columns, the same value Con_Fill returns.
        Dim Column_Count As Integer = SqlD_Set.Tables(0).Columns.Count - 1
        Dim Page_Width As Single
        Dim Column_Size_Sum As Integer
        ' Seve Box Size
        Dim Column_Size(Column_Count + 1) As Byte
        ' Seve Sume Size
        Dim Sum_Temp As Integer
        '
        Dim j As Int32
        '
        Dim Column_Name As String
        'Create Page Size
        Page_Width = Unit.Convert(Page.Size.Width, Unit.InternalUnit, Unit.Millimeter)

        '------------  Set Title
        If LCase(TitleShowOn) = "pageheader" And Title <> "" Then
            ' The title box is placed at half the page width with no size given, relying on
            ' CanGrow to fit the text.
            TextBox_Create("lblTitle", Title, False, "pageheader", ContentAlignment.MiddleCenter, Windows.Forms.RightToLeft.Inherit, "dd", (Page_Width) / 2, -5, , )

        ElseIf LCase(TitleShowOn) = "header" And Title <> "" Then
            ' A header band is created only for this title placement; it is attached to DataBand1,
            ' so it has to follow DataBand_Create.
            Header_Create("header", 0, 0, 0, 0)
            TextBox_Create("lblTitle", Title, False, "header", ContentAlignment.MiddleCenter, Windows.Forms.RightToLeft.Inherit, "dd", (Page_Width) / 2, -19, , )
        End If
        '-----------------------
        Column_Size_Sum = ((Page_Width - 20) - Column_Size_Sum) \ (Column_Count + 1)
        ' The printable width, page less 20 mm, is split evenly with integer division, and the
        ' first box ends 10 mm from the right edge; for a 210 mm page and four columns each box is
        ' 190 \ 4 = 47 mm wide and the first starts at 210 - 10 - 47 = 153.
        Sum_Temp = Page_Width - 10 - (Column_Size_Sum + Column_Size(0))

        ' Columns are laid out right to left, each iteration stepping the x position left by one
        ' box width, so the example gives 153, 106, 59 and 12; caption j goes into the page header
        ' at y 10.5 and its bound field into the detail row at the same x.
        For j = 0 To Column_Count
            Column_Name = SqlD_Set.Tables(0).Columns(j).ColumnName
            If Style Then
                ' Names use the 1-based column number; Str adds a leading space for positive
                ' numbers, which Trim removes, giving lblBox1 and TextBox1.
                TextBox_Create("lblBox" & Str(j + 1).Trim, ColumnsCaption(j), False, "pageheader", ContentAlignment.MiddleCenter, RightToLeft.No, "cc", Sum_Temp, 10.5, Column_Size_Sum, 6)
                ' Passing the column name with IsField True binds DataBand1["column"].
                TextBox_Create("TextBox" & Str(j + 1).Trim, Column_Name, True, "detail", ContentAlignment.MiddleLeft, RightToLeft.Yes, "", Sum_Temp, 0, Column_Size_Sum, 5)
            Else
                ' Without Style, captions are right-to-left and detail cells get "aa", since no
                ' alternating binding exists.
                TextBox_Create("lblBox" & Str(j + 1).Trim, ColumnsCaption(j), False, "pageheader", ContentAlignment.MiddleCenter, RightToLeft.Yes, "cc", Sum_Temp, 10.5, Column_Size_Sum, 6)
                TextBox_Create("TextBox" & Str(j + 1).Trim, Column_Name, True, "detail", ContentAlignment.MiddleLeft, RightToLeft.Yes, "aa", Sum_Temp, 0, Column_Size_Sum, 5)
            End If
            Sum_Temp = Sum_Temp - (Column_Size(j + 1) + Column_Size_Sum)

        Next

        ' "ee" is the small 8-point style for the description and page-number boxes.
        CreateStyle("ee", Color.FromName("ActiveBorder"), Color.Black, "tahoma", 8)
        Dim S1 As String
        ''-------------------------------------------
        If Description <> "" Then
            ' Bound to Document.Description, one of the expressions TextBox_Create binds as
            ' written, which also enables DoublePass.
            TextBox_Create("Description1", "Document.Description", True, "pageheader", ContentAlignment.MiddleLeft, RightToLeft.Yes, "ee", Page_Width - 5, -7, , )

        End If
        If ShowPageNumber Then
            ' Footer 5 mm high at y 70.
            PageFooter_Create("PageFooter1", 0, 70, 0, 5)
            ' Script expression joining PageNumber and PageCount with fixed text; TextBox_Create
            ' recognises this exact string, so both copies must match character for character.
            S1 = """ صفحه ""+ PageNumber + "" از "" + PageCount + "" صفحه """
            TextBox_Create("PageNumber1", S1, True, "pagefooter", ContentAlignment.MiddleLeft, RightToLeft.Yes, "ee", Page_Width - 10)
        End If
        ' Saves only when FileSaveAs is non-empty; Design or Preview can still show the built Doc
        ' either way.
        Save(FileSaveAs)
        Return True
    End Function
    ' Pasive Method for Create Aggregate
    Public Function Aggregate_Cretae_Value_ForTextBox(ByVal Section As String, ByVal Value As String) As String
        ' Prefixes the section band's name to Value, so ("detail", ".Sum(Price)") gives
        ' "Detail1.Sum(Price)", which TextBox_Create binds as written when passed as a field.
        Select Case LCase(Section)
            Case "databand"
                Return DataBand.Name & Value
            Case "header"
                Return Header.Name & Value
            Case "footer"
                Return Footer.Name & Value
            Case "detail"
                Return Detail.Name & Value
            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' The column name is wrapped as DataBand1["column"]; the aggregate is added to the chosen
    ''' section and returned, while an unknown section exits returning Nothing and leaves it
    ''' unattached.
    ''' </summary>
    Public Function Aggregate_Cretae(ByVal Section As String, ByVal Name As String, ByVal Expression As String) As Aggregate

        Dim oAggr As New Aggregate

        oAggr.Name = Name
        oAggr.Expression = DataBand.Name & "[""" & Expression & """]"
        Select Case LCase(Section)
            Case "databand"
                DataBand.Aggregates.Add(oAggr)
            Case "header"
                Header.Aggregates.Add(oAggr)
            Case "footer"
                Footer.Aggregates.Add(oAggr)
            Case "detail"
                Detail.Aggregates.Add(oAggr)
            Case Else
                Exit Function
        End Select

        Return (oAggr)
         
    End Function
    Public Function AggregateGroup_Cretae(ByVal Expression As String)
        Dim oAggrGroup As New AggregateGroup
        oAggrGroup.Expression = Expression
    End Function
    ' Design The Report
    Public Sub Design(Optional ByVal FilePath As String = "")

        ' An empty path uses the in-memory Doc built by this class.
        If FilePath = "" Then
            Rep_Generator.Template = Me.Doc
        Else
            ' Mid from Len - 3 takes the last four characters, so "sales" becomes "sales.rst"
            ' while "Sales.RST" is kept as is.
            If Len(FilePath) > 4 AndAlso LCase(Mid(FilePath, Len(FilePath) - 3)) = ".rst" Then
            Else
                FilePath = FilePath & ".rst"
            End If
            ' A loaded template gets the DataSet from the last Con_Fill, and DataBand_Create then
            ' rebuilds the DataBand field on the current Page.
            Rep_Generator.LoadTemplate(FilePath)
            Rep_Generator.DataSources.Add("DataSet", SqlD_Set)
            DataBand_Create("DataBand1", "DataSet.Table", 0, 0, 0, 0)
        End If

        ' Opens the designer on whichever template was set above.
        Rep_Generator.DesignTemplate()

    End Sub
    ' Preview Report
    Public Sub Preview(ByVal Form As Form, Optional ByVal FilePath As String = "")
        Dim Rep_Viewer As PreviewForm
        If FilePath = "" Then
            Rep_Generator.Template = Me.Doc
        Else
            If Len(FilePath) > 4 AndAlso LCase(Mid(FilePath, Len(FilePath) - 3)) = ".rst" Then
            Else
                FilePath = FilePath & ".rst"
            End If
            Rep_Generator.LoadTemplate(FilePath)
            Rep_Generator.DataSources.Add("DataSet", SqlD_Set)
            DataBand_Create("DataBand1", "DataSet.Table", 0, 0, 0, 0)
        End If

        Rep_Viewer = New PreviewForm(Rep_Generator)
        ' Prepare runs before the dialog is shown; ShowDialog blocks until the viewer is closed,
        ' and Dispose then releases the form.
        Rep_Generator.Prepare()
        Rep_Viewer.WindowState = FormWindowState.Maximized
        Rep_Viewer.ShowDialog(Form)
        Rep_Viewer.Dispose()
    End Sub
    'Save
    Private Function Save(ByVal FileSaveAs As String)
        ' Returns False without saving for an empty name; otherwise the same .rst suffix rule as
        ' Design applies.
        If FileSaveAs = "" Then Return False
        If Len(FileSaveAs) > 4 AndAlso LCase(Mid(FileSaveAs, Len(FileSaveAs) - 3)) = ".rst" Then
        Else
            FileSaveAs = FileSaveAs & ".rst"
        End If
        ' The template is pointed at the current Doc before saving, replacing any template that
        ' Design or Preview had loaded.
        Rep_Generator.Template = Me.Doc
        Rep_Generator.SaveTemplate(FileSaveAs)
        Return True
    End Function
End Class
