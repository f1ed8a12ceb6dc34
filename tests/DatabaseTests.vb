Imports System.IO

Public Class DatabaseTests
    ''' <summary>
    ''' The userlog kinds must come out as I,I,U,D in code order: setinsertrecord and
    ''' getinsertrecord each add a row, then one update and one delete follow.
    ''' </summary>
    <Fact>
    Sub RecordsAreWrittenReadUpdatedWithBothLogsAndDeleted()
        Dim c As class1 = Db.Use()
        Db.Schema()
        Db.Table("people", Db.Text("name"), Db.Int("age"))
        c.setinsertrecord("people", "name,age", "N'علي',30", True)
        ' getinsertrecord must add a second row and return its code as text, "2", because the
        ' first insert took code 1.
        Dim code2 As String = c.getinsertrecord("people", "", "name", True)
        Assert.Equal("2", code2)
        Assert.Equal("علي", c.getfield("name", "people", "code=1"))
        Assert.True(c.findrecord("people", "code", "1"))
        Assert.False(c.findrecordcond("people", "code", "age>40"))
        ' After the update, fieldlog must keep the previous value of each changed field, keyed by
        ' field name and coderec: 'علي' for name and 30, read back as "30", for age.
        c.updaterecord("people", "name='رضا',age=31", "code=1", True, True)
        Assert.Equal("رضا", c.getfield("name", "people", "code=1"))
        Assert.Equal("علي", c.getfield("oldvalue", "fieldlog", "field='name' and coderec=1"))
        Assert.Equal("30", c.getfield("oldvalue", "fieldlog", "field='age' and coderec=1"))
        c.deleterecord("people", "code=2", True)
        Assert.False(c.findrecord("people", "code", "2"))
        Assert.Equal("I,I,U,D", String.Join(",", Rows(c, "select kind from userlog order by code")))
        ' Only row 1 is left after code 2 is deleted.
        Assert.Equal(1, Rows(c, "select code from people").Count)
    End Sub

    ''' <summary>
    ''' Collects column 0 of every row from the shared class1.dr0 that scanrecords(sql) fills. The
    ''' bare scanrecords() call runs after the loop, before the reader is used again.
    ''' </summary>
    Private Function Rows(ByVal c As class1, ByVal sql As String) As List(Of String)
        Dim found As New List(Of String)
        c.scanrecords(sql)
        Do While class1.dr0.Read
            found.Add(class1.dr0(0).ToString)
        Loop
        c.scanrecords()
        Return found
    End Function

    ''' <summary>
    ''' DefTable runs twice with the same definition. The first run widens name from 20 to 40 and
    ''' adds price, one message each. The second run finds nothing to change, so exactly two
    ''' messages are expected in all.
    ''' </summary>
    <Fact>
    Sub DefTableAddsAndAltersColumnsOnlyWhenTheyChange()
        Dim c As class1 = Db.Use()
        Assert.Single(Db.Table("stock", Db.Text("name", 20)))
        c.setinsertrecord("stock", "name", "'pen'")
        Dim shown As New List(Of String)
        For i = 1 To 2
            Using d As New Dialogs
                c.DefTable("stock", Db.Text("name", 40), New class1.FieldDef("price", class1.FieldType.numeric, 12, 2))
                shown.AddRange(d.Shown)
            End Using
        Next
        Assert.Equal(2, shown.Count)
        Assert.Contains("Column name Updated", shown(0))
        Assert.Contains("Column price added", shown(1))
        ' GetTableStruct lists code first, so name and price sit at indexes 1 and 2. The size of
        ' the numeric(12,2) field is reported as 12, and the row that was already there reads back
        ' "0.00" for the new column.
        Dim defs As class1.FieldDef() = c.GetTableStruct("stock")
        Assert.Equal("code,name,price", String.Join(",", defs.Select(Function(f) f.name)))
        Assert.Equal(40, defs(1).size)
        Assert.Equal(12, defs(2).size)
        Assert.Equal("0.00", c.getfield("price", "stock", "name='pen'"))
        Assert.True(c.TableExist("stock"))
        Assert.False(c.TableExist("nostock"))
    End Sub

    ''' <summary>
    ''' Repeating DefIndex with the same columns shows no message. Changing the columns to "kind,
    ''' name" shows one, so two messages in total: the first creation and the change.
    ''' </summary>
    <Fact>
    Sub DefIndexCreatesAndRecreatesChangedIndexes()
        Dim c As class1 = Db.Use()
        Db.Table("goods", Db.Text("name"), Db.Int("kind"))
        Using d As New Dialogs
            Assert.True(c.DefIndex("goods", "ix_name", "name"))
            Assert.True(c.DefIndex("goods", "ix_name", "name"))
            Assert.True(c.DefIndex("goods", "ix_name", "kind, name"))
            Assert.Equal(2, d.Shown.Count)
        End Using
        ' A table that does not exist makes DefIndex return False.
        Assert.False(c.DefIndex("nogoods", "ix", "name"))
        ' The second call with the same function name must not throw, and sysobjects must then
        ' hold the function under that name.
        c.create_sq_function("fn_one", "create function fn_one() returns int as begin return 1 end")
        c.create_sq_function("fn_one", "create function fn_one() returns int as begin return 1 end")
        Assert.Equal("fn_one", c.getfield("name", "sysobjects", "id = object_id(N'[dbo].[fn_one]')"))
    End Sub

    <Fact>
    Sub DatabaseIsDefinedOnceAndBackedUp()
        Dim c As class1 = Db.Use()
        Assert.True(c.DatabaseExist("dostest"))
        Assert.False(c.DatabaseExist("nodb"))
        ' GetTempFileName creates an empty file, so the length check proves that BackupDB wrote
        ' into it.
        Dim file As String = Path.GetTempFileName()
        Assert.True(c.BackupDB("dostest", file))
        Assert.True(New FileInfo(file).Length > 0)
        ' An empty database name makes BackupDB return False.
        Assert.False(c.BackupDB("", file))
    End Sub

    ''' <summary>
    ''' GetValue("TITLE") finds the field title, so field names are matched without regard to case.
    ''' SetField returns False for a field the table lacks, and Save writes the changed pages back.
    ''' </summary>
    <Fact>
    Sub RecClassReadsSetsAndSavesARow()
        Dim c As class1 = Db.Use()
        Db.Table("books", Db.Text("title"), Db.Int("pages"))
        c.setinsertrecord("books", "title,pages", "'Golestan',200")
        Dim book As New RecClass("books", "1")
        Assert.Equal("Golestan", book.GetValue("TITLE"))
        Assert.True(book.SetField("pages", 250))
        Assert.False(book.SetField("missing", 1))
        Assert.True(book.Save())
        Assert.Equal("250", c.getfield("pages", "books", "code=1"))
        Assert.False(New RecClass("books").Read("9"))
        ' A RecClass that has read no row can still overwrite row 1 when that code is passed as
        ' the second argument of Save.
        Dim blank As New RecClass("books")
        Assert.True(blank.SetField("title", "Bustan"))
        Assert.True(blank.Save(, "1"))
        Assert.Equal("Bustan", c.getfield("title", "books", "code=1"))
    End Sub

    <Fact>
    Sub TScanRecordsRunsTheCommandWhenItsDialogOpens()
        Dim c As class1 = Db.Use()
        Db.Table("cities", Db.Text("name"))
        c.setinsertrecord("cities", "name", "'Tabriz'")
        Dim scan As TScanRecords
        Dim ticks As Integer
        ' Mono lets a worker thread touch the dialog unless asked to check: the dialog must be closed on its own thread.
        Control.CheckForIllegalCrossThreadCalls = True
        ' The callback counts its calls and closes the form on the twelfth one, once ticks has
        ' passed 10.
        Using d As New Dialogs(Sub(f) If ticks > 10 Then f.Close() Else ticks += 1)
            scan = New TScanRecords("select name from cities")
        End Using
        ' The flag is switched off again so later tests run with it off.
        Control.CheckForIllegalCrossThreadCalls = False
        Assert.True(scan.dr.Read())
        Assert.Equal("Tabriz", scan.dr("name"))
        scan.dr.Close()
        ' tcon is private and is read by reflection. The test requires it to be Closed once dr has
        ' been closed.
        Dim tcon As SqlClient.SqlConnection = GetType(TScanRecords).GetField("tcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(scan)
        Assert.Equal(ConnectionState.Closed, tcon.State)
    End Sub

    ''' <summary>
    ''' shamsitoday must equal M2S of the local date. With True it adds the time, in the form
    ''' yyyymmdd-hhmmss.
    ''' </summary>
    <Fact>
    Sub ShamsitodayReadsTheServerDate()
        Dim c As class1 = Db.Use()
        Dim n As DateTime = DateTime.Now
        Assert.Equal(c.M2S(n.Year, n.Month, n.Day), c.shamsitoday())
        Assert.Matches("^\d{8}-\d{6}$", c.shamsitoday(True))
    End Sub

    ''' <summary>
    ''' The users get codes 1 to 3 in insert order. reza has userequal 2, so it is checked through
    ''' ali's rights. ali's right with an empty expire grants PrintGabz, and CreateBackup must be
    ''' refused while the only other row has an expire date in the past.
    ''' </summary>
    <Fact>
    Sub GetAccessGrantsDirectlyUntilExpiryOrThroughAnEqualUser()
        Dim c As class1 = Db.Use()
        Db.Schema()
        c.SetAccessKinds()
        Assert.Equal("چاپ قبض", c.getfield("name", "AccessKind", "code=4"))
        c.setinsertrecord("users", "username,userequal", "'admin',0")
        c.setinsertrecord("users", "username,userequal", "'ali',0")
        c.setinsertrecord("users", "username,userequal", "'reza',2")
        c.setinsertrecord("accessuser", "opr,kind,expire", "2,4,''")
        c.setinsertrecord("accessuser", "opr,kind,expire", "2,23,'13000101-000000'")
        Assert.True(c.GetAccess(class1.AccessKind.PrintGabz, 2))
        Assert.False(c.GetAccess(class1.AccessKind.CreateBackup, 2))
        Assert.True(c.GetAccess(class1.AccessKind.PrintGabz, 3))
        Assert.False(c.GetAccess(class1.AccessKind.EditUsers, 3))
        Assert.True(c.isadmin("1"))
        Assert.False(c.ismodir("2"))
        ' On a Unix host, touch creates a file literally named c:\modir.txt in the working folder,
        ' and rm removes it after the check so it does not outlast the test.
        Diagnostics.Process.Start("touch", "'c:\modir.txt'").WaitForExit()
        Assert.False(c.isadmin("2"))
        Diagnostics.Process.Start("rm", "'c:\modir.txt'").WaitForExit()
    End Sub

    <Fact>
    Sub CombosAndGridsAreFilledFromQueries()
        Dim c As class1 = Db.Use()
        Db.Schema()
        c.setinsertrecord("menu", "name,field", "'Tehran','city'")
        c.setinsertrecord("menu", "name,field", "'Shiraz','city'")
        c.setinsertrecord("menu", "name,field", "'Red','color'")
        Dim f As New Form, cm As New ComboBox, grid As New DataGrid
        f.Controls.AddRange(New Control() {cm, grid})
        f.Show()
        ' The combo must hold the two city rows plus one more item, with the row of code 2,
        ' Shiraz, selected.
        c.fillmenu(cm, "city", "2")
        Assert.Equal(3, cm.Items.Count)
        Assert.Equal("Shiraz", cm.Text)
        Assert.Equal("Tehran", c.GetMenuName("menu", "1"))
        Dim dv As New DataView
        ' The radif column numbers the rows from 1 in query order, so the second row gets 2.
        c.filldatagrid(dv, grid, "select code,name from menu where field='city'", "", True, New class1.GridColumn("radif"), New class1.GridColumn("name", "name", 50))
        Assert.Equal(2, dv.Count)
        Assert.Equal("2", dv(1)("radif").ToString())
        ' After sorting by name Shiraz comes first, so moving to code 2 must land on row 0.
        dv.Sort = "name"
        c.gotocodeingrid(dv, grid, "2")
        Assert.Equal(0, grid.CurrentRowIndex)
        ' filldatagridnew numbers the rows of dv.Table, and the third of the three menu rows gets
        ' radif 3.
        c.filldatagridnew(dv, grid, "select name from menu", "", True, New class1.GridColumn("radif"), New class1.GridColumn("name"))
        Assert.Equal("3", dv.Table.Rows(2)("radif").ToString())
        f.Dispose()
    End Sub

    <Fact>
    Sub AccountNamesComeFromEveryLevelOfTheNumber()
        Dim c As class1 = Db.Use()
        Db.Schema()
        c.setinsertrecord("h_sar", "shom,title", "'0001000000000000','bank'")
        c.setinsertrecord("h_sar", "shom,title", "'0001000200000000','melli'")
        ' The title of each level is joined with " - ": code 2's shom starts with 0001, whose
        ' title is bank, followed by its own title, melli.
        Assert.Equal("bank - melli", c.GetHesOnv("2"))
        Assert.Equal("2", c.GetSmallShombyCode("0001", "2"))
        ' With one account, 2, under 0001, the next free number there is 3.
        Assert.Equal("3", c.GetNewShom("0001"))
    End Sub

    <Fact>
    Sub SetformtextTakesCaptionsFromLangtext()
        Dim c As class1 = Db.Use()
        Db.Schema()
        c.setinsertrecord("langtext", "english,farsi", "'Save',N'ثبت'")
        Dim f As New Form, b As New Button With {.Text = "Save"}
        f.Controls.Add(b)
        ' The button's English text is replaced by its farsi match from langtext, and the form is
        ' set right to left.
        c.setformtext(f)
        Assert.Equal("ثبت", b.Text)
        Assert.Equal(RightToLeft.Yes, f.RightToLeft)
    End Sub

    <Fact>
    Sub LogsAreNamedByDateWrittenAndViewed()
        Dim c As class1 = Db.Use()
        Dim name As String = c.LogGetaName("t")
        ' The name must contain the prefix followed by today's date from shamsitoday.
        Assert.Contains("t" & c.shamsitoday(), name)
        c.LogAdd2(name, "first")
        c.LogAdd2(name, "second")
        ' LogAdd2 appends one line per call, in call order.
        Assert.Equal(New String() {"first", "second"}, File.ReadAllLines(name))
        Using d As New Dialogs
            ' ViewLog shows one dialog and returns True for an existing log, and returns False for
            ' a missing file.
            Assert.True(c.ViewLog(name))
            Assert.Single(d.Shown)
        End Using
        Assert.False(c.ViewLog(name & ".none"))
    End Sub
End Class
