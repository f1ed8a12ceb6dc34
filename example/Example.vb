''' <summary>
''' The library in short: a database and a table on SQL Server, a row written (its insert logged in
''' userlog, one of the library's own tables from schema.sql) and read back, today's
''' Shamsi date, a number in words, and a report of the table in its preview window.
''' Usage: Example.exe [server]   (default: localhost)
''' </summary>
Module Example
    Sub Main(ByVal args() As String)
        Dim server As String = If(args.Length > 0, args(0), "localhost")
        Dim db As New class1
        class1.sqlserver = server
        db.DefDatabase("example")
        class1.dbname = "example"
        db.DefTable("books", New class1.FieldDef("title", class1.FieldType.nvarchar, 50), New class1.FieldDef("price", class1.FieldType.int))
        If Not db.TableExist("userlog") Then db.scan1record(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        db.setinsertrecord("books", "title,price", class1.sstr("شاهنامه") & ",120000", True)

        Dim book As New RecClass("books", db.getfield("max(code)", "books", "code>0"))
        book.SetField("price", book.GetValue("price") + 5000)
        book.Save()
        Dim price As String = db.getfield("price", "books", "code=" & book.CodeRec)
        Console.WriteLine(book.GetValue("title") & ": " & db.n2a(price) & " " & db.GetCurrencyUnit())
        Console.WriteLine("userlog: " & db.getfield("kind", "userlog", "tablename='books' and coderec=" & book.CodeRec))
        Console.WriteLine("امروز: " & db.setdateforview(db.shamsitoday()))

        Dim report As New ClassReport With {.DataSource = server, .DataBase = "example", .Title = "كتابها",
            .ColumnsCaption = New String() {"كد", "عنوان", "قيمت"}}
        report.Auto_Rep_Cretae("code,title,price", "books", "", "books.rst")
        report.Preview(Nothing)
    End Sub
End Module
