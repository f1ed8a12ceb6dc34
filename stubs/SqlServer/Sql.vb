' Stand-in for SQL Server: runs the T-SQL the library sends on a SQLite database
' (translation, sysobjects/sysdatabases, sp_columns/sp_helpindex, DDL, BACKUP).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Tok
    Public T As String, Kind As Char, Pos As Integer ' Kind: w word, q quoted name, s string, n number, o other
    Function Low() As String
        Return T.ToLowerInvariant()
    End Function
    Function Id() As String
        Return If(Kind = "q"c, T.Substring(1, T.Length - 2).Replace("""""", """"), T)
    End Function
End Class

' A column as declared (parsed from T-SQL or from the CREATE TABLE text kept by SQLite).
Public Class Col
    Public Name, Type, Def As String
    Public NotNull, Pk, Ident, Ci As Boolean
End Class

Public Class Engine
    Public Name As String
    Public TxId As Long
    Private con As SqliteConnection
    Private inTx As Boolean
    Private Shared txCount As Long
    Public Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Lexer As New Regex("\s+|--[^\n]*|/\*.*?\*/|([Nn]?'(?:[^']|'')*')|(\[[^\]]*\]|""(?:[^""]|"""")*"")|([\p{L}_@#][\w@#$]*)|(\d+\.?\d*(?:[eE][-+]?\d+)?|\.\d+)|(<=|>=|<>|!=|\|\||.)", RegexOptions.Singleline)

#Region "databases"
    Shared Sub Init()
        For Each t As Type In {GetType(FnLeft), GetType(FnGetDate), GetType(FnDatePart), GetType(FnObjectId), GetType(FnDbName)}
            SqliteFunction.RegisterFunction(t)
        Next
        If FindDb("master") Is Nothing Then Open("master").Close()
    End Sub

    ' Database names (files <name>.sqlite in the data folder), sorted; dbid = position + 1.
    Shared Function Databases() As List(Of String)
        Dim l As List(Of String) = Directory.GetFiles(DataDir, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
        l.Sort(StringComparer.OrdinalIgnoreCase)
        Return l
    End Function

    Shared Function FindDb(ByVal db As String) As String
        Return Databases().FirstOrDefault(Function(n) String.Equals(n, db, StringComparison.OrdinalIgnoreCase))
    End Function

    Shared Function Open(ByVal db As String) As SqliteConnection
        ' WAL: readers (such as a transaction left open) do not block the other sessions' writes
        Dim c As New SqliteConnection("Data Source=" & Path.Combine(DataDir, db & ".sqlite") & ";Journal Mode=WAL")
        c.Open()
        Return c
    End Function

    Sub New(ByVal db As String)
        Name = FindDb(db)
        If Name Is Nothing Then Throw New SqlError(4060, "Cannot open database """ & db & """ requested by the login.")
        con = Open(Name)
    End Sub

    Sub Close()
        con.Close()
    End Sub

    Sub Begin()
        Run("BEGIN") : inTx = True
        ' A second begin while one is open fails in SQLite, whereas SQL Server nests it and counts
        ' it in @@TRANCOUNT.
        TxId = Threading.Interlocked.Increment(txCount)
    End Sub

    Sub Commit()
        If inTx Then Run("COMMIT")
        inTx = False
    End Sub

    Sub Rollback()
        If inTx Then Run("ROLLBACK")
        inTx = False
    End Sub
#End Region

#Region "SQLite access"
    Private Function Cmd(ByVal sql As String, ByVal a() As Object) As SqliteCommand
        Dim c As SqliteCommand = con.CreateCommand()
        c.CommandText = sql
        For i As Integer = 0 To a.Length - 1
            c.Parameters.AddWithValue("@p" & i, a(i))
        Next
        Return c
    End Function

    Function Run(ByVal sql As String, ByVal ParamArray a() As Object) As Integer
        Using c As SqliteCommand = Cmd(sql, a)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ' Runs a query and types its columns for TDS: declared type where the values fit it, else from the values.
    Function Query(ByVal sql As String, ByVal ParamArray a() As Object) As ResultSet
        Dim rs As New ResultSet, pad As New List(Of Integer)
        Using c As SqliteCommand = Cmd(sql, a), r As SqliteDataReader = c.ExecuteReader()
            For i As Integer = 0 To r.FieldCount - 1
                Dim decl As String = If(r.GetDataTypeName(i), "").ToLowerInvariant()
                Dim n() As Integer = Regex.Matches(decl, "\d+").Cast(Of Match).Select(Function(m) CInt(m.Value)).ToArray()
                Dim base As String = Regex.Match(decl, "^\w*").Value
                Dim k As Char = "S"c
                Select Case base
                    Case "int", "integer", "smallint", "tinyint" : k = "I"c
                    Case "bigint" : k = "L"c
                    Case "bit" : k = "B"c
                    Case "numeric", "decimal", "money" : k = "D"c
                    Case "float", "real", "double" : k = "F"c
                    Case "" : k = "?"c
                End Select
                Dim nm As String = r.GetName(i)
                rs.AddCol(If(Regex.IsMatch(nm, "^[\p{L}_@#][\w@#$ ]*$"), nm, ""), k, If(n.Length > 0, n(0), 18), If(n.Length > 1, n(1), 0))
                pad.Add(If((base = "nchar" OrElse base = "char") AndAlso n.Length > 0, n(0), 0))
            Next
            Do While r.Read()
                Dim row(r.FieldCount - 1) As Object
                For i As Integer = 0 To r.FieldCount - 1
                    Try
                        row(i) = r.GetValue(i)
                    Catch ex As Exception
                        row(i) = r.GetString(i)
                    End Try
                Next
                rs.Rows.Add(row)
            Loop
        End Using
        For i As Integer = 0 To rs.Names.Count - 1
            Dim ci As Integer = i
            Dim vals As List(Of Object) = rs.Rows.Select(Function(r) r(ci)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
            Dim integral As Boolean = vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean)
            Dim numeric As Boolean = vals.All(Function(v) IsNumber(v))
            Dim k As Char = rs.Kinds(i)
            If k = "?"c Then k = If(vals.Count = 0 OrElse Not numeric, "S"c, If(Not integral, "F"c, "I"c))
            If (k = "I"c OrElse k = "L"c OrElse k = "B"c) AndAlso Not integral Then k = "S"c
            If (k = "F"c OrElse k = "D"c) AndAlso Not numeric Then k = "S"c
            If k = "I"c AndAlso Not vals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) Then k = "L"c
            If k = "S"c Then
                For Each r As Object() In rs.Rows
                    If Not TypeOf r(i) Is DBNull Then r(i) = Convert.ToString(r(i), Inv).PadRight(pad(i))
                Next
            ElseIf k = "D"c Then
                For Each r As Object() In rs.Rows
                    If Not TypeOf r(i) Is DBNull Then r(i) = Convert.ToDecimal(r(i), Inv)
                Next
            End If
            rs.Kinds(i) = k
        Next
        Return rs
    End Function

    Private Shared Function IsNumber(ByVal v As Object) As Boolean
        Dim d As Decimal
        If TypeOf v Is String Then Return Decimal.TryParse(v, NumberStyles.Float, Inv, d)
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Single
    End Function

    Shared Function Q(ByVal name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function
#End Region

#Region "T-SQL text"
    Shared Function Lex(ByVal sql As String) As List(Of Tok)
        Dim l As New List(Of Tok)
        For Each m As Match In Lexer.Matches(sql)
            For g As Integer = 1 To 5
                If Not m.Groups(g).Success Then Continue For
                Dim t As New Tok With {.T = m.Value, .Kind = "sqwno"(g - 1), .Pos = m.Index}
                If g = 1 AndAlso t.T(0) <> "'"c Then t.T = t.T.Substring(1)
                If g = 2 AndAlso t.T(0) = "["c Then t.T = Q(t.T.Substring(1, t.T.Length - 2))
                l.Add(t)
            Next
        Next
        Return l
    End Function

    ' Splits a batch into statements (T-SQL needs no semicolons between them).
    Shared Function Statements(ByVal toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim all As New List(Of List(Of Tok)), cur As New List(Of Tok), depth As Integer
        For Each t As Tok In toks
            Dim first As String = If(cur.Count > 0, cur(0).Low, "")
            Dim body As Boolean = first = "create" AndAlso cur.Count > 1 AndAlso {"function", "procedure", "view", "trigger"}.Contains(cur(1).Low)
            Dim k As String = If(t.Kind = "w"c, t.Low, "")
            Dim split As Boolean = False
            If depth = 0 AndAlso cur.Count > 0 AndAlso Not body Then
                Select Case k
                    Case "insert", "update", "delete", "create", "backup", "if" : split = True
                    Case "alter" : split = first <> "alter"
                    Case "set" : split = first <> "update" AndAlso first <> "alter"
                    Case "drop" : split = first <> "alter"
                    Case "select" : split = first <> "insert" AndAlso Not {"union", "all", "except", "intersect"}.Contains(cur(cur.Count - 1).Low)
                End Select
            End If
            If t.T = ";" AndAlso depth = 0 AndAlso Not body Then split = True
            If split AndAlso cur.Count > 0 Then all.Add(cur) : cur = New List(Of Tok)
            If t.T = ";" AndAlso split Then Continue For
            If t.T = "(" Then depth += 1
            If t.T = ")" Then depth -= 1
            cur.Add(t)
        Next
        If cur.Count > 0 Then all.Add(cur)
        Return all
    End Function

    Shared Function JoinSql(ByVal parts As IEnumerable(Of String)) As String
        Dim sb As New StringBuilder, prev As String = "("
        For Each s As String In parts
            If Not (prev = "(" OrElse prev = "." OrElse s = ")" OrElse s = "," OrElse s = "." OrElse s = "(") Then sb.Append(" ")
            sb.Append(s) : prev = s
        Next
        Return sb.ToString()
    End Function

    ' T-SQL expression/statement tokens to SQLite text.
    Shared Function Tr(ByVal ts As List(Of Tok), Optional ByVal from As Integer = 0, Optional ByVal upto As Integer = -1) As String
        If upto < 0 Then upto = ts.Count
        Dim o As New List(Of String)
        Dim i As Integer = from
        Do While i < upto
            Dim t As Tok = ts(i), s As String = t.T
            Dim nx As String = If(i + 1 < upto, ts(i + 1).T, "")
            If (t.Kind = "w"c OrElse t.Kind = "q"c) AndAlso nx = "." AndAlso (t.Id.ToLower = "dbo" OrElse (i + 2 < upto AndAlso ts(i + 2).Id.ToLower = "dbo")) Then
                i += 2 : Continue Do
            End If
            If t.Kind = "w"c AndAlso nx = "(" Then
                Select Case t.Low
                    Case "left" : s = "tsql_left"
                    Case "substring" : s = "substr"
                    Case "datepart"
                        If i + 3 < upto AndAlso ts(i + 3).T = "," Then
                            o.Add("datepart") : o.Add("(") : o.Add("'" & ts(i + 2).Id & "'")
                            i += 3 : Continue Do
                        End If
                End Select
            End If
            If s = "+" AndAlso ((i > from AndAlso ts(i - 1).Kind = "s"c) OrElse (i + 1 < upto AndAlso ts(i + 1).Kind = "s"c)) Then s = "||"
            o.Add(s)
            i += 1
        Loop
        Return JoinSql(o)
    End Function

    ' A possibly qualified object name at i ([db].[dbo].[name]); returns the last part.
    Shared Function ObjName(ByVal ts As List(Of Tok), ByRef i As Integer) As String
        Dim n As String = ts(i).Id : i += 1
        Do While i + 1 < ts.Count AndAlso ts(i).T = "." AndAlso ts(i + 1).Kind <> "o"c
            n = ts(i + 1).Id : i += 2
        Loop
        Return n
    End Function

    Shared Function NormName(ByVal n As String) As String
        Dim t As List(Of Tok) = Lex(n)
        Return If(t.Count = 0, "", ObjName(t, 0))
    End Function

    Shared Function ObjId(ByVal n As String) As Integer
        Dim h As Long = 17
        For Each ch As Char In n.ToLowerInvariant()
            h = (h * 31 + AscW(ch)) Mod 1000000007L
        Next
        Return CInt(h)
    End Function

    Shared Function DfName(ByVal table As String, ByVal c As Col) As String
        Return "DF__" & table & "__" & c.Name & "__"
    End Function
#End Region

#Region "batches and procedures"
    Sub Batch(ByVal sql As String, ByVal out As TdsOut)
        Dim skipNext As Boolean = False
        Try
            For Each st As List(Of Tok) In Statements(Lex(sql))
                If skipNext Then skipNext = False : Continue For
                If st(0).Low = "if" Then
                    skipNext = Not Condition(st)
                Else
                    Exec(st, sql, out)
                End If
            Next
            out.Done(TdsOut.TokDone, 0)
        Catch ex As Exception
            Fail(ex, out)
            out.Done(TdsOut.TokDone, 2)
        End Try
    End Sub

    Private Sub Fail(ByVal ex As Exception, ByVal out As TdsOut)
        Dim msg As String = ex.Message.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).DefaultIfEmpty(ex.GetType().Name).Last()
        Dim num As Integer = 50000
        If TypeOf ex Is SqlError Then
            num = CType(ex, SqlError).Number
        Else
            Dim pats() As String = {"no such table", "no such column", "ambiguous column", "already exists", "UNIQUE", "syntax error"}
            Dim nums() As Integer = {208, 207, 209, 2714, 2627, 102}
            For k As Integer = 0 To pats.Length - 1
                If msg.Contains(pats(k)) Then num = nums(k)
            Next
        End If
        out.Error(num, msg)
        Console.Error.WriteLine("error " & num & ": " & msg)
    End Sub

    ' IF [NOT] EXISTS (select ...)
    Private Function Condition(ByVal st As List(Of Tok)) As Boolean
        ' Only IF [NOT] EXISTS (subquery) followed by a single statement is understood here, with
        ' no ELSE or BEGIN...END block, whereas SQL Server's IF takes any Boolean expression.
        Dim i As Integer = st.FindIndex(Function(t) t.Low = "exists")
        If i < 0 Then Throw New SqlError(102, "Incorrect syntax near 'IF'.")
        Dim e As Integer = i + 2, depth As Integer = 1
        Do While depth > 0
            If st(e).T = "(" Then depth += 1
            If st(e).T = ")" Then depth -= 1
            e += 1
        Loop
        Dim sub_ As List(Of Tok) = st.GetRange(i + 2, e - i - 3)
        Catalog(sub_)
        Return (Query(Tr(sub_)).Rows.Count > 0) Xor (st(i - 1).Low = "not")
    End Function

    ' Fills the temp tables sysobjects / sysdatabases when a statement reads them.
    Private Sub Catalog(ByVal st As List(Of Tok))
        If st.Any(Function(t) t.Low = "sysobjects") Then
            ' Only user tables, DEFAULT constraints and functions are listed here, with ids taken
            ' from a name hash. SQL Server's sysobjects also holds system tables, procedures,
            ' views and key constraints.
            Run("CREATE TEMP TABLE IF NOT EXISTS sysobjects(name TEXT COLLATE NOCASE, id INTEGER, xtype TEXT COLLATE NOCASE, type TEXT COLLATE NOCASE, parent_obj INTEGER); DELETE FROM temp.sysobjects")
            Dim add As Action(Of String, String, Integer) = Sub(n, x, p) Run("INSERT INTO temp.sysobjects VALUES(@p0,@p1,@p2,@p2,@p3)", n, ObjId(n), x, p)
            For Each t As String In Tables()
                add(t, "U", 0)
                For Each c As Col In TableCols(t)
                    If c.Def IsNot Nothing Then add(DfName(t, c), "D", ObjId(t))
                Next
            Next
            For Each f As Object() In Functions()
                add(f(0), "FN", 0)
            Next
        End If
        If st.Any(Function(t) t.Low = "sysdatabases") Then
            ' Here dbid is the position in the name-sorted file list, so ids shift when databases
            ' are added and master need not be 1, as it always is in SQL Server.
            Run("CREATE TEMP TABLE IF NOT EXISTS sysdatabases(name TEXT COLLATE NOCASE, dbid INTEGER); DELETE FROM temp.sysdatabases")
            Dim l As List(Of String) = Databases()
            For i As Integer = 0 To l.Count - 1
                Run("INSERT INTO temp.sysdatabases VALUES(@p0,@p1)", l(i), i + 1)
            Next
        End If
    End Sub

    Private Function Tables() As List(Of String)
        Return Query("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name<>'__functions' ORDER BY rowid").Rows.Select(Function(r) CStr(r(0))).ToList()
    End Function

    Private Function Functions() As List(Of Object())
        Run("CREATE TABLE IF NOT EXISTS __functions(name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
        Return Query("SELECT name FROM __functions").Rows
    End Function

    Private Sub Exec(ByVal st As List(Of Tok), ByVal sql As String, ByVal out As TdsOut)
        Select Case st(0).Low
            Case "select"
                Catalog(st)
                Dim rs As ResultSet = Query(Tr(st))
                out.Result(rs)
                out.Done(TdsOut.TokDone, 1, rs.Rows.Count, &HC1)
            Case "insert", "update", "delete"
                Catalog(st)
                out.Done(TdsOut.TokDone, 1, Run(Tr(st)), If(st(0).Low = "insert", &HC3, If(st(0).Low = "delete", &HC4, &HC5)))
            Case "set" ' IDENTITY_INSERT and session options: SQLite takes explicit values for the code column as they are
            Case "create" : Create(st, sql)
            Case "alter"
                If st(1).Low = "database" Then
                    ' Only checks that the database exists; the options of ALTER DATABASE are
                    ' ignored, whereas SQL Server applies them.
                    If FindDb(st(2).Id) Is Nothing Then Throw New SqlError(911, "Database '" & st(2).Id & "' does not exist. Make sure that the name is entered correctly.")
                Else
                    AlterTable(st)
                End If
            Case "drop" : Drop(st)
            Case "backup" : Backup(st)
            Case Else : Throw New SqlError(102, "Incorrect syntax near '" & st(0).T & "'.")
        End Select
    End Sub

    Sub Proc(ByVal name As String, ByVal args As List(Of KeyValuePair(Of String, Object)), ByVal out As TdsOut)
        Dim arg As Func(Of String, String) = Function(k) CStr(If(args.Any(Function(a) a.Key = k), args.First(Function(a) a.Key = k).Value, If(args.Count > 0 AndAlso args(0).Key = "", args(0).Value, "")))
        Try
            Dim rs As ResultSet
            Select Case NormName(name).ToLower()
                Case "sp_columns" : rs = SpColumns(NormName(arg("table_name")))
                Case "sp_helpindex" : rs = SpHelpIndex(NormName(arg("objname")))
                ' Only these two system procedures exist here, so any other name, including the
                ' ones SQL Server provides, gives error 2812.
                Case Else : Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
            End Select
            out.Result(rs)
            out.Done(TdsOut.TokDoneInProc, 1, rs.Rows.Count, &HC1)
            out.ReturnStatus(0)
            out.Done(TdsOut.TokDoneProc, 0, -1, &HE0)
        Catch ex As Exception
            Fail(ex, out)
            out.Done(TdsOut.TokDoneProc, 2, -1, &HE0)
        End Try
    End Sub
#End Region

#Region "tables and columns"
    ' Columns of a table from the CREATE TABLE text SQLite keeps; Nothing when there is no such table.
    Function TableCols(ByVal table As String, Optional ByRef realName As String = Nothing) As List(Of Col)
        Dim r As List(Of Object()) = Query("SELECT name, sql FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", table).Rows
        If r.Count = 0 Then Return Nothing
        realName = r(0)(0)
        Dim ts As List(Of Tok) = Lex(r(0)(1))
        Return ParseCols(ts, ts.FindIndex(Function(t) t.T = "("))
    End Function

    ' Column definitions inside the parentheses opening at i.
    Shared Function ParseCols(ByVal ts As List(Of Tok), ByVal i As Integer, Optional ByVal inParens As Boolean = True) As List(Of Col)
        Dim l As New List(Of Col), depth As Integer = 0, start As Integer = If(inParens, i + 1, i)
        For j As Integer = start To ts.Count
            Dim s As String = If(j < ts.Count, ts(j).T, "")
            If s = "(" Then depth += 1
            If s = ")" Then depth -= 1
            If (depth = 0 AndAlso s = ",") OrElse depth < 0 OrElse j = ts.Count Then
                ' Table-level CONSTRAINT, PRIMARY KEY, UNIQUE, FOREIGN KEY and CHECK clauses are
                ' dropped, as ParseCol drops column-level CHECK and REFERENCES, so none of them is
                ' enforced as SQL Server would enforce it.
                If j > start AndAlso Not {"constraint", "primary", "unique", "foreign", "check"}.Contains(ts(start).Low) Then l.Add(ParseCol(ts.GetRange(start, j - start)))
                start = j + 1
                If s <> "," Then Exit For
            End If
        Next
        Return l
    End Function

    Shared Function ParseCol(ByVal ts As List(Of Tok)) As Col
        Dim c As New Col With {.Name = ts(0).Id, .Type = If(ts.Count > 1, ts(1).Low, "")}
        Dim i As Integer = 2
        If i < ts.Count AndAlso ts(i).T = "(" Then
            Dim e As Integer = ts.FindIndex(i, Function(t) t.T = ")")
            c.Type &= JoinSql(ts.GetRange(i, e - i + 1).Select(Function(t) t.Low)).Replace(" ", "")
            i = e + 1
        End If
        Dim stops() As String = {"not", "null", "primary", "collate", "constraint", "identity", "unique", "default", "autoincrement", "check", "references"}
        Do While i < ts.Count
            Select Case ts(i).Low
                Case "identity", "autoincrement"
                    c.Ident = True
                    ' The seed and increment of IDENTITY(seed, increment) are skipped; SQLite's
                    ' AUTOINCREMENT counts up by one from the current maximum, unlike SQL Server.
                    If i + 1 < ts.Count AndAlso ts(i + 1).T = "(" Then i = ts.FindIndex(i, Function(t) t.T = ")")
                Case "not" : c.NotNull = True : i += 1
                Case "primary" : c.Pk = True : i += 1
                Case "collate" : c.Ci = Regex.IsMatch(ts(i + 1).Id, "_ci_|nocase", RegexOptions.IgnoreCase) : i += 1
                Case "constraint" : i += 1
                Case "default"
                    Dim e As Integer = i + 1, depth As Integer = 0
                    Do While e < ts.Count AndAlso Not (depth = 0 AndAlso stops.Contains(ts(e).Low) AndAlso e > i + 1)
                        If ts(e).T = "(" Then depth += 1
                        If ts(e).T = ")" Then depth -= 1
                        e += 1
                    Loop
                    c.Def = NormDef(ts.GetRange(i + 1, e - i - 1))
                    i = e - 1
            End Select
            i += 1
        Loop
        If c.Type = "integer" AndAlso c.Pk Then c.Ident = True
        Return c
    End Function

    ' Defaults are kept (and reported by sp_columns) in parentheses, as SQL Server keeps them: (0), ('').
    Shared Function NormDef(ByVal ts As List(Of Tok)) As String
        Dim s As String = JoinSql(ts.Select(Function(t) t.T))
        Return If(s.StartsWith("(") AndAlso s.EndsWith(")"), s, "(" & s & ")")
    End Function

    Shared Function ColSql(ByVal c As Col) As String
        If c.Ident AndAlso c.Pk Then Return Q(c.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
        Return Q(c.Name) & " " & c.Type & If(c.NotNull, " NOT NULL", "") & If(c.Pk, " PRIMARY KEY", "") &
            If(c.Ci, " COLLATE NOCASE", "") & If(c.Def IsNot Nothing, " DEFAULT " & c.Def, "")
    End Function

    ' Recreates a table with new column definitions, keeping rows, indexes and the identity counter.
    Private Sub Rebuild(ByVal table As String, ByVal cols As List(Of Col))
        Dim old As List(Of Col) = TableCols(table)
        Dim idx As List(Of Object()) = Query("SELECT sql FROM sqlite_master WHERE type='index' AND tbl_name=@p0 AND sql IS NOT NULL", table).Rows
        Dim seq As New List(Of Object())
        If Query("SELECT 1 FROM sqlite_master WHERE name='sqlite_sequence'").Rows.Count > 0 Then seq = Query("SELECT seq FROM sqlite_sequence WHERE name=@p0", table).Rows
        Dim common As String = String.Join(",", cols.Where(Function(c) old.Any(Function(o) String.Equals(o.Name, c.Name, StringComparison.OrdinalIgnoreCase))).Select(Function(c) Q(c.Name)))
        Run("SAVEPOINT rebuild")
        Try
            Run("CREATE TABLE __rebuild (" & String.Join(", ", cols.Select(AddressOf ColSql)) & ")")
            If common <> "" Then Run("INSERT INTO __rebuild (" & common & ") SELECT " & common & " FROM " & Q(table))
            Run("DROP TABLE " & Q(table))
            Run("ALTER TABLE __rebuild RENAME TO " & Q(table))
            For Each r As Object() In idx
                Run(r(0))
            Next
            If seq.Count > 0 Then
                Run("DELETE FROM sqlite_sequence WHERE name=@p0", table)
                Run("INSERT INTO sqlite_sequence(name, seq) VALUES(@p0, @p1)", table, seq(0)(0))
            End If
            Run("RELEASE rebuild")
        Catch
            Run("ROLLBACK TO rebuild") : Run("RELEASE rebuild")
            Throw
        End Try
    End Sub

    Private Sub Create(ByVal st As List(Of Tok), ByVal sql As String)
        Dim i As Integer = 2
        Select Case st(1).Low
            Case "table"
                Dim n As String = ObjName(st, i)
                Run("CREATE TABLE " & Q(n) & " (" & String.Join(", ", ParseCols(st, i).Select(AddressOf ColSql)) & ")")
            Case "database"
                If FindDb(st(2).Id) IsNot Nothing Then Throw New SqlError(1801, "Database '" & st(2).Id & "' already exists. Choose a different database name.")
                Open(st(2).Id).Close()
            Case "function"
                Dim n As String = ObjName(st, i)
                If Functions().Any(Function(r) String.Equals(r(0), n, StringComparison.OrdinalIgnoreCase)) Then Throw New SqlError(2714, "There is already an object named '" & n & "' in the database.")
                Run("INSERT INTO __functions VALUES(@p0, @p1)", n, sql.Substring(st(0).Pos))
            Case Else ' [UNIQUE] [CLUSTERED|NONCLUSTERED] INDEX name ON table (keys); SQLite index names are per database: "table.name"
                i = st.FindIndex(Function(t) t.Low = "index")
                If i < 0 Then Throw New SqlError(102, "Incorrect syntax near '" & st(1).T & "'.")
                Dim n As String = st(i + 1).Id
                i += 3
                Dim tb As String = ObjName(st, i)
                Run("CREATE " & If(st(1).Low = "unique", "UNIQUE ", "") & "INDEX " & Q(tb & "." & n) & " ON " & Q(tb) & Tr(st, i))
        End Select
    End Sub

    Private Sub Drop(ByVal st As List(Of Tok))
        Dim i As Integer = 2
        Select Case st(1).Low
            Case "table" : Run("DROP TABLE " & Q(ObjName(st, i)))
            Case "index" : Run("DROP INDEX " & Q(st(2).Id & "." & st(4).Id)) ' DROP INDEX table.name
            Case "function"
                Dim n As String = ObjName(st, i)
                Functions()
                If Run("DELETE FROM __functions WHERE name=@p0", n) = 0 Then Throw New SqlError(3701, "Cannot drop the function '" & n & "', because it does not exist or you do not have permission.")
            Case Else : Throw New SqlError(102, "Incorrect syntax near '" & st(1).T & "'.")
        End Select
    End Sub

    ' ALTER TABLE t ADD coldef | ADD CONSTRAINT n DEFAULT x FOR c | ALTER COLUMN coldef | DROP CONSTRAINT n
    Private Sub AlterTable(ByVal st As List(Of Tok))
        Dim i As Integer = 2, tb As String = Nothing
        Dim n As String = ObjName(st, i)
        Dim cols As List(Of Col) = TableCols(n, tb)
        If cols Is Nothing Then Throw New SqlError(4902, "Cannot find the object """ & n & """ because it does not exist or you do not have permissions.")
        Dim find As Func(Of String, Col) = Function(c) cols.FirstOrDefault(Function(x) String.Equals(x.Name, c, StringComparison.OrdinalIgnoreCase))
        Dim action As String = st(i).Low & " " & st(i + 1).Low
        If action = "add constraint" Then
            Dim f As Integer = st.FindIndex(Function(t) t.Low = "for")
            Dim c As Col = find(st(f + 1).Id)
            If c Is Nothing Then Throw New SqlError(1752, "Column '" & st(f + 1).Id & "' in table '" & tb & "' is invalid for creating a default constraint.")
            If c.Def IsNot Nothing Then Throw New SqlError(1781, "Column already has a DEFAULT bound to it.")
            c.Def = NormDef(st.GetRange(i + 4, f - i - 4))
        ElseIf st(i).Low = "add" Then
            For Each c As Col In ParseCols(st, i + 1, False)
                If find(c.Name) IsNot Nothing Then Throw New SqlError(2705, "Column names in each table must be unique. Column name '" & c.Name & "' in table '" & tb & "' is specified more than once.")
                cols.Add(c)
            Next
        ElseIf action = "alter column" Then
            Dim nc As Col = ParseCol(st.GetRange(i + 2, st.Count - i - 2)), c As Col = find(nc.Name)
            If c Is Nothing Then Throw New SqlError(4924, "ALTER TABLE ALTER COLUMN failed because column '" & nc.Name & "' does not exist in table '" & tb & "'.")
            c.Type = nc.Type : c.NotNull = nc.NotNull : c.Ci = nc.Ci
        ElseIf action = "drop constraint" Then
            Dim c As Col = cols.FirstOrDefault(Function(x) x.Def IsNot Nothing AndAlso String.Equals(DfName(tb, x), st(i + 2).Id, StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then Throw New SqlError(3728, "'" & st(i + 2).Id & "' is not a constraint.")
            c.Def = Nothing
        Else
            Throw New SqlError(102, "Incorrect syntax near '" & st(i).T & "'.")
        End If
        Rebuild(tb, cols)
    End Sub

    ' BACKUP DATABASE [db] TO DISK = N'file' WITH INIT ...: a copy of the database into the file.
    Private Sub Backup(ByVal st As List(Of Tok))
        Dim db As String = FindDb(st(2).Id)
        If db Is Nothing Then Throw New SqlError(911, "Database '" & st(2).Id & "' does not exist. Make sure that the name is entered correctly.")
        Dim f As Tok = st.FirstOrDefault(Function(t) t.Kind = "s"c)
        If f Is Nothing Then Throw New SqlError(102, "Incorrect syntax near 'DISK'.")
        Dim file As String = f.T.Substring(1, f.T.Length - 2).Replace("''", "'")
        ' The file is always replaced, whether or not WITH INIT is given, and it holds a SQLite
        ' copy rather than a SQL Server backup set; SQL Server appends to an existing media set
        ' unless INIT is given.
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Using c As SqliteConnection = Open(db), cm As SqliteCommand = c.CreateCommand()
            cm.CommandText = "VACUUM INTO " & f.T
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ' sp_columns @table_name: the ODBC column list SQL Server gives.
    Function SpColumns(ByVal table As String) As ResultSet
        Dim rs As New ResultSet
        ' Fifteen columns, without the SQL_DATA_TYPE, SQL_DATETIME_SUB, CHAR_OCTET_LENGTH and
        ' SS_DATA_TYPE columns that SQL Server's sp_columns also returns; TABLE_OWNER is always
        ' dbo here.
        For Each c As String In "TABLE_QUALIFIER TABLE_OWNER TABLE_NAME COLUMN_NAME DATA_TYPE TYPE_NAME PRECISION LENGTH SCALE RADIX NULLABLE REMARKS COLUMN_DEF ORDINAL_POSITION IS_NULLABLE".Split(" "c)
            rs.AddCol(c, If("DATA_TYPE PRECISION LENGTH SCALE RADIX NULLABLE ORDINAL_POSITION".Contains(c), "I"c, "S"c))
        Next
        Dim tb As String = Nothing
        Dim cols As List(Of Col) = TableCols(table, tb)
        If cols Is Nothing Then Return rs
        For k As Integer = 0 To cols.Count - 1
            Dim c As Col = cols(k)
            Dim base As String = Regex.Match(c.Type, "^\w*").Value
            Dim n() As Integer = Regex.Matches(c.Type, "\d+").Cast(Of Match).Select(Function(m) CInt(m.Value)).ToArray()
            Dim a0 As Integer = If(n.Length > 0, n(0), 1), a1 As Integer = If(n.Length > 1, n(1), 0)
            Dim dt, p, len As Integer, sc As Object = 0, tn As String = base
            Select Case base
                Case "int", "integer" : dt = 4 : p = 10 : len = 4 : tn = "int" & If(c.Ident, " identity", "")
                Case "bigint" : dt = -5 : p = 19 : len = 8
                Case "smallint" : dt = 5 : p = 5 : len = 2
                Case "bit" : dt = -7 : p = 1 : len = 1
                Case "numeric", "decimal" : dt = If(base = "numeric", 2, 3) : p = If(n.Length > 0, a0, 18) : len = p + 2 : sc = a1
                Case "float" : dt = 6 : p = 15 : len = 8
                Case "nvarchar", "nchar" : dt = If(base = "nchar", -8, -9) : p = a0 : len = 2 * a0 : sc = DBNull.Value
                Case Else : dt = If(base = "char", 1, 12) : p = a0 : len = a0 : sc = DBNull.Value
            End Select
            Dim nul As Boolean = Not (c.NotNull OrElse c.Pk)
            rs.Rows.Add(New Object() {Name, "dbo", tb, c.Name, dt, tn, p, len, sc, If(TypeOf sc Is DBNull, DBNull.Value, CObj(10)), If(nul, 1, 0),
                                      DBNull.Value, If(c.Def, CObj(DBNull.Value)), k + 1, If(nul, "YES", "NO")})
        Next
        Return rs
    End Function

    ' sp_helpindex @objname: index_name, index_description, index_keys.
    Function SpHelpIndex(ByVal table As String) As ResultSet
        Dim tb As String = Nothing
        Dim cols As List(Of Col) = TableCols(table, tb)
        If cols Is Nothing Then Throw New SqlError(15009, "The object '" & table & "' does not exist in database '" & Name & "' or is invalid for this operation.")
        Dim rs As New ResultSet
        rs.AddCol("index_name", "S"c) : rs.AddCol("index_description", "S"c) : rs.AddCol("index_keys", "S"c)
        For Each c As Col In cols.Where(Function(x) x.Pk)
            rs.Rows.Add(New Object() {"PK__" & tb, "clustered, unique, primary key located on PRIMARY", c.Name})
        Next
        For Each r As Object() In Query("PRAGMA index_list(" & Q(tb) & ")").Rows
            Dim n As String = r(1)
            If Not n.StartsWith(tb & ".", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim keys As String = String.Join(", ", Query("PRAGMA index_info(" & Q(n) & ")").Rows.Select(Function(x) CStr(x(2))))
            rs.Rows.Add(New Object() {n.Substring(tb.Length + 1), "nonclustered" & If(CInt(r(2)) = 1, ", unique", "") & " located on PRIMARY", keys})
        Next
        Return rs
    End Function
#End Region
End Class

#Region "SQL Server functions for SQLite"
<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If TypeOf a(0) Is DBNull Then Return a(0)
        Dim s As String = Convert.ToString(a(0), Engine.Inv)
        ' A negative length gives an empty string here, whereas SQL Server's LEFT raises an
        ' invalid-length error.
        Return s.Substring(0, Math.Max(0, Math.Min(s.Length, CInt(a(1)))))
    End Function
End Class

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        ' Returns text, not a datetime value as SQL Server's GETDATE does.
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Engine.Inv)
    End Function
End Class

<SqliteFunction(Name:="datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If TypeOf a(1) Is DBNull Then Return a(1)
        Dim d As DateTime = DateTime.Parse(Convert.ToString(a(1), Engine.Inv), Engine.Inv)
        ' Only these date parts are known here. SQL Server also accepts others, such as quarter,
        ' week, weekday and millisecond, which raise error 155 here.
        Select Case CStr(a(0)).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return d.Year
            Case "month", "mm", "m" : Return d.Month
            Case "day", "dd", "d" : Return d.Day
            Case "hour", "hh" : Return d.Hour
            Case "minute", "mi", "n" : Return d.Minute
            Case "second", "ss", "s" : Return d.Second
        End Select
        Throw New SqlError(155, "'" & CStr(a(0)) & "' is not a recognized datepart option.")
    End Function
End Class

<SqliteFunction(Name:="object_id", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnObjectId
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        ' Gives a hash of the name for any input, whether or not such an object exists, whereas
        ' SQL Server's OBJECT_ID returns NULL when there is no such object.
        Return Engine.ObjId(Engine.NormName(Convert.ToString(a(0), Engine.Inv)))
    End Function
End Class

<SqliteFunction(Name:="db_name", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnDbName
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        ' Registered with exactly one argument, so DB_NAME() without an argument, which SQL Server
        ' answers with the current database, is not available here. Ids are positions in the
        ' sorted file list.
        Dim l As List(Of String) = Engine.Databases()
        Dim i As Long = If(TypeOf a(0) Is DBNull, 0, CLng(a(0)))
        Return If(i >= 1 AndAlso i <= l.Count, l(CInt(i) - 1), CObj(DBNull.Value))
    End Function
End Class
#End Region
