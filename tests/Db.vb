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
