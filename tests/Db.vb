Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Points the library at the SQL Server stand-in that tests/run.sh starts, in a database of its own.
''' </summary>
Public Module Db
    Private ready As Boolean

    Public Function Use() As class1
        Dim c As New class1
        class1.sqlserver = "localhost"
        If Not ready Then c.DefDatabase("dostest") : ready = True
        class1.dbname = "dostest"
        Return c
    End Function

    ''' <summary>Creates the library's own tables afresh from src/schema.sql, which ships beside the program.</summary>
    Public Sub Schema()
        Dim c As class1 = Use()
        Dim sql As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(class1).Assembly.Location), "schema.sql"))
        For Each m As Match In Regex.Matches(sql, "create table (\w+)")
            If c.TableExist(m.Groups(1).Value) Then c.scan1record("drop table " & m.Groups(1).Value)
        Next
        c.scan1record(sql)
    End Sub

    ''' <summary>Defines a table afresh, returning the messages DefTable showed.</summary>
    Public Function Table(ByVal name As String, ByVal ParamArray fields() As class1.FieldDef) As List(Of String)
        Dim c As class1 = Use()
        If c.TableExist(name) Then c.scan1record("drop table " & name)
        Using d As New Dialogs
            c.DefTable(name, fields)
            Return d.Shown
        End Using
    End Function

    Public Function Text(ByVal name As String, Optional ByVal size As Integer = 50) As class1.FieldDef
        Return New class1.FieldDef(name, class1.FieldType.nvarchar, size)
    End Function

    Public Function Int(ByVal name As String) As class1.FieldDef
        Return New class1.FieldDef(name, class1.FieldType.int)
    End Function
End Module
