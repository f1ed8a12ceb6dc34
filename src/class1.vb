Public Class class1
#Region "global structs"

    ''' <summary>
    ''' Holds the server clock's date and time parts as strings; GetSQLDateTime fills it and
    ''' shamsitoday turns the parts back into numbers with CInt and Val.
    ''' </summary>
    Public Structure MyDateTime
        Dim year, month, day, hour, minute, second As String
    End Structure

    ''' <summary>
    ''' Values index straight into CheckKindsF, so the enum and the label array must stay in the
    ''' same order, with None mapping to the empty label.
    ''' </summary>
    Enum CheckKinds
        None = 0
        Daryaftani = 1
        Pardakhtani = 2
    End Enum
    Public Shared CheckKindsF() As String = {"", "دريافتني", "پرداختني"}
    Enum CheckStates
        None = 0
        VosolNashode = 1
        VosolShode = 2
    End Enum
    ''' <summary>
    ''' Indexed directly by CheckStates value in GetCheckState, which guards the index range.
    ''' </summary>
    Public Shared CheckStatesF() As String = {"", "وصول نشده", "وصول شده"}

    ''' <summary>
    ''' Mapped to display titles by GetFactorkindText; None and any value outside the five kinds
    ''' give an empty string.
    ''' </summary>
    Enum FactorKinds
        None = 0
        Forosh = 1
        Kharid = 2
        B_Forosh = 3
        B_Kharid = 4
        Pish = 5
    End Enum

    ''' <summary>
    ''' The member name, not its number, is used as a column name of the langtext table in
    ''' setformtext, so renaming a member changes the column that gets queried.
    ''' </summary>
    Enum lang
        english = 1
        farsi = 2
        arabic = 3
        kurdish = 4
    End Enum

    ''' <summary>
    ''' Selects the message box style in msg; only delete, warning and Confirm ask a Yes/No question
    ''' and can return True.
    ''' </summary>
    Enum MsgKind
        information = 1
        delete = 2
        warning = 3
        [error] = 4
        Confirm = 5
    End Enum
    ''' <summary>
    ''' getmenutext gives each kind its caption; separator has no case there, so it gets Nothing.
    ''' </summary>
    Enum MenuKind
        [separator] = 0
        [edit] = 1
        [select] = 2
        [delete] = 3
        [new] = 4
        [return] = 5
        cancel = 6
        save = 7
        print = 8
        newrow = 9
        delrow = 10
        insrow = 11
    End Enum
    Enum FormMode
        none = 0
        browse = 1
        [edit] = 2
        [new] = 3
    End Enum

    ''' <summary>
    ''' The value indexes LogKindCh to get the one-letter kind written to userlog, so Insert, Update
    ''' and Delete become I, U and D.
    ''' </summary>
    Enum LogKind
        None = 0
        Insert = 1
        Update = 2
        [Delete] = 3
    End Enum
    ''' <summary>
    ''' Passed to the getrow callback by PrintPageByRow to ask for a header, detail or footer row.
    ''' </summary>
    Enum ReportRowKind
        header = 1
        detail = 2
        footer = 3
    End Enum


    ''' <summary>
    ''' Read by printstring; Left has no branch there, so such content is drawn from the cell's left
    ''' edge with the default text direction.
    ''' </summary>
    Enum CellAlign
        Right = 1
        Left = 2
        Center = 3
        Vertical = 4
    End Enum
    ''' <summary>
    ''' Member names must equal SQL Server type names in lower case, because GetTableStruct turns
    ''' the sp_columns TYPE_NAME into this enum with Enum.Parse.
    ''' </summary>
    Enum FieldType
        none = 0
        nchar = 1
        nvarchar = 2
        [int] = 3
        [numeric] = 4
        [bit] = 5
    End Enum


    ''' <summary>
    ''' Bit flags tested one at a time in printstring when hasborder is False; all (15) is the four
    ''' side bits together.
    ''' </summary>
    Enum cellborder
        none = 0
        top = 1
        left = 2
        right = 4
        buttom = 8
        all = 15
    End Enum

    ''' <summary>
    ''' One printed cell: percent is its share of the margin width and st or image its content; xper
    ''' and yper are read only by PrintSec for section layouts.
    ''' </summary>
    Structure ReportCell
        Dim st As String
        Dim percent As Single
        Dim cellfont As Font
        Dim align As CellAlign
        Dim forecolor As SolidBrush
        Dim backcolor As Color
        Dim bordercolor As Color
        Dim hasborder As Boolean
        Dim image As Image
        Dim xper As Single
        Dim yper As Single
        Dim borderlines As cellborder
        Dim nowrap As Boolean

        ''' <summary>
        ''' Row-layout constructor. Colours are looked up by name with Color.FromName, and the
        ''' default font is captured at construction, so a font that report() swaps in later does
        ''' not reach cells already built.
        ''' </summary>
        Sub New(ByVal percent As Integer, ByVal st As String, Optional ByVal align As CellAlign = CellAlign.Right, Optional ByVal cellfont As Font = Nothing, Optional ByVal forecolor As String = "Black", Optional ByVal backcolor As String = "White", Optional ByVal hasborder As Boolean = True, Optional ByVal bordercolor As String = "Black", Optional ByVal imagefile As String = "", Optional ByVal nowrap As Boolean = False)
            Me.st = st
            Me.percent = percent
            Me.cellfont = IIf(cellfont Is Nothing, ReportDefaultFont, cellfont)
            Me.align = align
            Me.forecolor = New SolidBrush(Color.FromName(forecolor))
            Me.backcolor = Color.FromName(backcolor)
            Me.bordercolor = Color.FromName(bordercolor)
            Me.hasborder = hasborder
            Me.nowrap = nowrap
            ' An image replaces the text when the cell is drawn; Image.FromFile throws when the
            ' path does not exist.
            If imagefile <> "" Then
                Me.image = Image.FromFile(imagefile)
            Else
                Me.image = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Section-layout constructor; raised picks the bold default font when no font is given,
        ''' and borderlines and nowrap keep their default values.
        ''' </summary>
        Sub New(ByVal hasborder As Boolean, ByVal xper As Single, ByVal yper As Single, ByVal percent As Integer, ByVal st As String, Optional ByVal align As CellAlign = CellAlign.Right, Optional ByVal cellfont As Font = Nothing, Optional ByVal raised As Boolean = False, Optional ByVal imagefile As String = "", Optional ByVal forecolor As String = "Black", Optional ByVal backcolor As String = "White", Optional ByVal bordercolor As String = "Black")
            Me.st = st
            Me.percent = percent
            ' Stores the complement so PrintSec can use xper as the cell's right edge: a caller
            ' value of 20 becomes 80, putting the right edge 80 percent across the margin width,
            ' while 0 stays 0.
            Me.xper = IIf(xper > 0, 100 - xper, 0)
            Me.yper = yper
            If raised Then
                Me.cellfont = IIf(cellfont Is Nothing, ReportDefaultFontB, cellfont)
            Else
                Me.cellfont = IIf(cellfont Is Nothing, ReportDefaultFont, cellfont)
            End If
            Me.align = align
            Me.forecolor = New SolidBrush(Color.FromName(forecolor))
            Me.backcolor = Color.FromName(backcolor)
            Me.bordercolor = Color.FromName(bordercolor)
            Me.hasborder = hasborder
            If imagefile <> "" Then
                Me.image = Image.FromFile(imagefile)
            Else
                Me.image = Nothing
            End If
        End Sub
    End Structure
    ''' <summary>
    ''' Column spec for filldatagrid and filldatagridnew; percent is the share of the grid's usable
    ''' width and format is the format string handed to DataGridTextBoxColumn.
    ''' </summary>
    Structure GridColumn
        Dim field, title As String
        Dim percent As Integer
        Dim visible As Boolean
        Dim format As String

        Sub New(ByVal field As String, Optional ByVal title As String = "", Optional ByVal percent As Integer = 0, Optional ByVal format As String = "")
            Me.field = field
            Me.title = title
            Me.percent = percent
            Me.format = format
        End Sub
    End Structure
    ''' <summary>
    ''' Column definition used by DefTable, CreateTable and MatchFieldStruc to create, compare and
    ''' alter SQL Server columns.
    ''' </summary>
    Structure FieldDef
        Dim [name] As String
        Dim [type] As FieldType
        Dim size, scale As Integer
        Dim [default] As String

        Sub New(ByVal [name] As String, ByVal [type] As FieldType, Optional ByVal size As Integer = 0, Optional ByVal scale As Integer = 0, Optional ByVal defaultoncreateonly As String = "")
            Me.name = name
            Me.type = type
            ' bit and int get fixed sizes so they compare equal with GetTableStruct, which reports
            ' int as 4; numeric given size 0 gets precision 18.
            Select Case Me.type
                Case FieldType.bit
                    Me.size = 1
                Case FieldType.int
                    Me.size = 4
                Case FieldType.numeric
                    Me.size = IIf(size = 0, 18, size)
                Case Else
                    Me.size = size
            End Select
            Me.scale = scale
            ' Without an explicit default, int, bit and numeric get (0) and the text types get
            ' (''), already in the parenthesised form pasted after DEFAULT; type none gets no
            ' default at all.
            If defaultoncreateonly = "" Then
                Select Case Me.type
                    Case FieldType.int, FieldType.bit, FieldType.numeric
                        Me.default = "(0)"
                    Case FieldType.nvarchar, FieldType.nchar
                        Me.default = "('')"
                End Select
            Else
                Me.default = defaultoncreateonly
            End If

        End Sub
        ''' <summary>
        ''' Builds the column clause for CREATE and ALTER TABLE; an nvarchar field title of size 50
        ''' gives title nvarchar(50) COLLATE SQL_Latin1_General_CP1256_CI_AS NULL DEFAULT (''), and
        ''' type none returns an empty string.
        ''' </summary>
        Function GetDef(Optional ByVal withdefault As Boolean = True) As String
            Dim st As String = Me.name & " "
            Select Case Me.type
                Case FieldType.nvarchar
                    ' Every text column is created nullable with the same collation that
                    ' DefDatabase gives a new database.
                    st &= "nvarchar(" & zstr(Me.size.ToString) & ") COLLATE SQL_Latin1_General_CP1256_CI_AS NULL"
                Case FieldType.nchar
                    st &= "nchar(" & zstr(Me.size.ToString) & ") COLLATE SQL_Latin1_General_CP1256_CI_AS NULL"
                Case FieldType.int
                    st &= "int NULL"
                Case FieldType.numeric
                    ' Numeric columns become numeric (precision,scale), e.g. size 18 and scale 2
                    ' give numeric (18,2) NULL.
                    st &= "numeric (" & zstr(Me.size.ToString) & "," & zstr(Me.scale.ToString) & ") NULL"
                Case FieldType.bit
                    st &= "bit NULL"
                Case Else
                    Return ""
            End Select
            ' DefTable asks for the clause without DEFAULT when it alters a column, and then adds
            ' the default as a separately named constraint.
            If withdefault Then
                st &= " DEFAULT " & Me.[default]
            End If
            Return st
        End Function
    End Structure
#End Region
#Region "shared vars"

    ''' <summary>
    ''' Shared report fonts; report() may replace ReportDefaultFont for the length of one print job
    ''' and then restores a copy of the previous one.
    ''' </summary>
    Public Shared ReportDefaultFont As Font = New Font("Tahoma", 9)
    Public Shared ReportDefaultFontB As Font = New Font("Tahoma", 9, FontStyle.Bold)
    Public Shared FormDefaultFont As Font = New Font("Tahoma", 8)
    Public Shared FormDefaultFontSmall As Font = New Font("Tahoma", 7)
    ''' <summary>
    ''' Current user code, used to name per-user option files, in every log row and in access
    ''' checks; it starts at 1.
    ''' </summary>
    Public Shared Currentusercode As Integer = 1
    ''' <summary>
    ''' GetAccess grants everything when this equals admin ignoring case; the initial value is
    ''' twenty spaces.
    ''' </summary>
    Public Shared Currentusername As String = Space(20)
    Public Shared Currentusertitle As String = Space(20)

    ''' <summary>
    ''' sqlcon and sqlcom serve the open-run-close helpers through initconnection; scancon and
    ''' scancom with reader dr0 serve scanrecords and scan1record, and scancon1 and scancom1 with
    ''' dr1 serve their nested mode, so an outer scan can stay open while an inner query runs.
    ''' </summary>
    Public Shared sqlcon As System.Data.SqlClient.SqlConnection = New SqlClient.SqlConnection
    Public Shared scancon As System.Data.SqlClient.SqlConnection = New SqlClient.SqlConnection
    Public Shared scancon1 As System.Data.SqlClient.SqlConnection = New SqlClient.SqlConnection
    Public Shared sqlcom As System.Data.SqlClient.SqlCommand = New SqlClient.SqlCommand
    Public Shared scancom As System.Data.SqlClient.SqlCommand = New SqlClient.SqlCommand
    Public Shared scancom1 As System.Data.SqlClient.SqlCommand = New SqlClient.SqlCommand
    Public Shared dr0, dr1 As SqlClient.SqlDataReader

    ''' <summary>
    ''' Shared page setup dialog; report() copies its printer settings to each document when
    ''' GlobalPageSetting is on, so one setup applies to every report.
    ''' </summary>
    Public Shared psd As PageSetupDialog = New PageSetupDialog
    ''' <summary>
    ''' Chooses the langtext column read by setformtext and the RightToLeft setting it applies to
    ''' forms.
    ''' </summary>
    Public Shared currentlang As lang = lang.farsi
    Public Shared AuthorSt1 As String = "سيستم جامع اطلاعاتي مشتركين آبفا - محصول مشترك شركتهاي نمونه يك و نمونه دو"
    Public Shared AuthorSt2 As String = "سيستم جامع اطلاعاتي مشتركين آبفا"

    ''' <summary>
    ''' Read by getconstring; the retry prompt in initconnection writes a new server name into
    ''' sqlserver.
    ''' </summary>
    Public Shared sqlserver As String
    Public Shared dbname As String

    Public Shared newline As String = Chr(13) & Chr(10)
    ''' <summary>
    ''' Last dates picked in GetDate, stored between calls in save form yyyymmdd and turned into
    ''' display form before the dialog shows them again.
    ''' </summary>
    Public Shared DefDate1, DefDate2 As String
    ''' <summary>
    ''' A shom value is MaxShomAllLen (16) characters made of levels of MaxShomLen (4) characters,
    ''' so it has at most four levels; MaxTableFields bounds the field arrays and MaxControlLen is
    ''' the width of the control-code suffix.
    ''' </summary>
    Public Shared MaxShomLen As Integer = 4
    Public Shared MaxShomAllLen As Integer = 16
    Public Shared MaxTableFields As Integer = 500
    Public Shared MaxControlLen As Integer = 4
#End Region
    ''' <summary>
    ''' Normalises an options file name in place: lower-cases it and appends .xml unless .xml occurs
    ''' after the first character, so Options becomes options.xml and user1.xml is left as it is.
    ''' </summary>
    Public Sub setfilename(ByRef fn As String)
        fn = fn.ToLower
        If fn.IndexOf(".xml") <= 0 Then
            fn &= ".xml"
        End If
    End Sub

#Region "xml variables"

    ''' <summary>
    ''' Dataset with one VarBank table of varname and varvalue; each public accessor reloads it from
    ''' disk first, so it only ever reflects the last file touched.
    ''' </summary>
    Private OptionsDataset As DataSet = Nothing

    ''' <summary>
    ''' Loads the file into a fresh dataset, first creating it with a seed row when it is missing;
    ''' XmlResolver is cleared so the reader resolves no external resources.
    ''' </summary>
    Private Sub InitXMLOptions(ByVal Filename As String)
        setfilename(Filename)
        If Not IO.File.Exists(Filename) Then
            CreatexmlOptionsFile(Filename)
        End If
        Dim fs As IO.FileStream = New IO.FileStream(Filename, IO.FileMode.Open)
        Dim reader As Xml.XmlTextReader = New Xml.XmlTextReader(fs)
        reader.XmlResolver = Nothing
        Me.OptionsDataset = New DataSet
        Me.OptionsDataset.ReadXml(reader)
        reader.Close()
    End Sub
    ''' <summary>
    ''' Per-user variant: the file name is User plus the current user code, so user 3 writes
    ''' user3.xml.
    ''' </summary>
    Public Sub setvarP(ByVal VarName As String, ByVal VarValue As String)
        setvar(VarName, VarValue, "User" & Trim(Currentusercode))
    End Sub
    Public Function getvarP(ByVal VarName As String) As String
        Return getvar(VarName, "User" & Trim(Currentusercode), "")
    End Function
    ''' <summary>
    ''' Read-modify-write of one variable: delxmlvar reloads the file, removes the first row with
    ''' that name and saves, then the new row is added to that reloaded dataset and saved again, so
    ''' setvar replaces the value rather than adding a second row.
    ''' </summary>
    Public Sub setvar(ByVal VarName As String, ByVal VarValue As String, Optional ByVal Filename As String = "options")
        setfilename(Filename)

        InitXMLOptions(Filename)
        delxmlvar(VarName, Filename)
        Dim newrow As DataRow = OptionsDataset.Tables("VarBank").NewRow
        newrow("varname") = VarName
        newrow("varvalue") = VarValue
        OptionsDataset.Tables("VarBank").Rows.Add(newrow)
        saveoptions(Filename)
    End Sub
    ''' <summary>
    ''' AcceptChanges commits pending adds and deletes before writing, and FileMode.Create truncates
    ''' the file, so it ends up holding exactly the current rows in UTF-8.
    ''' </summary>
    Private Sub saveoptions(ByVal Filename As String)
        setfilename(Filename)
        OptionsDataset.AcceptChanges()
        Dim fs As IO.FileStream = New IO.FileStream(Filename, IO.FileMode.Create)
        Dim writer As Xml.XmlTextWriter = New Xml.XmlTextWriter(fs, System.Text.Encoding.UTF8)
        Me.OptionsDataset.WriteXml(writer)
        fs.Close()
    End Sub
    ''' <summary>
    ''' Takes the first row whose name matches ignoring case and outer spaces. The default is used
    ''' whenever the stored value counts as empty, which includes a stored 0: getvar("x", , "5")
    ''' returns 5 when x holds 0.
    ''' </summary>
    Public Function getvar(ByVal VarName As String, Optional ByVal Filename As String = "options", Optional ByVal defaultvalue As String = "") As String
        setfilename(Filename)
        InitXMLOptions(Filename)
        Dim i As Integer
        Dim ret As String = ""
        For i = 0 To OptionsDataset.Tables("VarBank").Rows.Count - 1
            If Trim(OptionsDataset.Tables("VarBank").Rows(i)("varname").ToString.ToLower) = Trim(VarName.ToLower) Then
                ret = OptionsDataset.Tables("VarBank").Rows(i)("varvalue")
                Exit For
            End If
        Next
        If empty(ret) And Not empty(defaultvalue) Then ret = defaultvalue
        Return ret
    End Function
    ''' <summary>
    ''' Unlike getvar, compares names without trimming; it deletes only the first match and rewrites
    ''' the file even when no row matched.
    ''' </summary>
    Private Function delxmlvar(ByVal VarName As String, ByVal Filename As String)
        setfilename(Filename)
        InitXMLOptions(Filename)
        Dim i As Integer
        For i = 0 To OptionsDataset.Tables("VarBank").Rows.Count - 1
            If OptionsDataset.Tables("VarBank").Rows(i)("varname").ToString.ToLower = VarName.ToLower Then
                OptionsDataset.Tables("VarBank").Rows(i).Delete()
                Exit For
            End If
        Next
        saveoptions(Filename)
    End Function
    ''' <summary>
    ''' Creates the VarBank table with two string columns and a placeholder row, then saves it so
    ''' InitXMLOptions always reads a file with the expected schema.
    ''' </summary>
    Private Sub CreatexmlOptionsFile(ByVal Filename As String)
        setfilename(Filename)
        Dim tbl As DataTable = New DataTable("VarBank")
        Dim varname As DataColumn = New DataColumn("varname")
        Dim varvalue As DataColumn = New DataColumn("varvalue")
        tbl.Columns.Add(varname)
        tbl.Columns.Add(varvalue)
        Dim row As DataRow = tbl.NewRow
        row("varname") = "testname"
        row("varvalue") = "testvalue"
        tbl.Rows.Add(row)
        OptionsDataset = New DataSet
        OptionsDataset.Tables.Add(tbl)
        saveoptions(Filename)
    End Sub
#End Region
#Region "menu-toolbar"
    Function getmenutext(ByVal mk As MenuKind) As String
        Select Case mk
            Case class1.MenuKind.return
                Return "بازگشت"
            Case class1.MenuKind.cancel
                Return "انصراف"
            Case class1.MenuKind.delete
                Return "حذف"
            Case class1.MenuKind.edit
                Return "ويرايش"
            Case class1.MenuKind.new
                Return "جديد"
            Case class1.MenuKind.save
                Return "ثبت"
            Case class1.MenuKind.select
                Return "انتخاب"
            Case class1.MenuKind.newrow
                Return "سطر جديد"
            Case class1.MenuKind.delrow
                Return "حذف سطر"
            Case class1.MenuKind.insrow
                Return "درج سطر"
            Case class1.MenuKind.print
                Return "چاپ"
        End Select
    End Function
    Public Sub makemenu(ByVal myform As Form, ByVal mode As FormMode, ByVal onclick As System.EventHandler)
    End Sub
    ''' <summary>
    ''' Adds a menu item under topmenu; with a shortcut it also lists the shortcut and caption as a
    ''' status-bar panel, reusing the form's first direct StatusBar child or adding a new one docked
    ''' at the bottom.
    ''' </summary>
    Public Sub addmenuitem(ByVal myform As Form, ByVal topmenu As MenuItem, ByVal itemkind As MenuKind, ByVal onclick As System.EventHandler, Optional ByVal shortcut As Shortcut = Shortcut.None)
        Dim mi As MenuItem = New MenuItem(getmenutext(itemkind), onclick, shortcut)
        topmenu.MenuItems.Add(mi)
        If shortcut <> Shortcut.None Then
            Dim sb As StatusBar = New StatusBar
            Dim cn As Control = getchildcontrol(myform, "StatusBar")
            If cn Is Nothing Then
                myform.Controls.Add(sb)
            Else
                sb = cn
            End If
            sb.Dock = DockStyle.Bottom
            sb.ShowPanels = True
            sb.SizingGrip = False
            sb.Font = New Font(FormDefaultFont.Name, 8, FontStyle.Regular)
            sb.Panels.Add(shortcut.ToString & " : " & getmenutext(itemkind))
            ' Only the first panel springs to fill the bar; panels added later keep their default
            ' width.
            sb.Panels(0).AutoSize = StatusBarPanelAutoSize.Spring
        End If
    End Sub

#End Region

#Region "database-scan"

    ''' <summary>
    ''' Built from the shared sqlserver and, when withdbname is set, the shared dbname as initial
    ''' catalog; DatabaseExist and DefDatabase pass False so they can connect before the database
    ''' exists.
    ''' </summary>
    Function getconstring(Optional ByVal withdbname As Boolean = True) As String
        getconstring = "data source=" & sqlserver _
                     & ";persist security info=False;user id=sa;password=YOUR_PASSWORD;workstation id=WORKSTATION;packet size=4096" _
                     & IIf(withdbname, ";initial catalog=" & dbname, "")
    End Function

    ''' <summary>
    ''' Opens the shared sqlcon, closing it first when it was left open. On a SqlException it asks
    ''' for a server name through GetString, which updates sqlserver only when confirmed, and tries
    ''' again; the loop ends only when Open succeeds, and only SqlException is caught.
    ''' </summary>
    Function initconnection()
        If Not sqlcon.State = ConnectionState.Closed Then sqlcon.Close()
        Do While True
            Try
                sqlcon.ConnectionString = getconstring()
                sqlcon.Open()
            Catch ex As SqlClient.SqlException
                If Not GetString("Server Name :", sqlserver, False, 500, RightToLeft.No) Then
                End If
                Continue Do
            End Try
            Exit Do
        Loop
        ' Every sqlcom-based helper depends on this binding and on the 300-second command timeout.
        sqlcom.Connection = sqlcon
        sqlcom.CommandTimeout = 300

    End Function

    ''' <summary>
    ''' Same retry loop as initconnection for a connection and command the caller owns; it does not
    ''' close the connection first, so callers pass a new or closed one.
    ''' </summary>
    Function initmanualconnection(ByRef sqlmanualcon As SqlClient.SqlConnection, ByRef sqlmanualcom As SqlClient.SqlCommand, Optional ByVal withdbname As Boolean = True)
        Do While True
            Try
                sqlmanualcon.ConnectionString = getconstring(withdbname)
                sqlmanualcon.Open()
            Catch ex As SqlClient.SqlException
                If Not GetString("Server Name :", sqlserver, False, 500, RightToLeft.No) Then
                End If
                Continue Do

            End Try
            Exit Do
        Loop
        sqlmanualcom.Connection = sqlmanualcon
        sqlmanualcom.CommandTimeout = 300

    End Function
    ''' <summary>
    ''' True when at least one row has field = item. _item is pasted into the SQL as it is, so a
    ''' text value must arrive already quoted, for example through sstr.
    ''' </summary>
    Public Function findrecord(ByVal _table As String, ByVal _field As String, ByVal _item As String) As Boolean

        Dim dr As SqlClient.SqlDataReader
        initconnection()
        sqlcom.CommandText = "select " & _field & " from " & _table & " where " & _field & " = " & _item
        dr = sqlcom.ExecuteReader(CommandBehavior.SingleRow)
        findrecord = dr.Read
        dr.Close()
        sqlcon.Close()
    End Function
    ''' <summary>
    ''' Like findrecord but with a free-form condition; _anyfield only has to be a valid column or
    ''' expression.
    ''' </summary>
    Public Function findrecordcond(ByVal _table As String, ByVal _anyfield As String, ByVal _cond As String) As Boolean
        Dim dr As SqlClient.SqlDataReader
        initconnection()
        sqlcom.CommandText = "select " & _anyfield & " from " & _table & " where " & _cond
        dr = sqlcom.ExecuteReader(CommandBehavior.SingleRow)
        findrecordcond = dr.Read
        sqlcon.Close()
    End Function


    ''' <summary>
    ''' Runs UPDATE table SET _fieldandvalue WHERE condition on sqlcon, optionally logging first.
    ''' Both logging passes read the rows on their own connection before the UPDATE, since
    ''' afterwards the old values are gone; the table needs a code column when either flag is set.
    ''' </summary>
    Sub updaterecord(ByVal _tablename As String, ByVal _fieldandvalue As String, ByVal _condition_without_where As String, Optional ByVal logoldvalues As Boolean = False, Optional ByVal iflog As Boolean = False)
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        If logoldvalues Then

            Dim fields(MaxTableFields) As String
            Dim oldfields(MaxTableFields) As String
            Dim oldvalues(MaxTableFields) As String
            Dim i As Integer = 0
            ' Splits assignments such as name='Ali', age=30 into fields name and age with values
            ' Ali and 30: names are lower-cased to match GetTableFields and one pair of
            ' surrounding quotes is stripped from each value, while pieces without = after their
            ' first character are skipped.
            For Each onefieldvalue As String In _fieldandvalue.Split(",")
                Dim j As Integer = onefieldvalue.IndexOf("=")
                If j > 0 Then
                    oldfields(i) = Trim(Left(onefieldvalue, onefieldvalue.IndexOf("=")).ToLower)
                    oldvalues(i) = Trim(onefieldvalue.Substring(onefieldvalue.IndexOf("=") + 1))
                    If oldvalues(i).Substring(0, 1) = "'" Then oldvalues(i) = oldvalues(i).Substring(1)
                    If oldvalues(i).Substring(oldvalues(i).Length - 1, 1) = "'" Then oldvalues(i) = oldvalues(i).Substring(0, oldvalues(i).Length - 1)
                    i += 1
                End If
            Next
            ' Lower-cased column names in sp_columns order with unused slots left Nothing; the
            ' loop below relies on select * returning columns in the same order, so an index here
            ' is also the reader's column index.
            fields = GetTableFields(_tablename)

            Dim newindex As Integer

            initmanualconnection(conn, com)
            com.CommandText = "select * from " & _tablename & " where " & _condition_without_where
            Dim dr As SqlClient.SqlDataReader = com.ExecuteReader
            Do While dr.Read
                For j = 0 To i - 1
                    newindex = -1
                    ' Linear search for the column index of the field; the first empty slot marks
                    ' the end of the table's columns.
                    For i2 = 0 To MaxTableFields
                        If empty(fields(i2)) Then Exit For
                        If oldfields(j) = fields(i2) Then newindex = i2 : Exit For
                    Next
                    If newindex >= 0 Then
                        ' Logs only when the current value differs from the value being set and is
                        ' not empty in the empty() sense, so a current blank or 0 is never written
                        ' to fieldlog.
                        If Not oldvalues(j) = dr(newindex).ToString And Not empty(dr(newindex).ToString) Then
                            Dim f1, f2 As String
                            ' Values for fieldlog in column order: table, timestamp from
                            ' shamsitoday(True), current user, row code and the old value with its
                            ' quotes doubled.
                            f2 = "'" & _tablename & "'"
                            f2 &= ",'" & oldfields(j) & "'"
                            f2 &= ",'" & shamsitoday(True) & "'"
                            f2 &= "," & zstr(Currentusercode)
                            f2 &= "," & zstr(dr("code").ToString)
                            f2 &= ",'" & dr(newindex).ToString.Replace("'", "''") & "'"

                            f1 = "tablename,field,datelog,opr,coderec,oldvalue"
                            setinsertrecord("fieldlog", f1, f2)
                        End If
                    End If
                Next
            Loop
            dr.Close()
            conn.Close()
        End If
        ' Writes one userlog Update entry per row the condition matches, before the update changes
        ' those rows.
        If iflog Then
            initmanualconnection(conn, com)
            com.CommandText = "select code from " & _tablename & " where " & _condition_without_where
            Dim dr As SqlClient.SqlDataReader = com.ExecuteReader

            Do While dr.Read
                setlog(LogKind.Update, _tablename, dr("code").ToString)
            Loop

            dr.Close()
            conn.Close()
        End If
        initconnection()
        sqlcom.CommandText = "update " & _tablename & " set " & _fieldandvalue & " where " & _condition_without_where
        sqlcom.ExecuteNonQuery()
        sqlcon.Close()
    End Sub

    ''' <summary>
    ''' Appends a userlog row: table, server-based timestamp yyyymmdd-HHMMSS, current user,
    ''' one-letter kind from LogKindCh and the record code, where a blank code becomes 0 through
    ''' zstr.
    ''' </summary>
    Public Sub setlog(ByVal kind As LogKind, ByVal tablename As String, ByVal coderec As String)
        Dim fields As String = "tablename,datelog,opr,kind,coderec"
        Dim values As String = "'" & tablename & "'"
        values &= ",'" & shamsitoday(True) & "'"
        values &= "," & zstr(Currentusercode)
        values &= ",'" & LogKindCh(kind) & "'"
        values &= "," & zstr(coderec)
        setinsertrecord("userlog", fields, values)
    End Sub
    ''' <summary>
    ''' Indexed by LogKind value, so its order must follow the enum.
    ''' </summary>
    Private LogKindCh() As String = {"", "I", "U", "D"}
    ''' <summary>
    ''' Opens a multi-row reader that stays open for the caller, dr0 on scancon or dr1 on scancon1
    ''' when nested. Each call first closes the previous connection on that channel, and a call with
    ''' no text (the "close" sentinel) only closes it.
    ''' </summary>
    Sub scanrecords(Optional ByVal sql_command_text As String = "close", Optional ByVal nested As Boolean = False)
        If nested Then
            If Not scancon1.State = ConnectionState.Closed Then scancon1.Close()
            If sql_command_text = "close" Then Exit Sub
            initmanualconnection(scancon1, scancom1)
            scancom1.CommandText = sql_command_text
            dr1 = scancom1.ExecuteReader
        Else
            If Not scancon.State = ConnectionState.Closed Then
                scancon.Close()
                ' Only the plain channel closes its old reader explicitly; the nested channel
                ' relies on closing scancon1.
                If Not dr0 Is Nothing Then If Not dr0.IsClosed Then dr0.Close()
            End If
            If sql_command_text = "close" Then Exit Sub
            initmanualconnection(scancon, scancom)
            scancom.CommandText = sql_command_text
            dr0 = scancom.ExecuteReader
        End If

    End Sub
    ''' <summary>
    ''' Runs one statement on a scan channel. Text starting with select after trimming, in any case,
    ''' opens a single-row reader and returns True when a row exists, leaving dr0 or dr1 on that row
    ''' for the caller; any other text runs as a non-query and returns False. Since it closes the
    ''' channel first, calling it during a scanrecords loop on the same channel ends that loop's
    ''' reader.
    ''' </summary>
    Function scan1record(Optional ByVal sql_command_text As String = "close", Optional ByVal nested As Boolean = False) As Boolean
        If nested Then

            If Not scancon1.State = ConnectionState.Closed Then scancon1.Close()
            If sql_command_text = "close" Then
                scan1record = False
            Else
                initmanualconnection(scancon1, scancom1)
                scancom1.CommandText = sql_command_text
                ' Only the first six characters decide, so a query starting with a comment, WITH
                ' or a parenthesis is run as a non-query.
                If Not Left(Trim(sql_command_text), 6).ToLower = "select" Then
                    scancom1.ExecuteNonQuery()
                Else
                    dr1 = scancom1.ExecuteReader(CommandBehavior.SingleRow)
                    scan1record = dr1.Read
                End If
            End If
        Else
            If Not scancon.State = ConnectionState.Closed Then scancon.Close()
            If sql_command_text = "close" Then
                scan1record = False
            Else
                initmanualconnection(scancon, scancom)
                scancom.CommandText = sql_command_text
                If Not Left(Trim(sql_command_text), 6).ToLower = "select" Then
                    scancom.ExecuteNonQuery()
                Else
                    dr0 = scancom.ExecuteReader(CommandBehavior.SingleRow)
                    scan1record = dr0.Read
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Logs a Delete entry per matching code before deleting, then deletes on sqlcon; _condition is
    ''' pasted after WHERE as it is.
    ''' </summary>
    Sub deleterecord(ByVal _tablename As String, ByVal _condition As String, Optional ByVal iflog As Boolean = False)
        Dim dr As SqlClient.SqlDataReader
        If iflog Then
            Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
            Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
            initmanualconnection(conn, com)
            com.CommandText = "select code from " & _tablename & " where " & _condition
            dr = com.ExecuteReader

            Do While dr.Read
                setlog(LogKind.Delete, _tablename, dr("code").ToString)
            Loop
            conn.Close()
        End If
        initconnection()
        sqlcom.CommandText = "delete from " & _tablename & " where " & _condition
        sqlcom.ExecuteNonQuery()
        sqlcon.Close()
    End Sub
    ''' <summary>
    ''' Inserts one row from a comma-separated column list and a list of already-quoted values. With
    ''' iflog it takes max(code) after the insert as the new row's code, which holds when code grows
    ''' with each insert, as the identity column made by CreateTable does.
    ''' </summary>
    Sub setinsertrecord(ByVal tablename As String, ByVal fields As String, ByVal values As String, Optional ByVal iflog As Boolean = False)
        initconnection()
        sqlcom.CommandText = "insert into " & tablename & " (" & fields & ") values (" & values & ")"
        sqlcom.ExecuteNonQuery()
        sqlcon.Close()
        If iflog Then
            Dim coderec As String = getfield("max(code)", tablename, "code>0")
            setlog(LogKind.Insert, tablename, coderec)

        End If
    End Sub
    Function getinsertrecord(ByVal _tablename As String, ByVal _primary As String, ByVal _field_for_null_string As String, Optional ByVal iflog As Boolean = False) As String
        'pick one field and insert it with empty string then read the newly created primary key
        initconnection()
        sqlcom.CommandText = "insert into " & _tablename & " (" & _field_for_null_string & ") values ('')"
        sqlcom.ExecuteNonQuery()
        ' A blank primary name falls back to code; the new key is read back as the largest
        ' positive key, so it assumes the new row holds the highest one, and it is returned as a
        ' string.
        _primary = IIf(Trim(_primary) = "", "code", _primary)
        sqlcon.Close()
        Dim coderec As String = getfield("max(" & _primary & ")", _tablename, _primary & ">0")
        If iflog Then setlog(LogKind.Insert, _tablename, coderec)


        Return coderec
    End Function

    ''' <summary>
    ''' First column of the first row as text, or an empty string when nothing matches; a NULL value
    ''' also comes back empty through ToString.
    ''' </summary>
    Function getfield(ByVal _field As String, ByVal _table As String, ByVal cond_without_where As String) As String
        Dim dr As SqlClient.SqlDataReader
        initconnection()
        sqlcom.CommandText = "select " & _field & " from " & _table & " where " & cond_without_where
        dr = sqlcom.ExecuteReader(CommandBehavior.SingleRow)
        If dr.Read Then
            getfield = dr(0).ToString
        Else
            getfield = ""
        End If
        sqlcon.Close()
    End Function
    ''' <summary>
    ''' SQL expression that shows a stored yyyymmdd field as yyyy/mm/dd, e.g. 13650215 becomes
    ''' 1365/02/15; SQL SUBSTRING positions start at 1.
    ''' </summary>
    Function GetSQLDateFieldForView(ByVal field As String, ByVal nameas As String) As String
        Return "LEFT(" & field & ", 4) + '/' + SUBSTRING(" & field & ", 5, 2) + '/' + SUBSTRING(" & field & ",7, 2) AS " & nameas
    End Function

#End Region
#Region "print-report-pageformat-image-barcode"


    ''' <summary>
    ''' Shows or prints a document whose PrintPage handler the caller supplies. With
    ''' GlobalPageSetting the shared psd settings are used and psd is bound to the document; a
    ''' cancelled setup dialog returns before anything prints.
    ''' </summary>
    Sub report(ByVal pd As Printing.PrintDocument, Optional ByVal ReportFont As Font = Nothing, Optional ByVal ShowPreview As Boolean = True, Optional ByVal ShowSetupDialog As Boolean = False, Optional ByVal GlobalPageSetting As Boolean = True)

        If GlobalPageSetting Then
            pd.PrinterSettings = psd.PrinterSettings
            psd.Document = pd
        End If
        If ShowSetupDialog Then
            If psd.ShowDialog <> DialogResult.OK Then
                Exit Sub
            End If
        End If
        ' Keeps a copy of the current default so it can be restored after a ReportFont override;
        ' cells built during printing without a font pick up the override.
        Dim defaultreportfont As Font = New Font(ReportDefaultFont, ReportDefaultFont.Style)
        If Not IsNothing(ReportFont) Then
            ReportDefaultFont = ReportFont
        End If
        If ShowPreview Then
            ' Preview opens maximised at 100 percent zoom, and printing then happens only from the
            ' preview window.
            ppd.UseAntiAlias = True
            ppd.Document = pd
            ppd.WindowState = FormWindowState.Maximized

            ppd.PrintPreviewControl.Zoom = 1
            ppd.ShowDialog()
        Else
            pd.Print()
        End If
        ReportDefaultFont = defaultreportfont
    End Sub
    ''' <summary>
    ''' Draws one cell into the rectangle x, y, w, h: background fill, border, then either the text
    ''' wrapped inside the rectangle or the image at its natural size.
    ''' </summary>
    Sub printstring(ByVal e As Printing.PrintPageEventArgs, ByVal cell As ReportCell, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single)
        Dim rectfill As SolidBrush = New SolidBrush(cell.backcolor)
        e.Graphics.FillRectangle(rectfill, x, y, w, h)

        Dim bp As Pen = New Pen(cell.bordercolor)
        ' hasborder draws the whole rectangle; otherwise each cellborder bit set in borderlines
        ' draws its own side.
        If cell.hasborder Then
            e.Graphics.DrawRectangle(bp, x, y, w, h)
        Else
            If cell.borderlines And cellborder.top Then
                e.Graphics.DrawLine(bp, x, y, x + w, y)
            End If
            If cell.borderlines And cellborder.left Then
                e.Graphics.DrawLine(bp, x, y, x, y + h)
            End If
            If cell.borderlines And cellborder.right Then
                e.Graphics.DrawLine(bp, x + w, y, x + w, y + h)
            End If
            If cell.borderlines And cellborder.buttom Then
                e.Graphics.DrawLine(bp, x, y + h, x + w, y + h)
            End If

        End If
        If Not empty(cell.st) Or Not IsNothing(cell.image) Then
            Dim stringformat As StringFormat = New StringFormat

            ' nowrap maps to NoWrap and otherwise no flags; the alignment cases below add
            ' direction flags on top of this.
            stringformat.FormatFlags = IIf(cell.nowrap, StringFormatFlags.NoWrap, 0)
            ' Width the content really takes, text wrapped at w or the image width, used to shift
            ' it for centring and for right-aligned images.
            Dim width As Single = GetAbsoluteReportCellWidth(e, cell, w)
            Select Case cell.align
                Case CellAlign.Vertical
                    stringformat.FormatFlags += StringFormatFlags.DirectionVertical
                ' Each Case value is CellAlign.Right And a Boolean: True acts as -1 and keeps the
                ' value 1, False gives 0, which no alignment uses. So right-aligned text is drawn
                ' right-to-left, and a right-aligned image is shifted to the cell's right edge.
                Case CellAlign.Right And (cell.image Is Nothing)
                    stringformat.FormatFlags += StringFormatFlags.DirectionRightToLeft
                Case CellAlign.Right And (Not cell.image Is Nothing)
                    x = x + w - width
                Case CellAlign.Center
                    ' Centring shifts by half the slack, e.g. w 200 with a measured width of 120
                    ' moves x by 40.
                    x = x + (w - width) / 2
            End Select
            Dim r1 As RectangleF = New RectangleF(x, y, w, h)
            If cell.image Is Nothing Then
                e.Graphics.DrawString(cell.st, cell.cellfont, cell.forecolor, r1, stringformat)
            Else
                e.Graphics.DrawImage(cell.image, x, y)
            End If
        End If
        rectfill.Dispose()
        bp.Dispose()
    End Sub
    ''' <summary>
    ''' Lays cells out right to left from the right margin, each percent of the margin width wide
    ''' and all as tall as the tallest cell, and returns that height; with a 600-unit margin width,
    ''' cells of 30 and 70 percent take the rightmost 180 and the next 420 units.
    ''' </summary>
    Private Function printrow(ByVal e As Printing.PrintPageEventArgs, ByVal ypos As Single, ByVal ParamArray stw As ReportCell()) As Single
        Dim xpos As Single = e.MarginBounds.Right
        Dim i, cellcount As Integer
        Dim maxstrh As Single
        cellcount = stw.Length
        maxstrh = getmaxstringheight(e, stw)
        For i = 0 To cellcount - 1

            Dim per As Single = stw(i).percent
            Dim sw As Single = per * e.MarginBounds.Width / 100
            xpos -= sw

            printstring(e, stw(i), xpos, ypos, sw, maxstrh)

        Next
        Return maxstrh

    End Function

    ''' <summary>
    ''' Row height: at least one line of the default report font, or more when a cell's text wrapped
    ''' at the cell width (up to 10000 high) or a cell's image is taller.
    ''' </summary>
    Private Function getmaxstringheight(ByVal e As Printing.PrintPageEventArgs, ByVal ParamArray stw As ReportCell()) As Single
        Dim i As Integer
        getmaxstringheight = ReportDefaultFont.GetHeight(e.Graphics)
        Dim cellcount As Integer = stw.Length
        For i = 0 To cellcount - 1
            Dim mw As Single
            If stw(i).image Is Nothing Then
                Dim per As Single = stw(i).percent
                Dim sw As Single = per * e.MarginBounds.Width / 100
                Dim sizef As SizeF = New SizeF(sw, 10000)
                mw = e.Graphics.MeasureString(stw(i).st, stw(i).cellfont, sizef).Height
            Else
                mw = stw(i).image.Height
            End If
            getmaxstringheight = IIf(getmaxstringheight < mw, mw, getmaxstringheight)
        Next i
    End Function

    ''' <summary>
    ''' Width the content uses inside rectwidth: MeasureString width for text, or the image width.
    ''' </summary>
    Private Function GetAbsoluteReportCellWidth(ByVal e As Printing.PrintPageEventArgs, ByVal cell As ReportCell, ByVal rectwidth As Single) As Single
        If cell.image Is Nothing Then
            Dim sizef As SizeF = New SizeF(rectwidth, 10000)
            Return e.Graphics.MeasureString(cell.st, cell.cellfont, sizef).Width
        Else
            Return cell.image.Width
        End If
    End Function

    Private stw2 As ReportCell() 'row or section that did not fit: printed first on the next page
    ''' <summary>
    ''' Callback returning the next row of the requested kind, or Nothing when there is none left
    ''' for this page or the report.
    ''' </summary>
    Public Delegate Function getrow(ByVal rowkind As ReportRowKind) As ReportCell()
    ''' <summary>
    ''' Fills one page from a PrintPage handler: header rows until the callback returns Nothing,
    ''' then any row carried over from the previous page, then detail rows while they fit, then one
    ''' footer row and the printsignature hook. irow, ihead and ifoot belong to the caller and are
    ''' raised before each callback, so the callback can use them as counters.
    ''' </summary>
    Function PrintPageByRow(ByVal e As Printing.PrintPageEventArgs, ByVal getrowproc As getrow, ByRef irow As Integer, ByRef ihead As Integer, ByRef ifoot As Integer)
        Dim secw As Single
        Dim secheight As Single = 0
        Dim ypos As Single = e.MarginBounds.Top
        Dim stw As ReportCell() 'row: read from database
        ' Print Header:
        While True
            ' This loop runs on every page, so the callback has to return Nothing once the page's
            ' headers are done, for instance by checking ihead.
            ihead += 1
            stw = getrowproc(ReportRowKind.header)
            If stw Is Nothing Then Exit While
            secheight = getmaxstringheight(e, stw)
            printrow(e, ypos, stw)
            ypos += secheight
        End While
        ' Print rows:
        While True
            If Not stw2 Is Nothing Then
                secheight = getmaxstringheight(e, stw2)
                printrow(e, ypos, stw2)
                stw2 = Nothing
                ypos += secheight
            End If
            irow += 1
            stw = getrowproc(ReportRowKind.detail)
            If stw Is Nothing Then
                ' No more detail rows ends the job once this page's footer and signature are
                ' drawn.
                e.HasMorePages = False
                Exit While
            End If
            secheight = getmaxstringheight(e, stw)
            ' The row is placed only when its full height fits above the limit; otherwise it waits
            ' for the next page.
            If ypos + secheight <= e.MarginBounds.Bottom - secw Then
                printrow(e, ypos, stw)
                stw2 = Nothing
                ypos += secheight
            Else
                ' A row that does not fit is kept in stw2 and printed first on the next page,
                ' right after that page's headers, without asking the callback for it again.
                stw2 = stw
                e.HasMorePages = True
                Exit While
            End If
        End While
        ' The footer is requested once per page, after the detail rows, whether or not more pages
        ' follow.
        ifoot += 1
        stw = getrowproc(ReportRowKind.footer)
        If Not stw Is Nothing Then
            secheight = getmaxstringheight(e, stw)
            printrow(e, ypos, stw)
            ypos += secheight
        End If
        printsignature(e)
        Return Nothing
    End Function
    Public Delegate Function getsec() As ReportCell()
    ''' <summary>
    ''' Prints fixed-height sections from a PrintPage handler: the margin height is split into
    ''' secperpage equal bands and getsecproc supplies one section per call until it returns
    ''' Nothing. isec is the caller's running count across pages.
    ''' </summary>
    Function PrintPageBySec(ByVal e As Printing.PrintPageEventArgs, ByVal getsecproc As getsec, ByVal secperpage As Integer, ByRef isec As Integer) As Object
        Dim secw As Single
        Dim secheight As Single = 0
        Dim ypos As Single = e.MarginBounds.Top
        Dim stw As ReportCell() 'row: read from database
        secw = CSng(e.MarginBounds.Height / secperpage)
        ' Print sections:
        While True
            If Not stw2 Is Nothing Then
                PrintSec(e, ypos, secw, stw2)
                stw2 = Nothing
                ypos += secw
                isec += 1
            End If
            stw = getsecproc()
            If stw Is Nothing Then
                e.HasMorePages = False
                Exit While
            End If
            ' A section prints unless the running count is a positive multiple of secperpage. With
            ' 3 per page, sections at isec 0, 1 and 2 print; at 3 the next one goes to stw2 and a
            ' page break follows, that page prints it as isec 4 and two more, and at 6 the next
            ' one waits again.
            If isec < secperpage Or isec Mod secperpage <> 0 Then
                PrintSec(e, ypos, secw, stw)
                stw2 = Nothing
                ypos += secw
                isec += 1
            Else
                stw2 = stw
                e.HasMorePages = True
                Exit While
            End If
        End While
        printsignature(e)
        Return Nothing
    End Function


    ''' <summary>
    ''' Draws one section's cells at ypos: each cell's right edge sits at its stored xper percent of
    ''' the margin width, and its top moves down by yper percent of the section height sech. A
    ''' cell's height is its wrapped text height but at least one default-font line, and the value
    ''' returned is that of the last cell.
    ''' </summary>
    Private Function PrintSec(ByVal e As Printing.PrintPageEventArgs, ByVal ypos As Single, ByVal sech As Single, ByVal ParamArray stw As ReportCell()) As Single
        Dim i As Integer
        Dim cellcount As Integer = stw.Length
        For i = 0 To cellcount - 1
            PrintSec = ReportDefaultFont.GetHeight(e.Graphics)
            Dim per As Single = stw(i).percent
            Dim sw As Single = per * e.MarginBounds.Width / 100
            ' A zero percent sizes the cell to its text on a single line plus 10 units.
            If sw = 0 Then
                Dim sizef1 As SizeF = New SizeF(10000, 10000)
                sw = e.Graphics.MeasureString(stw(i).st, stw(i).cellfont, sizef1).Width + 10
            End If
            Dim mw As Single

            Dim sizef As SizeF = New SizeF(sw, 10000)
            mw = e.Graphics.MeasureString(stw(i).st, stw(i).cellfont, sizef).Height
            PrintSec = IIf(PrintSec < mw, mw, PrintSec)
            Dim xpos As Single = stw(i).xper * e.MarginBounds.Width / 100
            xpos -= sw
            printstring(e, stw(i), xpos, ypos + stw(i).yper * sech / 100, sw, PrintSec)
        Next
    End Function

    ''' <summary>
    ''' Overridable hook called at the end of each page by PrintPageByRow and PrintPageBySec; it
    ''' draws nothing here.
    ''' </summary>
    Overridable Sub printsignature(ByVal e As Printing.PrintPageEventArgs)

    End Sub

    ''' <summary>
    ''' A missing file gives Nothing instead of an exception.
    ''' </summary>
    Function getimage(ByVal filename As String) As Bitmap
        If Not IO.File.Exists(filename) Then Return Nothing
        Return New Bitmap(filename)
    End Function


    ''' <summary>
    ''' Shows the shared page setup dialog, first binding a blank document when none is set; returns
    ''' True when the user confirms.
    ''' </summary>
    Public Function SetPageSetup() As Boolean
        If psd.Document Is Nothing Then psd.Document = New Drawing.Printing.PrintDocument
        Return psd.ShowDialog() = DialogResult.OK
    End Function
#End Region
#Region "datagrid-combo-menu"

    ''' <summary>
    ''' Runs sqlst into a new DataTable named Table1 held by dv, binds the grid to dv and builds a
    ''' read-only style from colspecs. Widths are percents of the grid width less 41 (row header 20
    ''' plus 21 more), so a 641-wide grid and 50 percent give 300.
    ''' </summary>
    Function filldatagrid(ByVal dv As DataView, ByVal grid As DataGrid, ByVal sqlst As String, ByVal caption As String, ByVal AllowSorting As Boolean, ByVal ParamArray colspecs() As GridColumn)
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com)
        com.CommandText = sqlst
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        da.SelectCommand = com
        dv.Table = New DataTable("Table1")
        da.Fill(dv.Table)
        ' A colspec named radif adds a row-number column numbered from 1 in query order.
        For i = 0 To colspecs.Length - 1
            If colspecs(i).field.ToLower = "radif" Then
                dv.Table.Columns.Add(New DataColumn("radif"))
                For j = 0 To dv.Table.Rows.Count - 1
                    dv.Table.Rows(j)("radif") = j + 1
                Next
                Exit For
            End If
        Next
        grid.SetDataBinding(dv, "")
        grid.TableStyles.Clear()
        Dim ts As DataGridTableStyle = New DataGridTableStyle
        ' The style is matched by table name, so it must equal the Table1 name given above for the
        ' column styles to apply.
        ts.MappingName = dv.Table.TableName
        ts.RowHeaderWidth = 20
        Dim c As DataGridTextBoxColumn

        For i = 0 To colspecs.Length - 1
            c = New DataGridTextBoxColumn()
            c.MappingName = colspecs(i).field
            c.HeaderText = colspecs(i).title
            c.Width = CInt(colspecs(i).percent * (grid.Width - ts.RowHeaderWidth - 21) / 100)
            c.TextBox.AcceptsReturn = False
            c.Format = colspecs(i).format
            c.NullText = ""
            ts.GridColumnStyles.Add(c)
        Next

        ts.AlternatingBackColor = Color.Lavender
        If empty(caption) Then
            grid.CaptionVisible = False
        Else
            grid.CaptionText = caption
        End If
        ts.AllowSorting = AllowSorting
        grid.TableStyles.Add(ts)
        grid.ReadOnly = True
        conn.Close()
        ' Selects the whole row whenever the current cell changes.
        AddHandler grid.CurrentCellChanged, AddressOf DataGrid_CurrentCellChanged
    End Function
    ''' <summary>
    ''' Variant that copies rows by hand through scanrecords and dr0: the table gets exactly the
    ''' colspec columns filled with ToString values, and radif gets a running number; every other
    ''' colspec field must be a column of the query.
    ''' </summary>
    Function filldatagridnew(ByVal dv As DataView, ByVal grid As DataGrid, ByVal sqlst As String, ByVal caption As String, ByVal AllowSorting As Boolean, ByVal ParamArray colspecs() As GridColumn)

        dv.Table = New DataTable("Table1")

        ' Unbinding first keeps the grid off the table while it is rebuilt and filled.
        grid.SetDataBinding(Nothing, "")

        For i = 0 To colspecs.Length - 1
            dv.Table.Columns.Add(New DataColumn(colspecs(i).field))
        Next


        scanrecords(sqlst)
        Do While dr0.Read
            Dim dr As DataRow = dv.Table.NewRow
            For i = 0 To colspecs.Length - 1
                dr(colspecs(i).field) = If(colspecs(i).field.ToLower = "radif", (dv.Table.Rows.Count + 1).ToString, dr0(colspecs(i).field).ToString)
            Next
            dv.Table.Rows.Add(dr)
        Loop

        grid.SetDataBinding(dv, "")
        grid.TableStyles.Clear()
        Dim ts As DataGridTableStyle = New DataGridTableStyle
        ts.MappingName = dv.Table.TableName
        ts.RowHeaderWidth = 20
        Dim c As DataGridTextBoxColumn

        For i = 0 To colspecs.Length - 1
            c = New DataGridTextBoxColumn()
            c.MappingName = colspecs(i).field
            c.HeaderText = colspecs(i).title
            c.Width = CInt(colspecs(i).percent * (grid.Width - ts.RowHeaderWidth - 21) / 100)
            c.TextBox.AcceptsReturn = False
            c.Format = colspecs(i).format
            c.NullText = ""
            ts.GridColumnStyles.Add(c)
        Next

        ts.AlternatingBackColor = Color.Lavender
        If empty(caption) Then
            grid.CaptionVisible = False
        Else
            grid.CaptionText = caption
        End If
        ts.AllowSorting = AllowSorting
        grid.TableStyles.Add(ts)
        grid.ReadOnly = True
        AddHandler grid.CurrentCellChanged, AddressOf DataGrid_CurrentCellChanged
    End Function

    ''' <summary>
    ''' Late-bound: highlights the row of the current cell, so selection follows keyboard and mouse
    ''' moves.
    ''' </summary>
    Private Sub DataGrid_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
        sender.Select(sender.CurrentRowIndex)

    End Sub

    ''' <summary>
    ''' Moves to the first row whose code equals code; the String = Double comparison is numeric, so
    ''' 007 finds 7, and a blank code does nothing.
    ''' </summary>
    Sub gotocodeingrid(ByVal dv As DataView, ByVal grid As DataGrid, ByVal code As String)
        If Trim(code) = "" Then Exit Sub
        For i = 0 To dv.Count - 1
            If dv(i)("code").ToString = Val(code) Then
                grid.CurrentRowIndex = i
                grid.Select(i)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Puts the current cell on the second column of the current row.
    ''' </summary>
    Sub SetGridFocus(ByVal grid As DataGrid)
        grid.CurrentCell = New DataGridCell(grid.CurrentRowIndex, 1)
    End Sub

    ''' <summary>
    ''' Normalises typed dates to yyyy/mm/dd, reading two-digit years as 13xx. Without slashes, six
    ''' characters are yymmdd, or ddmmyy when the last two exceed 31, so 650215 and 150265 both give
    ''' 1365/02/15; eight characters are yyyymmdd, or ddmmyyyy when the last four exceed 1331. With
    ''' slashes the year is the part after the last slash when above 31, else the first part.
    ''' </summary>
    Function setdateforview(ByVal dt As String) As String
        dt = Trim(dt)
        If dt = "" Then Return dt
        ' Text longer than ten characters keeps only its first eight, so a stamp with a time
        ' suffix keeps just its date part.
        If dt.Length > 10 Then dt = substr(dt, 0, 8)
        Dim i, j, k As Integer
        i = 0
        j = 0
        k = 0
        If dt.IndexOf("/") = -1 Then
            If Len(dt) = 6 Then
                If Val(Right(dt, 2)) > 31 Then
                    i = Val("13" & Right(dt, 2))
                    j = Val(substr(dt, 2, 2))
                    k = Val(Left(dt, 2))
                Else
                    i = Val(Left(dt, 2))
                    j = Val(substr(dt, 2, 2))
                    k = Val(Right(dt, 2))
                End If
            ElseIf Len(dt) = 8 Then
                ' The last four characters are compared as a number, e.g. 15021365 ends in 1365
                ' and is read day first.
                If Right(dt, 4) > 1331 Then
                    i = Val(Right(dt, 4))
                    j = Val(substr(dt, 2, 2))
                    k = Val(Left(dt, 2))
                Else
                    i = Val(Left(dt, 4))
                    j = Val(substr(dt, 4, 2))
                    k = Val(Right(dt, 2))
                End If
            End If
        Else
            Dim first, second, datelen As Integer
            first = dt.IndexOf("/")
            second = dt.LastIndexOf("/")
            datelen = Len(dt)
            If Val(dt.Substring(second + 1)) > 31 Then
                i = Val(substr(dt, second + 1))
                j = Val(substr(dt, first + 1, second - first - 1))
                k = Val(Left(dt, first))
            Else
                i = Val(Left(dt, first))
                j = Val(substr(dt, first + 1, second - first - 1))
                k = Val(substr(dt, second + 1))
            End If
        End If

        ' Two-digit years get 1300 added, so 65 becomes 1365.
        i = i + IIf(i < 100, 1300, 0)


        ' Out-of-range parts become 0 instead of failing: day 1-31, month 1-12, year 1331-1500, so
        ' 1365/13/40 gives 1365/00/00 and an unreadable length gives 0000/00/00.
        k = IIf(between(k, 1, 31), k, 0)
        j = IIf(between(j, 1, 12), j, 0)
        i = IIf(between(i, 1331, 1500), i, 0)
        Return strz(i, 4) & "/" & strz(j, 2) & "/" & strz(k, 2)

    End Function
    ''' <summary>
    ''' Save form yyyymmdd from anything setdateforview accepts, e.g. 1365/2/15 gives 13650215;
    ''' blank input comes back unchanged.
    ''' </summary>
    Function setdateforsave(ByVal dt As String) As String
        If Trim(dt) = "" Then Return dt
        dt = setdateforview(dt)
        Return Left(dt, 4) & dt.Substring(5, 2) & Right(dt, 2)
    End Function
    ''' <summary>
    ''' Uses a narrower year range (1343-1500) than setdateforview, and parts zeroed by
    ''' normalisation fail the month and day checks.
    ''' </summary>
    Function ValidDate(ByVal datest As String) As Boolean
        If empty(datest) Then Return False
        datest = setdateforsave(datest)
        If empty(datest) Then Return False
        Dim yy, mm, dd As Integer
        yy = Val(Left(datest, 4))
        mm = Val(datest.Substring(4, 2))
        dd = Val(Right(datest, 2))
        Return between(yy, 1343, 1500) And _
               between(mm, 1, 12) And _
               between(dd, 1, 31)
    End Function

    ''' <summary>
    ''' Walks the control tree and wires Enter and arrow navigation to every TextBox and ComboBox;
    ''' text boxes and combos are not searched for children.
    ''' </summary>
    Sub SetTextboxArrowKeys(ByVal ParentControl As Control)
        For i = 0 To ParentControl.Controls.Count - 1
            If TypeOf (ParentControl.Controls(i)) Is TextBox Then
                Dim t As TextBox = ParentControl.Controls(i)
                AddHandler t.KeyDown, AddressOf Text_KeyDown
            ElseIf TypeOf (ParentControl.Controls(i)) Is ComboBox Then
                Dim c As ComboBox = ParentControl.Controls(i)
                AddHandler c.KeyDown, AddressOf Combo_KeyDown
            ElseIf ParentControl.Controls(i).Controls.Count > 0 Then
                SetTextboxArrowKeys(ParentControl.Controls(i))
            End If
        Next
    End Sub

    Private Sub Text_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim f As Form = sender.FindForm
        ' And binds tighter than Or: plain Enter or Down moves forward and Up moves back, while
        ' Ctrl+Enter is left for listkey.
        If e.KeyCode = Keys.Enter And Not e.Control Or e.KeyCode = Keys.Down Then
            f.SelectNextControl(sender, True, True, True, True)
        ElseIf e.KeyCode = Keys.Up Then
            f.SelectNextControl(sender, False, True, True, True)
        End If
    End Sub
    ''' <summary>
    ''' Only Enter is handled here, so Up and Down keep changing the combo's selection.
    ''' </summary>
    Private Sub Combo_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim f As Form = sender.FindForm
        If e.KeyCode = Keys.Enter And Not e.Control Then
            f.SelectNextControl(sender, True, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Wires TextDate_Leave to every TextBox whose name contains date in any case, such as tdate1
    ''' in GetDate.
    ''' </summary>
    Sub SetDateTextLeave(ByVal ParentControl As Control)
        For i = 0 To ParentControl.Controls.Count - 1
            If TypeOf (ParentControl.Controls(i)) Is TextBox Then
                Dim t As TextBox = ParentControl.Controls(i)
                If strinstr("date", t.Name.ToLower) Then
                    AddHandler t.Leave, AddressOf TextDate_Leave
                End If
            ElseIf ParentControl.Controls(i).Controls.Count > 0 Then
                SetDateTextLeave(ParentControl.Controls(i))
            End If
        Next


    End Sub

    ''' <summary>
    ''' Rewrites the text in display form on leaving, so a typed 650215 shows as 1365/02/15.
    ''' </summary>
    Private Sub TextDate_Leave(ByVal sender As Object, ByVal e As EventArgs)
        sender.Text = setdateforview(sender.Text)
    End Sub

    Sub SetTextBoxEnter(ByVal ParentControl As Control)
        For i = 0 To ParentControl.Controls.Count - 1
            If TypeOf (ParentControl.Controls(i)) Is TextBox Then
                Dim t As TextBox = ParentControl.Controls(i)
                AddHandler t.Enter, AddressOf TextBox_Enter
            ElseIf ParentControl.Controls(i).Controls.Count > 0 Then
                SetTextBoxEnter(ParentControl.Controls(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Switches the keyboard layout to match the box: far for right-to-left boxes, eng otherwise;
    ''' then selects all the text so typing replaces it.
    ''' </summary>
    Private Sub TextBox_Enter(ByVal sender As Object, ByVal e As EventArgs)
        If sender.righttoleft = RightToLeft.Yes Then
            setkeyboard("far")
        Else
            setkeyboard("eng")
        End If
        sender.selectionstart = 0
        sender.selectionlength = sender.text.length
    End Sub

    Sub SetComboMaxDropDown(ByVal ParentControl As Control)
        For Each c As Control In ParentControl.Controls
            If TypeOf (c) Is ComboBox Then
                Dim cc As ComboBox = c
                cc.MaxDropDownItems = 10
            ElseIf c.Controls.Count > 0 Then
                SetComboMaxDropDown(c)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Wires TextNum_Changed to every TextBox whose name contains num, such as the num1 box
    ''' GetString makes for numbers.
    ''' </summary>
    Sub SetNumTextChange(ByVal ParentControl As Control)
        For Each c As Control In ParentControl.Controls
            If TypeOf (c) Is TextBox Then
                Dim t As TextBox = c
                If strinstr("num", t.Name.ToLower) Then
                    AddHandler t.TextChanged, AddressOf TextNum_Changed
                End If

            ElseIf c.Controls.Count > 0 Then
                SetNumTextChange(c)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Keeps only digit characters, so 12a3 becomes 123; the rewrite raises TextChanged again, and
    ''' that pass finds nothing left to strip.
    ''' </summary>
    Private Sub TextNum_Changed(ByVal sender As Object, ByVal e As EventArgs)
        sender.Text = myval(sender.Text)
    End Sub
    Function GetFactorkindText(ByVal fk As FactorKinds) As String
        Select Case fk
            Case FactorKinds.Forosh
                Return "فاكتور فروش"
            Case FactorKinds.Kharid
                Return "فاكتور خريد"
            Case FactorKinds.B_Forosh
                Return "فاكتور برگشت از فروش"
            Case FactorKinds.B_Kharid
                Return "فاكتور برگشت از خريد"
            Case FactorKinds.Pish
                Return "پيش فاكتور"
            Case Else
                Return ""
        End Select
    End Function
#End Region

#Region "date calculation"


    ''' <summary>
    ''' Solar leap rule used here: year plus one divisible by 4, so 1379 is leap (1380 mod 4 = 0)
    ''' and M2S gives its last month 30 days.
    ''' </summary>
    Function SLeapYear(ByVal SYear As Integer) As Boolean
        Return IIf((SYear + 1) Mod 4 = 0, True, False)
    End Function
    ''' <summary>
    ''' Plain divisible-by-4 rule with no century exception.
    ''' </summary>
    Function MLeapYear(ByVal MYear As Integer) As Boolean
        Return IIf(MYear Mod 4 = 0, True, False)
    End Function

    ''' <summary>
    ''' Gregorian to solar year: the new year starts on 20 March in Gregorian leap years and on 21
    ''' March otherwise, so 2001-03-21 gives 1380 and 2001-03-20 gives 1379.
    ''' </summary>
    Function M2SYear(ByVal MYear As Integer, ByVal MMonth As Integer, ByVal MDay As Integer) As Integer
        If MMonth > 3 Then
            Return MYear - 621
        ElseIf MMonth = 3 And MLeapYear(MYear) And MDay >= 20 Then
            Return MYear - 621
        ElseIf MMonth = 3 And MDay >= 21 Then
            Return MYear - 621
        Else
            Return MYear - 622
        End If
    End Function
    ''' <summary>
    ''' Converts a Gregorian date to solar yyyymmdd through the day of the year: days up to the
    ''' date, minus 79 when past the solar new year, otherwise plus 286 or 287 to count from the
    ''' previous new year, then peeled month by month off the solar month lengths. 2001-03-21 is day
    ''' 80, giving 1 and 13800101; 2001-01-01 is 1 plus 287 = 288, ending at 13791012.
    ''' </summary>
    Function M2S(ByVal MYear As Integer, ByVal MMonth As Integer, ByVal MDay As Integer) As String
        Dim i As Integer
        Dim MonthofYear(12), SMonthofYear(12) As Integer
        Dim SYear, SMonth, SDay As Integer
        SYear = M2SYear(MYear, MMonth, MDay)
        MonthofYear(2) = IIf(MLeapYear(MYear), 29, 28)
        SMonthofYear(1) = 31
        SMonthofYear(2) = 31
        SMonthofYear(3) = 31
        SMonthofYear(4) = 31
        SMonthofYear(5) = 31
        SMonthofYear(6) = 31
        MonthofYear(1) = 31
        MonthofYear(3) = 31
        MonthofYear(5) = 31
        MonthofYear(7) = 31
        MonthofYear(8) = 31
        MonthofYear(10) = 31
        MonthofYear(12) = 31
        SMonthofYear(7) = 30
        SMonthofYear(8) = 30
        SMonthofYear(9) = 30
        SMonthofYear(11) = 30
        SMonthofYear(10) = 30
        MonthofYear(11) = 30
        MonthofYear(4) = 30
        MonthofYear(6) = 30
        MonthofYear(9) = 30
        SMonthofYear(12) = IIf(SLeapYear(SYear), 30, 29)
        i = 1
        SDay = 0
        Do While i < MMonth
            SDay += MonthofYear(i)
            i += 1
        Loop
        SDay += MDay
        ' In a Gregorian leap year 20 March is day 80, so it also becomes solar day 1.
        If SDay > 79 Then
            SDay -= 79
        Else
            If MLeapYear(MYear) Then
                SDay += 286
            ElseIf MLeapYear(MYear - 1) Then
                SDay += 287
            Else
                SDay += 286
            End If
        End If
        SMonth = 1
        Do While SDay > SMonthofYear(SMonth)
            SDay -= SMonthofYear(SMonth)
            SMonth += 1
        Loop
        Return formatshdate(SYear, SMonth, SDay)
    End Function

    ''' <summary>
    ''' Joins the parts as zero-padded yyyymmdd, adding 1300 to two-digit years; a year of 0 or less
    ''' gives an empty string.
    ''' </summary>
    Function formatshdate(ByVal yyyy As String, ByVal mm As String, ByVal dd As String) As String
        Dim y, m, d As Integer
        y = Val(yyyy)
        If y <= 0 Then Return ""
        m = Val(mm)
        d = Val(dd)
        If y < 0 Or m < 0 Or d < 0 Then Return ""
        If y < 100 Then y += 1300
        Return strz(y, 4) & strz(m, 2) & strz(d, 2)

    End Function

    ''' <summary>
    ''' Today's solar date from the server clock, not the workstation's, as yyyymmdd, with -HHMMSS
    ''' appended when withtime is set, e.g. 13791012-093005; that is the timestamp written to
    ''' userlog and fieldlog and compared in GetAccess.
    ''' </summary>
    Function shamsitoday(Optional ByVal withtime As Boolean = False) As String
        Dim mydate As MyDateTime = GetSQLDateTime()

        ' setdateforsave sends the yyyymmdd from M2S through setdateforview and back, which zeroes
        ' any out-of-range part.
        Return setdateforsave(M2S(CInt(mydate.year), CInt(mydate.month), CInt(mydate.day))) _
               & IIf(withtime, "-" & strz(Val(mydate.hour), 2) & strz(Val(mydate.minute), 2) & strz(Val(mydate.second), 2), "")
    End Function
    ''' <summary>
    ''' Takes the digits after the first hyphen of a stamp like 13791012-093005 and formats them as
    ''' ##:##:##, giving 9:30:05 without a leading zero; input shorter than four characters or
    ''' without a hyphen gives 00:00.
    ''' </summary>
    Function gettime4view(ByVal datetimest As String)
        If datetimest.Length < 4 Or Not strinstr("-", datetimest) Then Return "00:00"
        datetimest = datetimest.Substring(datetimest.IndexOf("-") + 1)
        Return CInt(Val(datetimest)).ToString("##:##:##")
    End Function
    ''' <summary>
    ''' Turns 09:30:05 back into 093005.
    ''' </summary>
    Function gettime4save(ByVal datetimest As String)
        Return datetimest.Replace(":", "")
    End Function
    ''' <summary>
    ''' Reads each date and time part from the SQL Server clock with DATEPART on its own connection,
    ''' so every stamp comes from the server.
    ''' </summary>
    Function GetSQLDateTime() As MyDateTime
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand

        initmanualconnection(conn, com)
        com.CommandText = "SELECT " & _
                          " DATEPART([year], GETDATE()) AS [year]," & _
                          " DATEPART([month], GETDATE()) AS [month]," & _
                          " DATEPART([day], GETDATE()) AS [day]," & _
                          " DATEPART([hour],  GETDATE()) AS [hour]," & _
                          " DATEPART([minute], GETDATE()) AS [minute]," & _
                          " DATEPART([second], GETDATE()) AS [second]"

        Dim dr As SqlClient.SqlDataReader = com.ExecuteReader
        dr.Read()
        Dim mydate As MyDateTime
        mydate.year = dr("year").ToString
        mydate.month = dr("month").ToString
        mydate.day = dr("day").ToString
        mydate.hour = dr("hour").ToString
        mydate.minute = dr("minute").ToString
        mydate.second = dr("second").ToString
        dr.Close()
        conn.Close()
        Return mydate
    End Function

#End Region

#Region "date functions"
    ''' <summary>
    ''' Seconds since the DateTime epoch from ticks, at 10 million ticks per second; waitsecond
    ''' compares these values.
    ''' </summary>
    Function second() As Double
        Return DateTime.Now.Ticks() / (1000 * 1000 * 10)
    End Function
    ''' <summary>
    ''' Day of the month times 86400 plus the time of day in seconds, so the 2nd at 01:00:00 gives
    ''' 176400; the count starts over each month.
    ''' </summary>
    Function seconds() As Double
        Dim m As DateTime = DateTime.Now

        Return m.Day * 86400 + m.Hour * 3600 + m.Minute * 60 + m.Second

    End Function

#End Region

#Region "combo functions"
    ''' <summary>
    ''' Reloads a combo from a table with displayfield shown as nnn and valuefield as value, adds
    ''' hame with value 0 as the first row and switches to DropDownList. It then selects valueforset
    ''' when given, else the value selected before the reload, else index 0.
    ''' </summary>
    Sub fillcombobox(ByRef cm As ComboBox, ByVal tablename As String, ByVal displayfield As String, ByVal valuefield As String, Optional ByVal condition_nowhere As String = "code>0", Optional ByVal hame As String = "", Optional ByVal valueforset As String = "")
        cm.MaxDropDownItems = 19
        Dim oldvalueofcombo As String
        ' Reads the old value from column 1 of the selected DataRowView, so the combo must have
        ' been filled by this method before.
        If cm.Items.Count > 0 Then
            oldvalueofcombo = cm.Items(cm.SelectedIndex).row.itemarray(1).ToString
        Else
            oldvalueofcombo = ""
        End If

        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com)
        com.CommandText = "select " & displayfield & " as nnn," & valuefield & " from " & tablename
        ' A blank condition lists every row; the default code>0 leaves out rows with non-positive
        ' codes.
        If Not Trim(condition_nowhere) = "" Then com.CommandText &= " where " & condition_nowhere

        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        da.SelectCommand = com
        Dim ds As DataSet = New DataSet
        da.Fill(ds)

        Dim NewRow As DataRow = ds.Tables(0).NewRow

        NewRow(0) = hame
        NewRow(1) = "0"
        ds.Tables(0).Rows.InsertAt(NewRow, 0)
        cm.DataSource = ds.Tables(0)

        cm.DisplayMember = "nnn"
        cm.ValueMember = valuefield
        conn.Close()
        cm.DropDownStyle = ComboBoxStyle.DropDownList
        setcomboboxrow(cm, IIf(valueforset = "", oldvalueofcombo, valueforset))
    End Sub

    ''' <summary>
    ''' Selects the first item whose second column, the value, equals the text as a string; with no
    ''' match it selects index 0, the leading row.
    ''' </summary>
    Sub setcomboboxrow(ByVal cm As ComboBox, ByVal valuefield As String)
        For i = 0 To cm.Items.Count - 1
            Dim drv As DataRowView = cm.Items(i)
            If drv.Row.ItemArray(1).ToString = valuefield Then
                cm.SelectedIndex = i
                Exit Sub
            End If
        Next
        cm.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Fills from the menu table rows whose field column equals field, with an empty first row.
    ''' </summary>
    Sub fillmenu(ByVal cm As ComboBox, ByVal field As String, Optional ByVal valuecode As String = "")
        fillcombobox(cm, "menu", "name", "code", "field=" & sstr(field), "", valuecode)
    End Sub
    ''' <summary>
    ''' Starts change tracking: Tag holds 0 until a committed selection differs from it and then
    ''' holds changed, which ControlModify reads; picking index 0 leaves it unmarked.
    ''' </summary>
    Sub SetComboboxChangeEvent(ByVal cm As Windows.Forms.ComboBox)
        cm.Tag = 0.ToString
        AddHandler cm.SelectionChangeCommitted, AddressOf ComboBox_SelectionChangeCommitted
    End Sub
    Private Sub ComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        ' Once Tag is changed it never equals an index string again, so it stays marked until
        ' SetControls2NotChanged resets it.
        If sender.tag <> sender.selectedindex.ToString Then
            sender.tag = "changed"
        End If
    End Sub


    ''' <summary>
    ''' Recurses into containers and starts tracking on each ComboBox found as a leaf.
    ''' </summary>
    Sub SetCombosChangeEvent(ByVal cn As Control)
        Dim c As Control
        For Each c In cn.Controls
            If c.Controls.Count > 0 Then
                SetCombosChangeEvent(c)
            ElseIf TypeOf (c) Is ComboBox Then
                SetComboboxChangeEvent(c)
            End If
        Next

    End Sub

#End Region

#Region "table-field-structure functions"
    ''' <summary>
    ''' Lower-cased column names from sp_columns in column order, in an array of MaxTableFields+1
    ''' slots whose unused tail stays Nothing; callers stop at the first empty slot.
    ''' </summary>
    Public Function GetTableFields(ByVal tablename As String) As String()
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com)
        com.CommandText = "sp_columns"
        com.CommandType = CommandType.StoredProcedure
        Dim tname As SqlClient.SqlParameter = com.Parameters.Add("@table_name", SqlDbType.NVarChar, 30)
        tname.Value = tablename

        Dim dr As SqlClient.SqlDataReader = com.ExecuteReader()
        Dim fieldlist(MaxTableFields) As String
        Dim i As Integer = 0
        If dr.HasRows Then
            Do While dr.Read()
                fieldlist(i) = dr!COLUMN_NAME.ToString.ToLower
                i += 1
            Loop
        End If
        conn.Close()
        Return fieldlist
    End Function


    ''' <summary>
    ''' Reads each column's name, type, size, scale and default through sp_columns into FieldDefs
    ''' that MatchFieldStruc can compare; the array is cut to the column count, or Nothing for a
    ''' table without columns.
    ''' </summary>
    Public Function GetTableStruct(ByVal tablename As String) As FieldDef()
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com)
        com.CommandText = "sp_columns"
        com.CommandType = CommandType.StoredProcedure
        Dim tname As SqlClient.SqlParameter = com.Parameters.Add("@table_name", SqlDbType.NVarChar, 30)
        tname.Value = tablename

        Dim dr As SqlClient.SqlDataReader = com.ExecuteReader()
        Dim fieldlist(MaxTableFields) As FieldDef
        Dim i As Integer = 0
        If dr.HasRows Then
            Do While dr.Read()
                fieldlist(i).name = dr!COLUMN_NAME.ToString.ToLower
                ' Only the first word of TYPE_NAME is used, so int identity maps to int; a type
                ' with no FieldType member makes Enum.Parse throw.
                fieldlist(i).type = System.Enum.Parse(GetType(FieldType), GetSubstbySpace(dr!TYPE_NAME.ToString).ToLower)
                If fieldlist(i).type = FieldType.int Then
                    fieldlist(i).size = 4
                Else
                    ' PRECISION is the character length for text columns and the precision for
                    ' numeric ones; int is fixed at 4 to match FieldDef.
                    fieldlist(i).size = Val(dr!PRECISION.ToString)
                End If
                If fieldlist(i).type = FieldType.numeric Then
                    fieldlist(i).scale = Val(dr!SCALE.ToString)
                Else
                    fieldlist(i).scale = 0
                End If
                ' COLUMN_DEF is the stored default text, later compared as it is with the FieldDef
                ' default.
                fieldlist(i).default = dr!COLUMN_DEF.ToString
                i += 1
            Loop
        End If
        dr.Close()
        conn.Close()
        If i > 0 Then
            ReDim Preserve fieldlist(i - 1)
            Return fieldlist
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Brings a table in line with fields: creates it when missing, else adds missing columns and
    ''' rebuilds any column whose type, size, scale or default differs, filling NULLs with the
    ''' default each time. Columns absent from fields are left alone, and it returns True only when
    ''' it created the table, the other paths ending with the default False.
    ''' </summary>
    Public Function DefTable(ByVal tablename As String, ByVal ParamArray fields() As FieldDef) As Boolean
        If empty(tablename) Then
            Return False
        End If
        If fields Is Nothing Then
            Return False
        End If

        If Not TableExist(tablename) Then
            CreateTable(tablename, fields)
            msg(MsgKind.information, "Table " & tablename & " has created successfully.")
            Return True
        End If
        ' Names are lowered after the create branch, because GetTableStruct reports lower-case
        ' names for the comparison below.
        For i = 0 To fields.Length - 1
            fields(i).name = fields(i).name.ToLower
        Next
        Dim oldfields(MaxTableFields) As FieldDef
        oldfields = GetTableStruct(tablename)

        For i = 0 To fields.Length - 1
            Dim j As Integer = FindFieldbyName(fields(i).name, oldfields)
            If j = -1 Then
                ' The column is added with its DEFAULT clause, then rows that got NULL are set to
                ' the default.
                scan1record("ALTER TABLE " & tablename & " ADD " & fields(i).GetDef)
                scan1record("UPDATE " & tablename & " SET " & fields(i).name & " = " & fields(i).default & " WHERE (" & fields(i).name & " Is NULL)")
                msg(MsgKind.information, "Column " & fields(i).name & " added to Table " & tablename)
            Else
                If Not MatchFieldStruc(fields(i), oldfields(j)) Then
                    ' The old default constraint is dropped before ALTER COLUMN, and the new one
                    ' is named DF__table__field__ so GetDefaultConstraintName finds it next time.
                    Dim invaloldname As String = GetDefaultConstraintName(tablename, fields(i).name)
                    If Not empty(invaloldname) Then
                        scan1record("ALTER TABLE " & tablename & " DROP CONSTRAINT " & invaloldname)
                    End If
                    scan1record("ALTER TABLE " & tablename & " ALTER COLUMN " & fields(i).GetDef(False))
                    If Not empty(fields(i).default) Then
                        scan1record("ALTER TABLE " & tablename & " ADD CONSTRAINT DF__" & tablename & "__" & fields(i).name & "__ DEFAULT " & fields(i).default & " FOR " & fields(i).name)
                    End If

                    scan1record("UPDATE " & tablename & " SET " & fields(i).name & " = " & fields(i).default & " WHERE (" & fields(i).name & " Is NULL)")
                    msg(MsgKind.information, "Column " & fields(i).name & " Updated in Table " & tablename)
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Text before the first space after position 0, trimmed; with no such space the whole string
    ''' is returned trimmed.
    ''' </summary>
    Function GetSubstbySpace(ByVal st As String) As String
        Dim j As Integer = st.IndexOf(" ")
        If j > 0 Then
            Return Trim(st.Substring(0, j))
        Else
            Return Trim(st)
        End If
    End Function
    ''' <summary>
    ''' Index of the first exact, case-sensitive name match, or -1.
    ''' </summary>
    Function FindFieldbyName(ByVal fname As String, ByVal farray() As FieldDef) As Integer
        For i = 0 To farray.Length - 1
            If farray(i).name = fname Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' All five parts must match exactly, so any textual difference in the default, even in
    ''' parentheses, counts as a change and triggers a rebuild.
    ''' </summary>
    Function MatchFieldStruc(ByVal f1 As FieldDef, ByVal f2 As FieldDef) As Boolean
        If f1.name <> f2.name Then Return False
        If f1.type <> f2.type Then Return False
        If f1.size <> f2.size Then Return False
        If f1.scale <> f2.scale Then Return False
        If f1.default <> f2.default Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Goes through scan1record, so it runs on scancon and replaces dr0.
    ''' </summary>
    Function TableExist(ByVal tablename As String) As Boolean
        Return scan1record("SELECT * from sysobjects WHERE id = object_id('" & Replace(tablename, "'", "''") & "')")
    End Function

    ''' <summary>
    ''' Always begins with an identity primary key named code and skips any field of that name in
    ''' fields.
    ''' </summary>
    Function CreateTable(ByVal tablename As String, ByVal ParamArray fields() As FieldDef)
        Dim cmdst As String = "create table " & tablename & " (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY"
        Dim f As FieldDef
        For Each f In fields
            If Not f.name.ToLower = "code" Then cmdst &= "," & f.GetDef
        Next
        cmdst &= ")"
        scan1record(cmdst)
    End Function
    Public Delegate Function GetFieldDefDelegate(ByVal tablename As String) As FieldDef()
    ''' <summary>
    ''' Calls DefTable for each name with the definitions the delegate returns for that name.
    ''' </summary>
    Public Sub DefTables(ByVal getfielddefproc As GetFieldDefDelegate, ByVal ParamArray tablenames() As String)
        Dim i As String
        For Each i In tablenames
            DefTable(i, getfielddefproc(i))
        Next
    End Sub
    ''' <summary>
    ''' Finds a default constraint (sysobjects type d) whose name contains df__ plus the table and,
    ''' separately, the field name; the first match wins.
    ''' </summary>
    Function GetDefaultConstraintName(ByVal table As String, ByVal field As String) As String
        Return getfield("name", "sysobjects", "type='d' and name like'%df__" & table & "%' and name like'%" & field & "%'")
    End Function
#End Region
#Region "database-index"


    ''' <summary>
    ''' Checks master.dbo.sysdatabases over a connection without an initial catalog, since the
    ''' database may not exist yet.
    ''' </summary>
    Function DatabaseExist(ByVal database As String) As Boolean

        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com, False)
        com.CommandText = "SELECT DB_NAME(dbid) FROM master.dbo.sysdatabases where DB_NAME(dbid)='" & Replace(database, "'", "''") & "'"
        Dim dr As SqlClient.SqlDataReader = com.ExecuteReader(CommandBehavior.SingleRow)

        DatabaseExist = dr.Read()
        conn.Close()
    End Function
    ''' <summary>
    ''' Creates the database with its data file in the application's startup folder and the same
    ''' collation text columns get, then sets simple recovery; an existing database is left
    ''' untouched.
    ''' </summary>
    Sub DefDatabase(ByVal database As String)
        database = Trim(database)
        If DatabaseExist(database) Then
            Exit Sub
        End If

        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com, False)

        com.CommandText = "CREATE DATABASE " & database & " ON (NAME=" & database & ", FILENAME='" & Application.StartupPath & "\" & database & ".mdf' ) COLLATE SQL_Latin1_General_CP1256_CI_AS "

        com.ExecuteNonQuery()
        com.CommandText = "ALTER DATABASE " & database & " SET RECOVERY SIMPLE"
        com.ExecuteNonQuery()
        conn.Close()
    End Sub

    Function DefIndex(ByVal tablename As String, ByVal ParamArray name_keys() As String) As Boolean
        'not check for default contraint
        'not check for non-index contraint

        'index_keys will be compared without spaces and in lowercase

        Dim c2, c1 As Integer

        If empty(tablename) Then Return False
        tablename = Trim(tablename)
        If name_keys Is Nothing Then Return False
        If Not TableExist(tablename) Then Return False

        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim com As SqlClient.SqlCommand = New SqlClient.SqlCommand
        initmanualconnection(conn, com)
        com.CommandText = "sp_helpindex"
        com.CommandType = CommandType.StoredProcedure
        Dim tname As SqlClient.SqlParameter = com.Parameters.Add("@objname", SqlDbType.NVarChar, 30)
        tname.Value = tablename

        Dim dr As SqlClient.SqlDataReader = com.ExecuteReader()

        Dim i As Integer = 0
        Dim index_names(100), index_keys(100) As String
        If dr.HasRows Then
            Do While dr.Read()
                index_names(i) = Trim(dr!index_name.ToString.ToLower)
                index_keys(i) = Trim(dr!index_keys.ToString.Replace(" ", "").ToLower)
                i += 1
            Loop
        End If

        Dim recreated As Boolean = False
        ' name_keys holds pairs of index name then comma-separated keys, e.g. DefIndex("h_sar",
        ' "ix_shom", "shom, code") wants ix_shom on shom,code. A missing index is created, one
        ' with different keys is dropped and created again, and a matching one is left.
        For c2 = 1 To name_keys.Length / 2
            Dim invalid As Boolean = False
            Dim nm As String = Trim(name_keys(2 * (c2 - 1)).ToLower)
            Dim ks As String = Trim(name_keys(2 * (c2 - 1) + 1).Replace(" ", "").ToLower)
            ' With no matching name c1 ends at i, an unused slot holding Nothing, so the test
            ' below fails and the index counts as missing.
            For c1 = 0 To i - 1
                If nm = index_names(c1) Then Exit For
            Next
            If nm = index_names(c1) Then

                If ks <> index_keys(c1) Then
                    scan1record("DROP INDEX " & tablename & "." & index_names(c1))
                    invalid = True
                End If
            Else
                invalid = True
            End If
            If invalid Then
                scan1record("CREATE INDEX " & nm & " ON " & tablename & "(" & ks & ")")
                recreated = True
            End If
        Next
        If recreated Then
            msg(MsgKind.information, "Index Collection For Table " & Chr(34) & tablename & Chr(34) & " Successfully Created .")
        End If
        ' Returns True whenever the table exists, whether or not anything changed.
        Return True

    End Function

#End Region

#Region "text functions"
    ''' <summary>
    ''' Converts text from a legacy single-byte character layout to Windows text. The result is
    ''' built reversed and flipped at the end: runs of characters with codes 48 to 125 are reversed
    ''' in place first, so after the final fsis they read in their original order while the rest of
    ''' the line comes out reversed.
    ''' </summary>
    Function sinatowin(ByVal a As String, Optional ByVal ifconvertlines As Boolean = False) As String
        Dim i, j As Integer

        Dim ab As String
        i = 0
        Do While i < a.Length
            Select Case Asc(a.Substring(i, 1))
                ' Inserts a space before each listed code unless a space already precedes it,
                ' moving i past the inserted character.
                Case 146, 148, 150, 152, 154, 156, 158, 160, 167, 169, 171, 173, 225, 226, 229, 230, 233, 235, 237, 239, 241, 244, 246, 249, 252, 253
                    If i > 0 Then If a.Substring(i - 1, 1) <> " " Then a = a.Insert(i, " ") : i += 1
            End Select
            i += 1
        Loop
        For i = 2 To Len(a)
            If Mid(a, i, 1) = "ù" And Mid(a, i - 1, 1) <> " " Then
                a = Mid(a, 1, i - 1) & " " & Mid(a, i)
            End If
        Next
        ' chrt maps each of the ten source characters to the digit at the same position.
        a = chrt(a, "€پ‚ƒ„…†‡ˆ‰", "0123456789")
        i = 1 : j = 0 : Dim l As Integer = Len(a)
        For i = 1 To l
            ab = Mid(a, i, 1)
            ' j marks the start of the current run of codes 48-125; a character outside that range
            ' ends the run, which is then reversed in place.
            If between(Asc(ab), 48, 125) Then
                j = IIf(j = 0, i, j)
            Else
                If j > 0 Then
                    a = Mid(a, 1, j - 1) & fsis(Mid(a, j, i - j)) & Mid(a, i)
                    j = 0
                End If
            End If
            ' For a slash with another slash three places later, the group is rebuilt: the two
            ' characters after the second slash, reversed, come first, the middle part stays, and
            ' the two characters before the first slash, reversed, come last.
            If ab = "/" And i > 2 And i < l - 1 Then
                If Mid(a, i + 3, 1) = "/" Then
                    a = Left(a, i - 3) & fsis(Mid(a, i + 4, 2)) & "/" & Mid(a, i + 1, 2) & "/" & fsis(Mid(a, i - 2, 2)) & Mid(a, i + 6)
                End If
            End If
        Next
        ' Reverses a run that reaches the end of the text.
        If j > 0 Then a = Mid(a, 1, j - 1) & fsis(Mid(a, j))
        a = strt(a, "ٹ", " -")
        a = sinachrttowin(a, ifconvertlines)
        a = strt(a, "ٍ", "ال")
        Return fsis(a)
    End Function
    ''' <summary>
    ''' Maps each character by code: parentheses swap, the listed box codes become box-drawing
    ''' characters when ifconvertlines is set and codes 176-223 become spaces otherwise, and any
    ''' other code found in x is replaced by the character at the same index of y. x and y are
    ''' parallel, so both must change together; unmatched characters pass through.
    ''' </summary>
    Private Function sinachrttowin(ByVal s As String, Optional ByVal ifconvertlines As Boolean = False) As String
        Dim i As Integer
        Dim ab As String
        Dim b As Integer
        Dim x() As Integer = New Integer() {139, 141, 145, 144, 147, 146, 148, 149, 150, 151, 152, 153, 154, 155, 156, 157, 158, 159, 160, 161, 162, 163, 32, 164, 165, 166, 167, 168, 170, 169, 171, 172, 173, 174, 175, 224, 225, 226, 227, 228, 229, 230, 231, 232, 233, 234, 235, 236, 237, 238, 239, 240, 241, 243, 244, 245, 246, 247, 248, 249, 250, 251, 253, 252, 254, 142, 143}
        Dim y As String = ("ـآااببپپتتثثججچچححخخدذ رزژسسششصصضضطظععععغغغغففققككگگللممننوهههيييئ’")

        sinachrttowin = ""
        For i = 0 To Len(s) - 1
            ab = s.Substring(i, 1)
            b = Asc(ab)
            If b = 196000 Or b = 205000 Then
                sinachrttowin &= "-"
            ElseIf b = 40 Then
                sinachrttowin &= ")"
            ElseIf b = 41 Then
                sinachrttowin &= "("
            ElseIf b >= 176 And b <= 223 And Not ifconvertlines Then
                sinachrttowin &= " "
            ElseIf b = 218 Or b = 201 Or b = 213 Or b = 214 Then
                sinachrttowin &= "┌"
            ElseIf b = 196 Or b = 205 Then
                sinachrttowin &= "─"
            ElseIf b = 197 Or b = 206 Or b = 216 Or b = 215 Then
                sinachrttowin &= "┼"
            ElseIf b = 179 Or b = 186 Then
                sinachrttowin &= "│"
            ElseIf b = 194 Or b = 203 Or b = 209 Or b = 210 Then
                sinachrttowin &= "┬"
            ElseIf b = 191 Or b = 187 Or b = 184 Or b = 183 Then
                sinachrttowin &= "┐"
            ElseIf b = 180 Or b = 185 Or b = 181 Or b = 182 Then
                sinachrttowin &= "┤"
            ElseIf b = 217 Or b = 188 Or b = 190 Or b = 189 Then
                sinachrttowin &= "┘"
            ElseIf b = 193 Or b = 202 Or b = 207 Or b = 208 Then
                sinachrttowin &= "┴"
            ElseIf b = 192 Or b = 200 Or b = 212 Or b = 211 Then
                sinachrttowin &= "└"
            ElseIf b = 195 Or b = 204 Or b = 198 Or b = 199 Then
                sinachrttowin &= "├"
            ElseIf b = 32 Or between(b, 176, 223) Then
                sinachrttowin &= " "
            Else
                For j = 0 To x.Length - 1
                    If b = x(j) Then
                        ab = y.Substring(j, 1)
                        Exit For
                    End If
                Next j

                sinachrttowin &= ab
            End If

        Next i

    End Function
#End Region

#Region "form"
    ''' <summary>
    ''' Standard setup for a form: right-to-left, default font, border, centred, no maximise for
    ''' Fixed borders, and OK/Cancel buttons bound so ShowDialog returns OK or Cancel. It then wires
    ''' navigation, date and number boxes, combo list height and select-on-enter through the whole
    ''' control tree, so forms built in code add their controls before calling it.
    ''' </summary>
    Sub SetForm(ByVal myform As Form, Optional ByVal border As FormBorderStyle = FormBorderStyle.FixedSingle, Optional ByVal DefaultButton As Button = Nothing, Optional ByVal CancelButton As Button = Nothing, Optional ByVal AskForContentChange As Boolean = False)
        ' When a file exists at that path, the form's name shows as its tooltip.
        If System.IO.File.Exists("c:\modir.txt") Then SetToolTip(myform, myform.Name)
        myform.AutoScale = False
        myform.RightToLeft = RightToLeft.Yes
        myform.Font = FormDefaultFont
        myform.FormBorderStyle = border
        myform.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        If border.ToString.IndexOf("Fixed") >= 0 Then myform.MaximizeBox = False

        If Not DefaultButton Is Nothing Then
            DefaultButton.NotifyDefault(True)
            DefaultButton.DialogResult = DialogResult.OK
            myform.AcceptButton = DefaultButton
        End If
        If Not CancelButton Is Nothing Then
            CancelButton.DialogResult = DialogResult.Cancel
            myform.CancelButton = CancelButton
        End If
        ' Every form title is replaced by AuthorSt2, overriding any title set before.
        myform.Text = AuthorSt2

        SetTextboxArrowKeys(myform)
        SetDateTextLeave(myform)
        SetNumTextChange(myform)
        SetComboMaxDropDown(myform)
        SetTextBoxEnter(myform)
        ' With AskForContentChange, combo tracking starts now and closing asks for confirmation
        ' whenever ContentChanged finds edits.
        If AskForContentChange Then
            SetCombosChangeEvent(myform)
            AddHandler myform.Closing, AddressOf Form_Closing
        End If
        AddHandler myform.Closed, AddressOf Form_Closed
        myform.StartPosition = FormStartPosition.CenterScreen
    End Sub
    ''' <summary>
    ''' When a form whose parent form is named main closes, makes all of main's top menu items and
    ''' its first toolbar visible again.
    ''' </summary>
    Private Sub Form_Closed(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsNothing(sender.parentform) Then
            If sender.parentform.name.tolower = "main" Then
                Dim c As MenuItem
                For Each c In sender.parentform.Menu.MenuItems
                    c.Visible = True
                Next
                Dim t As ToolBar
                t = getchildcontrol(sender.parentform, "ToolBar")
                If Not t Is Nothing Then t.Visible = True
            End If
        End If

    End Sub
    Private Sub Form_Closing(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        ' msg with warning returns True only for Yes, so No cancels the close.
        If ContentChanged(sender) Then e.Cancel = Not msg(MsgKind.warning, "اطلاعات تغيير كرده است. آيا نسبت به خروج مطمئن هستيد؟")
    End Sub
#End Region

#Region "access"
    ''' <summary>
    ''' The numbers are the codes stored in the AccessKind table and used as kind in accessuser, so
    ''' existing values must not change.
    ''' </summary>
    Enum AccessKind
        None = 0
        CreateNewDore = 1
        Export2Dastgah = 2
        ImportFromDastgah = 3
        PrintGabz = 4
        ManualEdit1 = 5
        SodorSanad = 6
        Close1 = 7
        ManualEdit2 = 8
        Close2 = 10
        EditMosh = 21
        DeleteMosh = 22
        CreateBackup = 23
        EditUsers = 24
        EditOptions = 25
        EditTarefe = 26
        EditMali = 27
        SabtGabzBank = 28
        RepBank = 29
        RepModir = 30
        RepMali = 31
        RepMosh = 32
        EditBankAsnad = 33
    End Enum
    ''' <summary>
    ''' Title for each kind; None, RepMosh and EditBankAsnad have no case and get an empty string.
    ''' </summary>
    Function GetAccessKindString(ByVal kind As AccessKind)
        Select Case kind
            Case AccessKind.CreateNewDore : Return "ايجاد دوره جديد"
            Case AccessKind.Export2Dastgah : Return "انتقال اطلاعات به دستگاههاي قرائت"
            Case AccessKind.ImportFromDastgah : Return "دريافت اطلاعات از دستگاههاي قرائت"
            Case AccessKind.PrintGabz : Return "چاپ قبض"
            Case AccessKind.ManualEdit1 : Return "اصلاح اوليه قبوض"
            Case AccessKind.SodorSanad : Return "صدور سند"
            Case AccessKind.Close1 : Return "بستن موقت دوره"
            Case AccessKind.ManualEdit2 : Return "اصلاح نهايي قبوض"
            Case AccessKind.Close2 : Return "بستن نهايي دوره"
            Case AccessKind.EditMosh : Return "ويرايش اطلاعات مشتركين"
            Case AccessKind.DeleteMosh : Return "حذف مشترك"
            Case AccessKind.CreateBackup : Return "تهيه پشتيبان"
            Case AccessKind.EditUsers : Return "ويرايش كاربران"
            Case AccessKind.EditOptions : Return "ويرايش پارامترها"
            Case AccessKind.EditTarefe : Return "ويرايش تعرفه ها"
            Case AccessKind.EditMali : Return "ويرايش اسناد مالي مشتركين"
            Case AccessKind.SabtGabzBank : Return "ثبت قبوض پرداخت شده"
            Case AccessKind.RepBank : Return "گزارشات كنترلي بانكها"
            Case AccessKind.RepMali : Return "گزارشات مالي"
            Case AccessKind.RepModir : Return "آمار، نمودارها و گزارشات مديريتي"
            Case Else : Return ""
        End Select

    End Function
    ''' <summary>
    ''' Syncs the AccessKind table with every enum value, None included.
    ''' </summary>
    Sub SetAccessKinds()
        Dim k As AccessKind
        For Each k In [Enum].GetValues(GetType(AccessKind))
            SetAccessKind(k, GetAccessKindString(k))
        Next
    End Sub
    ''' <summary>
    ''' scan1record leaves dr0 on the found row, so the stored name is read from it; a missing code
    ''' is inserted with IDENTITY_INSERT on so it keeps the enum's number.
    ''' </summary>
    Sub SetAccessKind(ByVal code As Integer, ByVal name As String)
        If scan1record("select * from AccessKind where code=" & zstr(code)) Then
            If dr0("name").ToString <> name Then
                updaterecord("AccessKind", "name=" & sstr(name), "code=" & zstr(code))
            End If
        Else
            scan1record("SET IDENTITY_INSERT AccessKind ON " & _
                    "insert into AccessKind (code,name) values (" & zstr(code) & "," & sstr(name) & _
                    ") SET IDENTITY_INSERT AccessKind OFF")
        End If
    End Sub
    ''' <summary>
    ''' A current user named admin always passes. Otherwise a user passes with a direct accessuser
    ''' row for the kind whose expire, when set, is later than now, or with any row for the kind
    ''' held by the user named in its userequal column; with showmsg a refusal shows an error.
    ''' </summary>
    Function GetAccess(ByVal kind As AccessKind, Optional ByVal usercode As Integer = 0, Optional ByVal showmsg As Boolean = False) As Boolean
        If Currentusername.ToLower = "admin" Then Return True
        usercode = IIf(usercode = 0, Currentusercode, usercode)
        Dim userequalcode As String = getfield("userequal", "users", "code=" & Str(usercode))
        Dim directgrant As Boolean = findrecordcond("accessuser", "code", "opr=" & Str(usercode) & " and kind=" & zstr(kind))
        If directgrant Then
            Dim expire As String = getfield("expire", "accessuser", "opr=" & Str(usercode) & " and kind=" & zstr(kind))
            If Not empty(expire) Then
                ' String comparison against yyyymmdd-HHMMSS, so expire must use the same layout,
                ' e.g. 13800101-000000.
                directgrant = shamsitoday(True) < expire
            End If
        End If
        Dim indirectgrant As Boolean = False
        If Val(userequalcode) > 0 Then
            ' The userequal user's grant is checked for existence only; its expire is not read.
            indirectgrant = findrecordcond("accessuser", "code", "opr=" & Str(userequalcode) & " and kind=" & zstr(kind))
        End If
        GetAccess = directgrant Or indirectgrant
        If Not GetAccess And showmsg Then msg(MsgKind.error, "اين امكان در اختيار شما نيست")

    End Function

#End Region

#Region "control"


    ''' <summary>
    ''' Sets Enabled, late-bound, on direct children only.
    ''' </summary>
    Sub enablecontrols(ByVal cn As System.Windows.Forms.Control, Optional ByVal en As Boolean = True)
        Dim i As Integer
        Dim c As Object
        For i = 0 To cn.Controls.Count - 1
            c = cn.Controls.Item(i)
            c.enabled = en
        Next i
    End Sub
    Sub clearcontrols(ByVal cn As Control, Optional ByVal withlables As Boolean = False)
        ' Purpose  : Use this function to clean out the controls of unwanted data
        ' Inputs   : The Control's parent
        ' Outputs  : None
        Dim i As Integer

        For i = 0 To cn.Controls.Count - 1
            If TypeOf (cn.Controls.Item(i)) Is TextBox Then
                Dim tcontrol As TextBox = DirectCast(cn.Controls.Item(i), TextBox)
                tcontrol.Text = ""
            ElseIf TypeOf (cn.Controls.Item(i)) Is CheckBox Then
                Dim bcontrol As CheckBox = DirectCast(cn.Controls.Item(i), CheckBox)
                bcontrol.Checked = False
            ElseIf TypeOf (cn.Controls.Item(i)) Is ComboBox Then
                Dim ccontrol As ComboBox = DirectCast(cn.Controls.Item(i), ComboBox)
                If ccontrol.Items.Count > 0 Then ccontrol.SelectedIndex = 0
            ElseIf TypeOf (cn.Controls.Item(i)) Is DateTimePicker Then
                Dim dcontrol As DateTimePicker = DirectCast(cn.Controls.Item(i), DateTimePicker)
                dcontrol.Text = "00:00"
            ElseIf withlables And TypeOf (cn.Controls.Item(i)) Is Label Then
                Dim lcontrol As Label = DirectCast(cn.Controls.Item(i), Label)
                lcontrol.Text = ""
            ElseIf cn.Controls.Item(i).Controls.Count > 0 Then
                clearcontrols(cn.Controls.Item(i), withlables)
            End If
        Next i

    End Sub
    ''' <summary>
    ''' True at the first modified leaf, a TextBox with Modified set or a ComboBox tagged changed;
    ''' containers are searched rather than checked themselves.
    ''' </summary>
    Function ContentChanged(ByVal cn As Control) As Boolean
        Dim c As Control
        For Each c In cn.Controls
            If c.Controls.Count > 0 Then
                If ContentChanged(c) Then Return True
            Else
                If ControlModify(c) Then Return True
            End If
        Next
        Return False
    End Function
    Function ControlModify(ByVal c As Control) As Boolean
        If TypeOf (c) Is ComboBox Then
            Return c.Tag = "changed"
        ElseIf TypeOf (c) Is TextBox Then
            Dim t As TextBox = c
            Return t.Modified
        End If
        Return False
    End Function
    ''' <summary>
    ''' Resets exactly what ContentChanged checks, so a later close no longer asks.
    ''' </summary>
    Sub SetControls2NotChanged(ByVal cn As Control)
        Dim c As Control
        For Each c In cn.Controls
            If c.Controls.Count > 0 Then
                SetControls2NotChanged(c)
            ElseIf TypeOf (c) Is ComboBox Then
                c.Tag = 0.ToString
            ElseIf TypeOf (c) Is TextBox Then
                Dim t As TextBox = c
                t.Modified = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ctrl+Enter, which Text_KeyDown and Combo_KeyDown leave unhandled.
    ''' </summary>
    Function listkey(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
        Return e.Control And e.KeyCode = Keys.Enter
    End Function

    ''' <summary>
    ''' Sum of the heights of visible direct children; setformheight sets the client height to it,
    ''' which fits only when children are stacked without gaps.
    ''' </summary>
    Private Function getcontrolsheights(ByVal cn As Control) As Integer
        Dim i As Integer
        Dim Sum As Integer = 0
        For i = 0 To cn.Controls.Count - 1
            If cn.Controls.Item(i).Visible Then
                Sum += cn.Controls.Item(i).Height
            End If
        Next i
        Return Sum
    End Function
    Sub setformheight(ByVal myform As Form)
        Dim size As Size = New Size(myform.ClientSize.Width, getcontrolsheights(myform))
        myform.ClientSize = size
    End Sub
    ''' <summary>
    ''' First direct child whose runtime type name equals childtype exactly, such as StatusBar;
    ''' nested controls are not searched.
    ''' </summary>
    Function getchildcontrol(ByVal parent As Control, ByVal childtype As String) As Control
        Dim i As Integer
        For i = 0 To parent.Controls.Count - 1
            If TypeName(parent.Controls.Item(i)) = childtype Then Return parent.Controls.Item(i)
        Next
        Return Nothing
    End Function
#End Region

#Region "text - form"

    ''' <summary>
    ''' Translates captions of buttons, labels and check boxes, children first: the current text is
    ''' looked up in langtext under any of the four language columns and replaced by the column
    ''' named after currentlang, and an empty result leaves the text as it is.
    ''' </summary>
    Sub setformtext(ByVal mycontrol)
        Dim i As Integer
        If currentlang = lang.english Then
            mycontrol.RightToLeft = RightToLeft.No
        Else
            mycontrol.RightToLeft = RightToLeft.Yes
        End If
        If TypeOf (mycontrol) Is Menu Then
            setformtextmenu(mycontrol)
        Else
            For i = 0 To mycontrol.Controls.Count - 1
                If mycontrol.Controls(i).Controls.Count > 0 Then setformtext(mycontrol.Controls(i))
                Dim tsti As Control = mycontrol.Controls(i)
                Dim tsttext As String = ""
                Dim sstst As String = sstr(tsti.Text)

                If TypeOf (tsti) Is Button Or TypeOf (tsti) Is Label Or TypeOf (tsti) Is CheckBox Then
                    If Not Trim(sstst) = "''" Then
                        ' currentlang.ToString gives the member name, e.g. farsi, used as the
                        ' column name.
                        tsttext = getfield(currentlang.ToString, "langtext", "english=" & sstst & " or farsi=" & sstst & " or arabic=" & sstst & " or kurdish=" & sstst)
                    End If
                    If Not Trim(tsttext) = "" Then
                        tsti.Text = tsttext
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Same lookup for menu items, recursing into each item's sub-items before translating the item
    ''' itself.
    ''' </summary>
    Private Sub setformtextmenu(ByVal mn)
        Dim m As MenuItem
        For i = 0 To mn.MenuItems.Count - 1
            If mn.MenuItems.Count > 0 Then setformtextmenu(mn.MenuItems(i))
            m = mn.MenuItems(i)
            Dim tsttext As String = ""
            Dim sstst As String = sstr(m.Text)
            tsttext = getfield(currentlang.ToString, "langtext", "english=" & sstst & " or farsi=" & sstst & " or arabic=" & sstst & " or kurdish=" & sstst)
            If Not Trim(tsttext) = "" Then
                m.Text = tsttext
            End If
        Next
    End Sub

#End Region

#Region "start-bar"

    ''' <summary>
    ''' Removes all panels, including the shortcut hints addmenuitem added.
    ''' </summary>
    Sub ClearStatusBar(ByVal myform As Form)
        Dim c As Control = getchildcontrol(myform, "StatusBar")
        If Not c Is Nothing Then
            Dim sb As StatusBar = c
            sb.Panels.Clear()
        End If
    End Sub

#End Region

#Region "shomare-functions"

    ''' <summary>
    ''' Guards the array index so an out-of-range state gives an empty string.
    ''' </summary>
    Function GetCheckState(ByVal state As CheckStates) As String
        If state >= 0 And state < CheckStatesF.Length Then
            Return CheckStatesF(state)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Reads the shom of the h_sar row with that code and returns the MaxShomLen characters after
    ''' topshom as a number, so topshom 0012 and shom 0012000500000000 give 5.
    ''' </summary>
    Function GetSmallShombyCode(ByVal topshom As String, ByVal code As String) As String
        Dim sh As String = getfield("shom", "h_sar", "code=" & zstr(code))
        Return Val(sh.Substring(topshom.Length, MaxShomLen))
    End Function
    Function GetSmallShombyShom(ByVal topshom As String, ByVal shom As String) As String
        Return Val(shom.Substring(topshom.Length, MaxShomLen))
    End Function
    ''' <summary>
    ''' Builds a full shom: topshom plus smallshom zero-padded to MaxShomLen, then zero-padded on
    ''' the right to MaxShomAllLen, so 0012 and 5 give 0012000500000000.
    ''' </summary>
    Function GetLargeShom(ByVal topshom As String, ByVal smallshom As String) As String
        Return (topshom & smallshom.PadLeft(MaxShomLen, "0")).PadRight(MaxShomAllLen, "0")
    End Function

    ''' <summary>
    ''' Joins the titles of each level of a shom with " - ", taking the shom from the code's h_sar
    ''' row or the argument. Each level's title comes from the h_sar row whose shom is that prefix
    ''' padded with zeros, e.g. 0012 reads row 0012000000000000, and it stops at the first level
    ''' whose digits are zero.
    ''' </summary>
    Function GetHesOnv(Optional ByVal code As String = "", Optional ByVal shom As String = "") As String
        Dim fullshom, j1, j2, j3, j4 As String
        GetHesOnv = ""
        If Not Trim(code) = "" Then
            fullshom = getfield("shom", "h_sar", "code=" & zstr(code))
        ElseIf Not Trim(shom) = "" Then
            fullshom = shom
        Else
            Return ""
        End If
        j1 = substr(fullshom, 0, MaxShomLen)
        If Val(j1) > 0 Then
            GetHesOnv = getfield("title", "h_sar", "shom=" & sstr(j1 & zero(MaxShomAllLen - MaxShomLen)))
            j2 = substr(fullshom, MaxShomLen, MaxShomLen)
            If Val(j2) > 0 Then
                GetHesOnv &= " - " & getfield("title", "h_sar", "shom=" & sstr(j1 & j2 & zero(MaxShomAllLen - MaxShomLen * 2)))
                j3 = substr(fullshom, MaxShomLen * 2, MaxShomLen)
                If Val(j3) > 0 Then
                    GetHesOnv &= " - " & getfield("title", "h_sar", "shom=" & sstr(j1 & j2 & j3 & zero(MaxShomAllLen - MaxShomLen * 3)))
                    j4 = substr(fullshom, MaxShomLen * 3, MaxShomLen)
                    If Val(j4) > 0 Then
                        GetHesOnv &= " - " & getfield("title", "h_sar", "shom=" & sstr(j1 & j2 & j3 & j4))
                    End If
                End If
            End If

        End If

    End Function


    ''' <summary>
    ''' One label when mabbed is larger, the other when mabbes is larger, and an empty string when
    ''' they are equal.
    ''' </summary>
    Function GetBedBesSt(ByVal mabbed As Double, ByVal mabbes As Double) As String
        If mabbed > mabbes Then
            Return "بدهكار"
        ElseIf mabbed < mabbes Then
            Return "بستانكار"
        Else
            Return ""
        End If
    End Function

#End Region

#Region "text s,i,d"
    ''' <summary>
    ''' Blank becomes 0 and anything else is trimmed, so a blank number still yields valid SQL.
    ''' </summary>
    Shared Function zstr(ByVal _s As String) As String
        zstr = IIf(Trim(_s) = "", "0", Trim(_s))
    End Function
    ''' <summary>
    ''' Normalises letter forms before text reaches SQL: the numeric reference &amp;#1740; (seven
    ''' characters) and two alternative letter code points are each replaced by the single form the
    ''' queries use.
    ''' </summary>
    Shared Function correctst(ByVal s As String)
        Dim i As Integer = s.IndexOf("&#1740;")
        Do While Not i = -1
            s = Left(s, i) & "ي" & Right(s, Len(s) - i - 7)
            i = s.IndexOf("&#1740;")
        Loop
        i = s.IndexOf("ک"c)
        Do While Not i = -1
            s = Left(s, i) & "ك" & Right(s, Len(s) - i - 1)
            i = s.IndexOf("ک"c)
        Loop
        i = s.IndexOf("ی"c)
        Do While Not i = -1
            s = Left(s, i) & "ي" & Right(s, Len(s) - i - 1)
            i = s.IndexOf("ی"c)
        Loop
        Return s
    End Function
    ''' <summary>
    ''' Turns text into a quoted SQL literal: doubles single quotes, trims, wraps in quotes and
    ''' normalises letters through correctst, so O'Neil gives 'O''Neil'.
    ''' </summary>
    Shared Function sstr(ByVal _s As String) As String
        sstr = correctst("'" & Trim(_s.Replace("'", "''")) & "'")
    End Function
    ''' <summary>
    ''' Instance copy of sstr giving the same result.
    ''' </summary>
    Function sstrd(ByVal _s As String) As String
        sstrd = correctst("'" & Trim(_s.Replace("'", "''")) & "'")
    End Function

#End Region

#Region "text i,d,m,s"

    ''' <summary>
    ''' Information and error only show the message and return False; delete, warning and Confirm
    ''' ask Yes/No with No as the default button and return True only for Yes. A non-empty message2
    ''' goes on a new line.
    ''' </summary>
    Function msg(Optional ByVal kind As MsgKind = MsgKind.information, Optional ByVal message As String = "", Optional ByVal message2 As String = "") As Boolean
        message &= IIf(empty(message2), "", newline & message2)
        Select Case kind
            Case MsgKind.information
                MsgBox(message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxRight, "اطلاع")
            Case MsgKind.delete
                ' Delete falls back to a standard question when no message is given.
                message = IIf(message = "", "آيا گزينه انتخاب شده حذف شود؟", message)
                Return MsgBox(message, MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "هشدار") = MsgBoxResult.Yes
            Case MsgKind.warning, MsgKind.Confirm
                Return MsgBox(message, MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "هشدار") = MsgBoxResult.Yes
            Case MsgKind.error
                MsgBox(message, MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Critical, "خطا")
        End Select
        Return False
    End Function
    ''' <summary>
    ''' True for Nothing, a string that is blank or 0 after trimming, or a numeric zero; strings
    ''' such as 00 or 0.0 are not empty, and any other object never is.
    ''' </summary>
    Function empty(ByVal o) As Boolean
        If IsNothing(o) Then Return True
        If TypeOf (o) Is String Then
            Return Trim(o) = "" Or Trim(o) = "0"
        ElseIf IsNumeric(o) Then
            Return o = 0
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Zero-pads by taking the rightmost len characters: strz(5, 2) is 05, and a longer value is
    ''' cut from the left, so strz(12345, 4) is 2345.
    ''' </summary>
    Function strz(ByVal i As Integer, ByVal len As Integer) As String
        Dim s As String = "0000000000" & trimstr(i)
        Return Right(s, len)
    End Function
    ''' <summary>
    ''' Str puts a leading space before non-negative numbers, which Trim removes.
    ''' </summary>
    Function trimstr(ByVal i As Long) As String
        Return Trim(Str(i))
    End Function
    ''' <summary>
    ''' Groups thousands with commas and rounds away decimals, e.g. 1234567.8 gives 1,234,568.
    ''' </summary>
    Function fnts(ByVal number As String) As String
        Return Format(Val(number), "###,###,###,###")
    End Function

#End Region

#Region "text b,c,e"
    ''' <summary>
    ''' Shows a form with the given direction: modal when locked, else as an MDI child of _me; with
    ''' neither it is not shown at all.
    ''' </summary>
    Sub act(ByVal _form As Form, ByVal _me As Form, Optional ByVal locked As Boolean = False, Optional ByVal _RightToLeft As RightToLeft = Windows.Forms.RightToLeft.Yes)
        _form.RightToLeft = _RightToLeft
        If locked Then
            _form.ShowDialog()
        ElseIf Not IsNothing(_me) Then
            _form.MdiParent = _me
            _form.Show()
        End If
    End Sub

#End Region

#Region "text-others"
    Function getbool(ByVal o) As Boolean
        If TypeOf (o) Is Boolean Then Return o Else Return False
    End Function
    ''' <summary>
    ''' Numbers lose trailing zeros and keep at most three decimals, so 1.50000 gives 1.5; other
    ''' text is returned unchanged.
    ''' </summary>
    Function floatstr(ByVal st As String) As String
        If IsNumeric(st) Then
            Return Val(st).ToString("0.###")
        Else
            Return st
        End If


    End Function
    ''' <summary>
    ''' Spells a number in words from table a, ignoring sign: up to 20 directly, tens at index
    ''' n/10+18 (20 at 20, 90 at 27), hundreds at index n/100+27 (100 at 28), and thousands,
    ''' millions and billions by recursion with the word written in the literal. 125 becomes a(28),
    ''' a(20) and a(5) joined by " و ", and 10^12 or more falls back to Str.
    ''' </summary>
    Function n2a(ByVal n As Decimal) As String
        n = Math.Abs(n)
        Dim a() As String = _
            New String(39) {"صفر", "يك", "دو", "سه", _
                "چهار", "پنج", "شش", "هفت", "هشت", "نه", _
                "ده", "يازده", "دوازده", "سيزده", "چهارده", "پانزده", _
                    "شانزده", "هفده", "هجده", "نوزده", "بيست", "سي", "چهل", "پنجاه", "شصت", "هفتاد", "هشتاد", _
                    "نود", "صد", "دويست", "سيصد", "چهارصد", "پانصد", "ششصد", _
                    "هفتصد", "هشتصد", "نهصد", "هزار", "ميليون", "ميليارد"}

        If n <= 20 Then
            Return a(n)
        ElseIf n < 100 Then
            If n Mod 10 <> 0 Then
                Return a(Int(n / 10) + 18) + " و " + n2a(n Mod 10)
            Else
                Return a(Int(n / 10) + 18)
            End If
        ElseIf n < 1000 Then
            If n Mod 100 <> 0 Then
                Return a(Int(n / 100) + 27) + " و " + n2a(n Mod 100)
            Else
                Return a(Int(n / 100) + 27)
            End If
        ElseIf n < 1000000 Then
            If n Mod 1000 <> 0 Then
                Return n2a(Int(n / 1000)) + " هزار و " + n2a(n Mod 1000)
            Else
                Return n2a(Int(n / 1000)) + " هزار "
            End If
        ElseIf n < 1000000000 Then
            If n Mod 1000000 <> 0 Then
                Return n2a(Int(n / 1000000)) + " ميليون و " + n2a(n Mod 1000000)
            Else
                Return n2a(Int(n / 1000000)) + " ميليون "
            End If
        ElseIf n < 1000000000000 Then
            If n Mod 1000000000 <> 0 Then
                Return n2a(Int(n / 1000000000)) + " ميليارد و " + n2a(n Mod 1000000000)
            Else
                Return n2a(Int(n / 1000000000)) + " ميليارد "
            End If
        Else
            n2a = Str(n)
        End If
    End Function
    Function GetCurrencyUnit() As String
        Return "ريال"
    End Function
#End Region
#Region "text s,d"

    ''' <summary>
    ''' Case-insensitive by default; an empty substring always matches.
    ''' </summary>
    Public Function strinstr(ByVal substring As String, ByVal mainstring As String, Optional ByVal casesensitive As Boolean = False) As Boolean
        Dim s1 As String = substring
        Dim s2 As String = mainstring
        If Not casesensitive Then
            s1 = s1.ToLower
            s2 = s2.ToLower
        End If
        Return s2.IndexOf(s1) >= 0
    End Function

    ' ****************************************************************************** '
    '
    '           Name:           zero
    '           Inputs:         i:          length
    '           Outputs:        string of zero
    '           Effects:        returns a string for given length
    '                           for example for the given length of 5, it returns a string "00000"
    '
    '
    ' ****************************************************************************** '
    Function zero(ByVal len As Integer) As String
        zero = Space(len).Replace(" ", "0")
    End Function

    ' ****************************************************************************** '
    '
    '           Name:           substr
    '           Inputs:         st:         main string
    '                           i:          begin of sub string
    '                           len:        length of sub string
    '                           pad:        pad left with spaces up to the given length
    '           Outputs:        sub string
    '           Effects:        returns a sub string
    '                           for example for given string: "abcde", i=0, len=2, pad=false results: "ab"
    '                                                                     i=2, len=2, pad=false results: "cd"
    '                                                         "12345", i=2, len=3, pad=false results: "345"
    '                                                                  i=0, len=0, pad=false results: "12345"
    '
    '
    ' ****************************************************************************** '
    Public Function substr(ByVal st As String, ByVal i As Integer, Optional ByVal len As Integer = 0, Optional ByVal pad As Boolean = False) As String
        substr = ""
        ' A start past the end or a negative len gives an empty string, which pad then fills with
        ' spaces up to len.
        If i >= st.Length Or len < 0 Then
            substr = ""
        ElseIf len = 0 Then
            substr = st.Substring(i, st.Length - i)
        ElseIf i + len <= st.Length Then
            substr = st.Substring(i, len)
        Else
            substr = st.Substring(i, st.Length - i)
        End If
        If pad Then
            substr = substr.PadLeft(len, " ")
        End If
        Return substr
    End Function


    ''' <summary>
    ''' Next free level number under MainShom: the largest MaxShomLen-character segment right after
    ''' the prefix among h_sar rows with that prefix, plus one and unpadded; with 0012000500000000
    ''' under 0012 it returns 6, and with no such rows 1.
    ''' </summary>
    Function GetNewShom(ByVal MainShom As String) As String
        Return CStr(Val(getfield("MAX(SUBSTRING(shom, " & Str(MainShom.Length + 1) & ", " & Str(MaxShomLen) & "))", "h_sar", " SUBSTRING(shom, 1, " & Str(MainShom.Length) & ")='" & MainShom.Replace("'", "''") & "'")) + 1)
    End Function

#End Region
#Region "form.label.textbox"

    ''' <summary>
    ''' Modal dialog for one date or a from/to pair, pre-filled from DefDate1 and DefDate2 in
    ''' display form. On OK it stores the typed dates back in save form yyyymmdd and returns True;
    ''' cancel returns False and leaves them in display form.
    ''' </summary>
    Function GetDate(Optional ByVal fromto As Boolean = False, Optional ByVal labeltext As String = "") As Boolean
        Dim lh As Integer = 25
        Dim currenth As Integer = lh
        Dim myform As Form = New Form
        myform.RightToLeft = RightToLeft.Yes
        myform.Font = FormDefaultFont
        Dim g As Graphics = myform.CreateGraphics()
        ' At least 300 wide, wider when the bold label needs it.
        myform.Width = CInt(Math.Max(300, g.MeasureString(labeltext, New Font(FormDefaultFont, FontStyle.Bold)).Width + 50))

        Dim mylbl1 As Label = New Label
        Dim mylbl2 As Label = New Label
        Dim mylbl3 As Label = New Label
        mylbl1.AutoSize = True
        mylbl2.AutoSize = True
        mylbl3.AutoSize = True

        Dim mytxt1 As TextBox = New TextBox
        Dim mytxt2 As TextBox = New TextBox
        mytxt1.MaxLength = 10
        mytxt2.MaxLength = 10

        If Not empty(labeltext) Then
            mylbl1.Font = New Font(FormDefaultFont, FontStyle.Bold)
            mylbl1.Text = labeltext
            mylbl1.Left = CSng((myform.Width - g.MeasureString(mylbl1.Text, FormDefaultFont).Width - 20) / 2)
            mylbl1.Top = currenth
            currenth += lh
            myform.Controls.Add(mylbl1)
        End If
        currenth += lh

        mylbl2.Text = IIf(fromto, "از تاريخ", "در تاريخ")
        mylbl2.Left = CSng((myform.Width - g.MeasureString(mylbl2.Text, FormDefaultFont).Width) / 2)
        mylbl2.Top = currenth
        currenth += lh
        myform.Controls.Add(mylbl2)

        ' The name contains date, so SetForm wires the leave handler that normalises what is
        ' typed.
        mytxt1.Name = "tdate1"
        mytxt1.Width = 100
        mytxt1.Left = CInt((myform.Width - mytxt1.Width) / 2)
        DefDate1 = setdateforview(DefDate1)
        DefDate2 = setdateforview(DefDate2)
        mytxt1.Text = DefDate1
        mytxt1.Top = currenth
        currenth += lh
        myform.Controls.Add(mytxt1)

        If fromto Then
            currenth += lh
            mylbl3.Text = "تا تاريخ"
            mylbl3.Left = CSng((myform.Width - g.MeasureString(mylbl3.Text, FormDefaultFont).Width) / 2)
            mylbl3.Top = currenth
            currenth += lh
            myform.Controls.Add(mylbl3)

            mytxt2.Name = "tdate1"
            mytxt2.Width = 100
            mytxt2.Text = DefDate2
            mytxt2.Left = CInt((myform.Width - mytxt2.Width) / 2)
            mytxt2.Top = currenth
            currenth += lh
            myform.Controls.Add(mytxt2)
        End If
        currenth += lh


        Dim okbutton As Button = New Button
        okbutton.Text = "ادامه"
        myform.Controls.Add(okbutton)
        okbutton.Width = 80
        okbutton.Top = currenth
        ' Centres the two 80-wide buttons with an 80 gap: on a 300-wide form OK sits at 190 and
        ' cancel at 30.
        okbutton.Left = CInt(myform.Width - (myform.Width - okbutton.Width * 3) / 2 - okbutton.Width)

        Dim cancelbutton As Button = New Button
        cancelbutton.Text = "انصراف"
        myform.Controls.Add(cancelbutton)
        cancelbutton.Width = okbutton.Width
        cancelbutton.Top = okbutton.Top
        cancelbutton.Left = CInt(okbutton.Left - cancelbutton.Width * 2)

        myform.Height = currenth + okbutton.Height + 50
        ' SetForm binds the two buttons so ShowDialog returns OK or Cancel.
        SetForm(myform, FormBorderStyle.FixedDialog, okbutton, cancelbutton)

        If myform.ShowDialog = DialogResult.OK Then
            DefDate1 = setdateforsave(mytxt1.Text)
            If fromto Then DefDate2 = setdateforsave(mytxt2.Text)
            GetDate = True
        Else
            GetDate = False
        End If

    End Function

    ''' <summary>
    ''' Modal single-line prompt whose value is updated only on OK; IsNumber names the box num1 so
    ''' SetForm wires digits-only filtering, and initconnection uses this prompt to ask for a server
    ''' name.
    ''' </summary>
    Function GetString(ByVal title As String, ByRef value As String, Optional ByVal IsNumber As Boolean = False, Optional ByVal _len As Integer = 500, Optional ByVal right2left As RightToLeft = Windows.Forms.RightToLeft.Yes) As Boolean
        Dim myform As Form = New Form
        myform.Font = FormDefaultFont
        Dim g As Graphics = myform.CreateGraphics()
        myform.Width = CInt(Math.Max(300, g.MeasureString(title, New Font(FormDefaultFont, FontStyle.Bold)).Width + 50))
        Dim lh As Integer = 25
        Dim currenth As Integer = lh

        Dim mylbl1 As Label = New Label
        mylbl1.AutoSize = True
        Dim mytxt1 As TextBox = New TextBox
        mylbl1.Font = New Font(FormDefaultFont, FontStyle.Bold)
        mylbl1.Text = title
        mylbl1.Left = CSng((myform.Width - g.MeasureString(mylbl1.Text, FormDefaultFont).Width - 20) / 2)
        mylbl1.Top = currenth
        currenth += lh
        myform.Controls.Add(mylbl1)

        currenth += lh
        mytxt1.Width = 200
        mytxt1.Left = CInt((myform.Width - mytxt1.Width) / 2)
        If IsNumber Then mytxt1.Name = "num1"
        mytxt1.Text = value
        mytxt1.MaxLength = _len
        mytxt1.Top = currenth
        currenth += lh
        myform.Controls.Add(mytxt1)

        currenth += lh
        Dim okbutton As Button = New Button
        okbutton.Text = "ادامه"
        myform.Controls.Add(okbutton)
        okbutton.Width = 80
        okbutton.Top = currenth
        okbutton.Left = CInt(myform.Width - (myform.Width - okbutton.Width * 3) / 2 - okbutton.Width)

        Dim cancelbutton As Button = New Button
        cancelbutton.Text = "انصراف"
        myform.Controls.Add(cancelbutton)
        cancelbutton.Width = okbutton.Width
        cancelbutton.Top = okbutton.Top
        cancelbutton.Left = CInt(okbutton.Left - cancelbutton.Width * 2)

        myform.Height = currenth + okbutton.Height + 50
        SetForm(myform, FormBorderStyle.FixedDialog, okbutton, cancelbutton)

        ' Set after SetForm because SetForm forces right-to-left.
        myform.RightToLeft = right2left


        If myform.ShowDialog = DialogResult.OK Then
            value = mytxt1.Text
            GetString = True
        Else
            GetString = False
        End If
    End Function

    ' ****************************************************************************** '
    '
    '           Name:           chrt
    '           Inputs:         s:          main string
    '                           s1, s2:     sub string
    '           Outputs:        main string with some characters converted
    '           Effects:        replaces all c1(x) in main string by c2(x)
    '                           in each character for each c1(x) replaces by c2(x)
    '
    '
    ' ****************************************************************************** '

    Function chrt(ByVal s As String, ByVal s1 As String, ByVal s2 As String) As String
        Dim i, j As Integer, c1 As Object
        chrt = ""
        For i = 0 To Len(s) - 1
            c1 = s.Substring(i, 1)
            ' s2 needs a character at every position s1 has, and the first match found in s1 wins.
            For j = 0 To Len(s1) - 1
                If c1 = s1.Substring(j, 1) Then
                    c1 = s2.Substring(j, 1)
                    Exit For
                End If
            Next j
            chrt &= c1
        Next i
        Return chrt
    End Function

    ''' <summary>
    ''' Replaces each character equal to s1 with the string s2; an s1 longer than one character
    ''' never matches.
    ''' </summary>
    Function strt(ByVal s As String, ByVal s1 As String, ByVal s2 As String) As String
        Dim i As Integer
        strt = ""
        For i = 0 To Len(s) - 1
            strt &= IIf(s.Substring(i, 1) = s1, s2, s.Substring(i, 1))
        Next i
    End Function

    ''' <summary>
    ''' Returns s reversed.
    ''' </summary>
    Function fsis(ByVal s As String) As String
        Dim i As Integer
        fsis = ""
        For i = Len(s) - 1 To 0 Step -1
            fsis &= s.Substring(i, 1)
        Next
        Return fsis
    End Function
    ' ****************************************************************************** '
    '
    '           Name:           between
    '           Inputs:         ch, s1, s2
    '           Output:         boolean
    '           Effects:        returns true if ch is between of s1 and s2
    '                           even if ch be character or integer
    '
    ' ****************************************************************************** '

    Function between(ByVal ch As Object, ByVal s1 As Object, ByVal s2 As Object) As Boolean
        ' Late-bound comparison: numbers compare as numbers and strings as strings, so
        ' between("5", "10", "20") is False.
        Return IIf((ch >= s1 And ch <= s2), True, False)
    End Function
    ''' <summary>
    ''' Keeps only the characters IsNumeric accepts one at a time, so 12a3 gives 123.
    ''' </summary>
    Function myval(ByVal st As String) As String
        Dim ret As String = ""
        For i = 0 To st.Length - 1
            If IsNumeric(st.Substring(i, 1)) Then
                ret &= st.Substring(i, 1)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Attaches a new ToolTip that shows txt after 50 ms and hides it after 5 seconds.
    ''' </summary>
    Public Function SetToolTip(ByVal obj As Control, ByVal txt As String)
        Dim tt As ToolTip = New ToolTip

        tt.AutoPopDelay = 5000
        tt.InitialDelay = 50
        tt.SetToolTip(obj, txt)
    End Function

    ''' <summary>
    ''' Day difference between two solar dates from month positions: the default mode counts 365-day
    ''' years, 31-day months 1-6 and 30-day months after that, including both ends, while an a2
    ''' other than 365 or 2 uses 360-day years of 30-day months without the extra day. From 13650215
    ''' to 13650301 it returns 18.
    ''' </summary>
    Public Function betwdate(ByVal a0 As String, ByVal a1 As String, Optional ByVal a2 As Integer = 365) As Integer
        If a0.IndexOf("/") > 0 And Len(Trim(a0)) = 8 Then
            a0 = (a0.PadLeft(8, " "))
            a1 = (a1.PadLeft(8, " "))
        Else
            ' Stored dates become yy/mm/dd from the last two year digits, so 13650215 gives
            ' 65/02/15.
            a0 = a0.Substring(2, 2) & "/" & a0.Substring(4, 2) & "/" & Right(a0, 2)
            a1 = a1.Substring(2, 2) & "/" & a1.Substring(4, 2) & "/" & Right(a1, 2)
        End If
        a0 = Left(a0, 8)
        a1 = Left(a1, 8)
        If Trim(a0) = "" Or Trim(a1) = "" Then Return 0

        ' The default 365 selects mode 2.
        a2 = IIf(a2 = 365, 2, a2)

        Dim ab0, ab1, am0, am1, ay0, ay1 As Integer

        ab0 = Val(Right(a0, 2))
        ab1 = Val(Right(a1, 2))
        ay0 = Val(Left(a0, 4))
        ay1 = Val(Left(a1, 4))
        am0 = Val(a0.Substring(3, 2))
        am1 = Val(a1.Substring(3, 2))

        If a2 = 2 Then
            Return CInt((ay1 * 365) + IIf(am1 < 7, (am1 - 1) * 31, 186 + 30 * (am1 - 7)) + ab1 _
                                     - ((ay0 * 365) + IIf(am0 < 7, (am0 - 1) * 31, 186 + 30 * (am0 - 7)) + ab0)) + 1
        Else
            Return CInt((ay1 * 360) + IIf(am1 < 7, am1 * 30, 180 + 30 * (am1 - 6)) + ab1 _
                                     - ((ay0 * 360) + IIf(am0 < 7, am0 * 30, 180 + 30 * (am0 - 6)) + ab0))
        End If

    End Function

#End Region

#Region "date"
    Sub swap(ByRef o1 As Object, ByRef o2 As Object)
        Dim o3 As Object = o2
        o2 = o1
        o1 = o3
    End Sub

    ''' <summary>
    ''' Adds or subtracts days one at a time on the month lengths used here: 31 for months 1-6, 30
    ''' for 7-11 and 29 for 12, so 1365/12/29 plus 1 gives 13660101; input that does not normalise
    ''' to eight digits gives an empty string.
    ''' </summary>
    Public Function DateAdd(ByVal datest As String, ByVal ndays As Integer) As String
        Dim y, m, d As Integer
        datest = setdateforsave(datest)
        If Not Trim(Str(Val(datest))).Length = 8 Then Return ""
        d = Val(Right(datest, 2))
        m = Val(datest.Substring(4, 2))
        y = Val(Left(datest, 4))

        Do While Not ndays = 0
            d = d + IIf(ndays > 0, 1, -1)
            ndays = ndays - IIf(ndays > 0, 1, -1)
            If d > 31 And m <= 6 Or d > 30 And m > 6 Or d > 29 And m = 12 Then
                d = 1
                m = m + 1
                If m > 12 Then m = 1 : y += 1
            ElseIf d < 1 Then
                ' Stepping back past day 1 takes the previous month's length: 31 when leaving
                ' months 2-7, 29 when leaving month 1 for month 12, else 30.
                d = IIf(between(m, 2, 7), 31, IIf(m = 1, 29, 30))
                m -= 1
                If m < 1 Then m = 12 : y -= 1
            End If
        Loop
        Return strz(y, 4) & strz(m, 2) & strz(d, 2)
    End Function

#End Region

#Region "cod-group"
    ''' <summary>
    ''' Builds a group box with one or two code boxes pre-filled from DefDate1 and DefDate2 and adds
    ''' it to cn; positions use the group's default width. The boxes are named tnumcod1, which
    ''' contains num, so SetForm wires digit filtering only when it runs after this.
    ''' </summary>
    Public Function AddGetCodMoshGroupold(ByVal cn As Control, Optional ByVal fromto As Boolean = False)
        Dim mygroup As GroupBox = New GroupBox
        Dim lh As Integer = 25
        Dim currenth As Integer = lh

        Dim mylbl1 As Label = New Label
        Dim mylbl2 As Label = New Label
        mylbl1.AutoSize = True
        mylbl2.AutoSize = True

        Dim mytxt1 As TextBox = New TextBox
        Dim mytxt2 As TextBox = New TextBox
        mytxt1.MaxLength = 10
        mytxt2.MaxLength = 10
        Dim g As Graphics = mygroup.CreateGraphics()
        mygroup.Text = IIf(fromto, "محدوده ", "") & "كد اشتراك"

        currenth += lh
        mylbl1.Text = IIf(fromto, "از كد", "كد")
        mylbl1.Left = CSng((mygroup.Width - g.MeasureString(mylbl1.Text, FormDefaultFont).Width) / 2)
        mylbl1.Top = currenth
        currenth += lh
        mygroup.Controls.Add(mylbl1)

        mytxt1.Name = "tnumcod1"
        mytxt1.Width = 100
        mytxt1.Left = CInt((mygroup.Width - mytxt1.Width) / 2)
        mytxt1.Text = DefDate1
        mytxt1.Top = currenth
        currenth += lh
        mygroup.Controls.Add(mytxt1)

        If fromto Then
            currenth += lh
            mylbl2.Text = "تا كد"
            mylbl2.Left = CSng((mygroup.Width - g.MeasureString(mylbl2.Text, FormDefaultFont).Width) / 2)
            mylbl2.Top = currenth
            currenth += lh
            mygroup.Controls.Add(mylbl2)

            mytxt2.Name = "tnumcod1"
            mytxt2.Width = 100
            mytxt2.Text = DefDate2
            mytxt2.Left = CInt((mygroup.Width - mytxt2.Width) / 2)
            mytxt2.Top = currenth
            currenth += lh
            mygroup.Controls.Add(mytxt2)
        End If

        currenth += lh

        mygroup.Height = currenth + 50
        cn.Controls.Add(mygroup)
    End Function

#End Region

#Region "others"

    Private Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Long


    ' ****************************************************************************** '
    '
    '           Name:           setkeyboard
    '           Inputs:         _lang: Dari/Farsi/English...
    '           Effects:        sets keyboard layout

    '
    ' ****************************************************************************** '
    Sub setkeyboard(Optional ByVal _lang As String = "Farsi")
        Dim il As InputLanguage
        Dim s As String = ""
        Dim ilchanged As Boolean = False
        For Each il In InputLanguage.InstalledInputLanguages
            s = il.Culture.EnglishName & Chr(13)
            If s.ToLower.IndexOf(_lang.ToLower) >= 0 Then
                InputLanguage.CurrentInputLanguage = il
                ilchanged = True
                Exit For
            End If
        Next

        ' A name starting with far falls back to an Arabic-named layout, so _lang needs at least
        ' three characters; when nothing matches, a message asks for a layout to be installed,
        ' also when eng was asked for.
        If Not ilchanged And _lang.ToLower.Substring(0, 3) = "far" Then
            _lang = "Arab"
            For Each il In InputLanguage.InstalledInputLanguages
                s = il.Culture.EnglishName & Chr(13)
                If s.ToLower.IndexOf(_lang.ToLower) >= 0 Then
                    InputLanguage.CurrentInputLanguage = il
                    ilchanged = True
                    Exit For
                End If
            Next
        End If
        If Not ilchanged Then
            msg(MsgKind.information, "يكي از زبانهاي فارسي يا عربي را در ويندوز خود نصب كنيد")
        End If

    End Sub

    ''' <summary>
    ''' Drops any existing scalar, inline or table-valued function of that name, then runs st, which
    ''' has to create it; both statements go through scan1record.
    ''' </summary>
    Sub create_sq_function(ByVal sqname As String, ByVal st As String)
        scan1record("if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[" & sqname & "]') and xtype in (N'FN', N'IF', N'TF')) drop function [dbo].[" & sqname & "]")
        scan1record(st)
    End Sub
    ''' <summary>
    ''' File name from a path or URL: cuts from the last ?, then collects characters back to the
    ''' last slash or backslash. Without withext each dot discards what was collected, so everything
    ''' from the name's first dot goes: c:\dir\a.b.txt gives a, and with withext a.b.txt.
    ''' </summary>
    Function getfilename(ByVal fullname As String, Optional ByVal withext As Boolean = False) As String
        Dim j As Integer
        If fullname.IndexOf("?") > 0 Then fullname = fullname.Substring(0, fullname.LastIndexOf("?"))
        getfilename = ""
        For j = Len(fullname) - 1 To 0 Step -1
            If fullname.Substring(j, 1) = "\" Or fullname.Substring(j, 1) = "/" Then
                Exit For
            Else
                getfilename = fullname.Substring(j, 1) & getfilename
                If Not withext And fullname.Substring(j, 1) = "." Then getfilename = ""
                If fullname.Substring(j, 1) = "?" Or fullname.Substring(j, 1) = "&" Then getfilename = ""
            End If
        Next
    End Function

    ''' <summary>
    ''' MkDir throws an IOException when the folder exists; either way the LOG folder under the
    ''' startup path is returned.
    ''' </summary>
    Private Function LogsGetPath() As String
        Dim logdir As String = Application.StartupPath & "\LOG"
        Try
            MkDir(logdir)
        Catch ex As System.IO.IOException
            Return logdir
        End Try
        Return logdir
    End Function
    ''' <summary>
    ''' Solar date from the server and time from the local clock, so prefix imp gives
    ''' LOG\imp13791012093005.log.
    ''' </summary>
    Function LogGetaName(Optional ByVal prest As String = "") As String
        LogGetaName = LogsGetPath() & "\" & prest & shamsitoday(False) & strz(Date.Now.Hour, 2) & strz(Date.Now.Minute, 2) & strz(Date.Now.Second, 2) & ".log"
    End Function

    ''' <summary>
    ''' Appends logst as one line to the file and, when a text box is given, to its text as well,
    ''' refreshing it at once.
    ''' </summary>
    Public Sub LogAdd2(ByVal logname As String, ByVal logst As String, Optional ByVal tt As TextBox = Nothing)
        If Not IsNothing(tt) Then
            tt.ReadOnly = False
            tt.ScrollBars = ScrollBars.Both
            tt.WordWrap = False
            tt.Text &= logst & newline
            tt.Update()
        End If
        FileOpen(10, logname, OpenMode.Append)
        PrintLine(10, logst)
        FileClose(10)
    End Sub
    ''' <summary>
    ''' Returns False without showing anything when the name is empty, Dir finds no file or its
    ''' length is 0; otherwise shows the file read-only in a modal window and returns True.
    ''' </summary>
    Public Function ViewLog(ByVal logname As String, Optional ByVal righttoleft As RightToLeft = Windows.Forms.RightToLeft.No) As Boolean
        If empty(logname) Then Return False
        If empty(Dir(logname, FileAttribute.Normal)) Then Return False
        If empty(FileLen(logname)) Then Return False
        Dim frm As Form = New Form
        SetForm(frm, FormBorderStyle.Sizable)
        frm.Height = 500
        frm.Width = 600
        frm.Text = logname

        Dim tt As RichTextBox = New RichTextBox
        tt.Multiline = True
        tt.Dock = DockStyle.Fill

        tt.ScrollBars = RichTextBoxScrollBars.Both
        tt.RightToLeft = righttoleft
        tt.WordWrap = False
        tt.LoadFile(logname, RichTextBoxStreamType.PlainText)
        tt.ReadOnly = True
        frm.Controls.Add(tt)
        frm.ShowDialog()
        Return True
    End Function
    ''' <summary>
    ''' Saves a barcode image of digits: pads to an even count with a leading 0, interleaves each
    ''' pair's five-element patterns (the first digit's elements on even positions, drawn black, the
    ''' second's on odd positions, drawn white), adds start and end patterns, and draws n as 2 and w
    ''' as 4 units, 30 high, with the digits printed underneath.
    ''' </summary>
    Function CreateBarCode(ByVal st As String, ByVal filename As String)
        Dim desc As String = ""
        st = Trim(st)
        If st.Length Mod 2 <> 0 Then
            st = "0" & st
        End If
        ' Pair 12 interleaves wnnnw and nwnnw into wnnwnnnnww.
        For i = 0 To st.Length / 2 - 1
            desc &= Get2DigitPattern(CChar(st.Substring(i * 2, 1)), CChar(st.Substring(i * 2 + 1, 1)))
        Next

        desc = GetDigitPattern("S") & desc & GetDigitPattern("E")
        ' Bar units plus 20 for margins, then scaled by 1.2 to match the horizontal ScaleTransform
        ' below.
        Dim bmwidth = ChinStr(desc, "n") * GetBarWidth("n") + ChinStr(desc, "w") * GetBarWidth("w") + 20
        bmwidth *= 1.2

        Dim bmpnew As Bitmap = New Bitmap(bmwidth, 50)
        Dim g As Graphics = Graphics.FromImage(bmpnew)
        g.SmoothingMode = Drawing2D.SmoothingMode.None
        g.ScaleTransform(1.2, 1)
        g.Clear(Color.White)
        Dim b As SolidBrush = New SolidBrush(Color.Black)
        Dim startpos As Integer = 10
        For i = 0 To desc.Length - 1
            b.Color = IIf(i Mod 2 = 0, Color.Black, Color.White)
            Dim barlen As Integer = GetBarWidth(CChar(desc.Substring(i, 1)))
            g.FillRectangle(b, New Rectangle(startpos, 5, barlen, 30))
            startpos += barlen
        Next
        b.Color = Color.Black
        Dim str_w As Integer = 3 * GetBarWidth("n") + 2 * GetBarWidth("w")
        ' Labels start at 18 units, the 8-unit start pattern plus the 10-unit margin, and are
        ' spaced one digit pattern (3 narrow plus 2 wide, 14 units) apart.
        Dim xpos As Integer = 2 * GetBarWidth("n") + GetBarWidth("w") + 10
        For i = 0 To st.Length - 1
            g.DrawString(st.Substring(i, 1), ReportDefaultFont, b, xpos + i * str_w, 35)
        Next
        b.Dispose()
        bmpnew.Save(filename)
        g.Dispose()
        bmpnew.Dispose()

    End Function
    Function GetBarWidth(ByVal d As Char) As Integer
        Select Case d
            Case "n"
                Return 2
            Case "w"
                Return 4
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Five-element narrow/wide pattern per digit; S and E are the start and end patterns and
    ''' anything else gives an empty string.
    ''' </summary>
    Function GetDigitPattern(ByVal d As Char) As String
        Select Case d
            Case "0" : Return ("nnwwn")
            Case "1" : Return ("wnnnw")
            Case "2" : Return ("nwnnw")
            Case "3" : Return ("wwnnn")
            Case "4" : Return ("nnwnw")
            Case "5" : Return ("wnwnn")
            Case "6" : Return ("nwwnn")
            Case "7" : Return ("nnnww")
            Case "8" : Return ("wnnwn")
            Case "9" : Return ("nwnwn")
            Case "S" : Return ("nnnn")
            Case "E" : Return ("wnn")
            Case Else : Return ("")
        End Select
    End Function
    ''' <summary>
    ''' Both characters must be digits, because an empty pattern has no five elements to read.
    ''' </summary>
    Function Get2DigitPattern(ByVal d1 As Char, ByVal d2 As Char) As String
        Dim da1 As String = GetDigitPattern(d1)
        Dim da2 As String = GetDigitPattern(d2)
        Dim desc As String = ""
        For k = 0 To 4
            desc &= da1.Substring(k, 1)
            desc &= da2.Substring(k, 1)
        Next
        Return desc
    End Function
    ''' <summary>
    ''' Counts occurrences of ch in st.
    ''' </summary>
    Function ChinStr(ByVal st As String, ByVal ch As Char) As Integer
        Dim ret As Integer = 0
        For i = 0 To st.Length - 1
            ret += IIf(st.Substring(i, 1) = ch, 1, 0)
        Next
        Return ret
    End Function

    Function GetMenuName(ByVal table As String, ByVal code As String) As String
        Return getfield("name", table, "code=" & zstr(code))
    End Function

    ''' <summary>
    ''' True when the user's username is admin ignoring case; defaults to the current user and can
    ''' show an error on refusal.
    ''' </summary>
    Function isadmin(Optional ByVal usercode As String = "", Optional ByVal showmsg As Boolean = False) As Boolean
        usercode = IIf(empty(usercode), Currentusercode, usercode)
        isadmin = getfield("username", "users", "code=" & zstr(usercode)).ToLower = "admin"
        If showmsg And Not isadmin Then msg(MsgKind.error, "اين امكان در اختيار شما نيست")
    End Function
    ''' <summary>
    ''' Admin users and users named modir pass.
    ''' </summary>
    Function ismodir(Optional ByVal usercode As String = "", Optional ByVal showmsg As Boolean = False) As Boolean
        usercode = IIf(empty(usercode), Currentusercode, usercode)
        ismodir = isadmin(usercode) Or (getfield("username", "users", "code=" & zstr(usercode)).ToLower = "modir")
        If showmsg And Not ismodir Then msg(MsgKind.error, "اين امكان در اختيار شما نيست")
    End Function
    ''' <summary>
    ''' Weighted digit sum with weight 2 to the power of the distance from the right: 123 gives 3 +
    ''' 2*2 + 1*4 = 11, and non-digit characters count as 0.
    ''' </summary>
    Function GetControlCode(ByVal st As String) As Integer
        st = Trim(st)
        Dim sum As Integer = 0
        For i = st.Length - 1 To 0 Step -1
            sum += Val(st.Substring(i, 1)) * (2 ^ (st.Length - i - 1))
        Next
        Return sum
    End Function
    ''' <summary>
    ''' Appends the code zero-padded to MaxControlLen, so 123 becomes 1230011.
    ''' </summary>
    Function AddControlCode(ByVal st As String) As String
        Return st & strz(GetControlCode(st), MaxControlLen)
    End Function
    ''' <summary>
    ''' Splits off the last MaxControlLen characters as the checksum and recomputes it over the
    ''' rest, so 1230011 passes.
    ''' </summary>
    Function CheckControlCode(ByVal st As String) As Boolean
        st = Trim(st)
        If st.Length < MaxControlLen Then Return False
        Dim checksum As Integer = Val(Right(st, MaxControlLen))
        st = st.Substring(0, st.Length - MaxControlLen)

        Return checksum = GetControlCode(st)
    End Function
    ''' <summary>
    ''' Last captured control image, drawn by pd_PrintPage.
    ''' </summary>
    Private memoryImage As Bitmap
    ''' <summary>
    ''' Copies the control's client-area pixels into memoryImage with BitBlt between the two device
    ''' contexts, releasing both afterwards.
    ''' </summary>
    Private Sub CaptureScreen(ByVal cn As Control)
        Dim myGraphics As System.Drawing.Graphics = cn.CreateGraphics()
        Dim s As Size = cn.Size
        memoryImage = New Bitmap(s.Width, s.Height, myGraphics)
        Dim memoryGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(memoryImage)
        Dim dc1 As IntPtr = myGraphics.GetHdc
        Dim dc2 As IntPtr = memoryGraphics.GetHdc
        BitBlt(dc2, 0, 0, cn.ClientRectangle.Width, cn.ClientRectangle.Height, dc1, 0, 0, 13369376)
        myGraphics.ReleaseHdc(dc1)
        memoryGraphics.ReleaseHdc(dc2)
    End Sub
    Private Sub pd_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        e.Graphics.DrawImage(memoryImage, 0, 0)
    End Sub
    ''' <summary>
    ''' Instance preview dialog used by report and PrintControl, and the document PrintControl
    ''' previews.
    ''' </summary>
    Dim ppd As PrintPreviewDialog = New PrintPreviewDialog
    Dim pd As Drawing.Printing.PrintDocument = New Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Previews a snapshot of a control: captures it, then shows the preview whose page draws
    ''' memoryImage at the top left.
    ''' </summary>
    Sub PrintControl(ByVal cn As Control)
        AddHandler pd.PrintPage, AddressOf pd_PrintPage
        ppd.UseAntiAlias = True
        ppd.Document = pd
        CaptureScreen(cn)
        ppd.ShowDialog()
    End Sub

    ''' <summary>
    ''' Negative numbers show as their absolute value in parentheses, so -250 gives (250).
    ''' </summary>
    Function GetNumSt(ByVal n As Double) As String
        If n < 0 Then
            n = Math.Abs(n)
            Return "(" & zstr(n) & ")"
        Else
            Return zstr(n)

        End If
    End Function

    ''' <summary>
    ''' Backs up with INIT, overwriting earlier backup sets in the file, and reports progress every
    ''' 10 percent; returns True once the statement has run and False only for empty arguments.
    ''' </summary>
    Function BackupDB(ByVal database As String, ByVal filename As String) As Boolean
        If empty(database) Or empty(filename) Then Return False
        scan1record("BACKUP DATABASE [" & database & "] TO  DISK = N'" & Replace(Trim(filename), "'", "''") & "' WITH  INIT ,  NOUNLOAD ,  NAME = N'" & _
            database & " backup',  NOSKIP ,  STATS = 10,  NOFORMAT ")
        Return True
    End Function


    ''' <summary>
    ''' Display form of a stamp like 13791012-093005, giving 1379/10/12 - 09:30:05; the time comes
    ''' from the fixed positions after the hyphen.
    ''' </summary>
    Function settimeforview(ByVal s As String) As String
        Return setdateforview(Left(s, 8)) & " - " & s.Substring(9, 2) & ":" & s.Substring(11, 2) & ":" & s.Substring(13, 2)
    End Function

    ''' <summary>
    ''' Sets every element to 0 in one- or two-dimensional arrays; other ranks are left as they are.
    ''' </summary>
    Sub ClearArray(ByRef ar As Array)
        If ar.Rank = 2 Then
            For j = 0 To ar.GetLength(0) - 1
                For i = 0 To ar.GetLength(1) - 1
                    ar(j, i) = 0
                Next
            Next
        ElseIf ar.Rank = 1 Then
            For i = 0 To ar.Length - 1
                ar(i) = 0
            Next
        End If

    End Sub
    ''' <summary>
    ''' Busy-waits, keeping the thread occupied, until sec seconds have passed on the second()
    ''' clock.
    ''' </summary>
    Sub waitsecond(ByVal sec As Double)
        Dim a As Double = second()
        Do While second() < a + sec
        Loop
    End Sub

#End Region
End Class
