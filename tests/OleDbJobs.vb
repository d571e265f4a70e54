' The file-database, grid and Excel jobs, through clsConn on the OLE DB and Excel stand-ins.
Public Class OleDbJobs
    ''' <summary>
    ''' xUnit makes a new instance for each Fact, so every test starts with its own temp database
    ''' holding rows 1 pen 1.5 and 2 ink 3.
    ''' </summary>
    Private ReadOnly Conn As New clsConn.clsConn
    Private ReadOnly CN As OleDb.OleDbConnection

    Public Sub New()
        ' GetTempFileName leaves an empty file at this path, which AccessLink then opens as the
        ' database.
        Conn.DBName = Path.GetTempFileName()
        CN = Conn.AccessLink()
        Conn.ExecSQLOle("create table item (id integer primary key, name text, price real)", CN)
        Conn.ExecSQLOle("insert into item values (1, 'pen', 1.5), (2, 'ink', 3)", CN)
    End Sub

    <Fact>
    Sub OpensAccessExcelAndDBaseSources()
        Assert.NotNull(CN)
        ' FoxProLink over the same DBName must see the two rows made in New.
        Assert.Equal("2", Conn.GetValueOle("select count(*) from item", Conn.FoxProLink(clsConn.clsConn.FoxProVer.IV)))
        ' The path now names no file, so ExcelLink must give Nothing and an ErrMsg quoting that
        ' full path.
        Conn.DBName = Conn.DBName & ".missing"
        Assert.Null(Conn.ExcelLink())
        Assert.Equal("文件[" & Conn.DBName & "]不存在。不能建立数据库连接。", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLOleReportsBadSql()
        Assert.True(Conn.ExecSQLOle("update item set price = 2 where id = 1", CN))
        Assert.Equal("2", Conn.GetValueOle("select price from item where id = 1", CN))
        ' Bad SQL gives False instead of an exception, with the SQLite message left in ErrMsg.
        Assert.False(Conn.ExecSQLOle("update missing set x = 1", CN))
        Assert.Contains("no such table", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub GetDROleReadsRows()
        Dim DR = Conn.GetDROle("select name from item order by id", CN)
        Assert.True(DR.Read())
        Assert.Equal("pen", CStr(DR(0)))
        Assert.True(DR.Read())
        Assert.False(DR.Read())
        DR.Close()
    End Sub

    <Fact>
    Sub GetValueOleGivesNothingWithoutRow()
        Assert.Equal("ink", Conn.GetValueOle("select name from item where id = 2", CN))
        ' No matching row gives Nothing and the fixed no-value message rather than an empty
        ' string.
        Assert.Null(Conn.GetValueOle("select name from item where id = 9", CN))
        Assert.Equal("没有取到任何值。", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLOleGetValReadsColumnListAndRefusesStar()
        Dim Values() As String = Nothing
        Assert.True(Conn.ExecSQLOleGetVal("SELECT name, price FROM item WHERE id = 2", CN, Values))
        Assert.Equal({"ink", "3"}, Values)
        ' A select without FROM works too; each column comes back as a string, here 1 and 2.
        Assert.True(Conn.ExecSQLOleGetVal("select 1, 2", CN, Values))
        Assert.Equal({"1", "2"}, Values)
        ' A star column list is refused with its own message.
        Assert.False(Conn.ExecSQLOleGetVal("select * from item", CN, Values))
        Assert.Equal("不能使用[ * ]作为字段查询", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLFileOleGoesOnPastAFailingBatch()
        Dim Script = Path.GetTempFileName()
        ' Batches split on GO lines in either case; the middle one fails, yet the call returns
        ' True and both good inserts land, so the count goes from 2 to 4.
        File.WriteAllLines(Script, {"insert into item values (3, 'cap', 1)", "GO", "insert into missing values (1)", "go",
                                    "insert into item values (4, 'nib', 2)"})
        Assert.True(Conn.ExecSQLFileOle(Script, CN))
        Assert.Equal("4", Conn.GetValueOle("select count(*) from item", CN))
    End Sub

    <Fact>
    Sub GetsDataViewAndDataSets()
        Assert.Equal(2, Conn.GetDVOle("select * from item", CN, "item").Count)
        Assert.Equal("ink", CStr(Conn.GetDSOle("select * from item order by id", CN, "item").Tables("item").Rows(1)("name")))
        Dim DA = Conn.GetDAOle("select * from item", CN, "item")
        Assert.Equal(2, Conn.GetDSOleWithDA(DA, "item").Tables("item").Rows.Count)
        Assert.Null(Conn.GetDSOle("select * from missing", CN, "item"))
        Assert.Contains("no such table", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub GetDAOleUpdateSavesChangedDeletedAndAddedRows()
        Dim DA = Conn.GetDAOle("select * from item", CN, "item")
        Dim DS = Conn.GetDSOleWithDA(DA, "item")
        Dim Rows = DS.Tables("item").Rows
        Rows(0)("name") = "quill"
        Rows(1).Delete()
        Rows.Add(5, "pad", 4.25)
        ' Update writes all three changes, id 1 renamed, id 2 deleted and id 5 added, so
        ' group_concat over the rows other than id 1 gives only pad.
        DA.Update(DS, "item")
        Assert.Equal("quill", Conn.GetValueOle("select group_concat(name) from item where id = 1", CN))
        Assert.Equal("pad", Conn.GetValueOle("select group_concat(name) from item where id <> 1", CN))
    End Sub

    ''' <summary>
    ''' Grid has only a public DataSource field and a DataBind method, which is all BindDataGrid is
    ''' expected to use; a plain Object lacks both, so that call fails.
    ''' </summary>
    Public Class Grid
        Public DataSource As Object
        Public Bound As Boolean

        Public Sub DataBind()
            Bound = True
        End Sub
    End Class

    <Fact>
    Sub BindDataGridNeedsDataSourceAndDataBind()
        Dim DS = Conn.GetDSOle("select * from item", CN, "item")
        Dim G As New Grid
        Assert.True(Conn.BindDataGrid(G, DS, "item"))
        Assert.True(G.Bound)
        Assert.Same(DS.Tables("item"), G.DataSource)
        Assert.False(Conn.BindDataGrid(New Object, DS, "item"))
        Assert.NotEqual("", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExcelFromDGWritesASheetThatExcelLinkReads()
        Dim Book = Path.GetTempFileName()
        Dim DT = Conn.GetDSOle("select * from item order by id", CN, "item").Tables("item")
        Assert.True(Conn.ExcelFromDG(DT, Book, "Sheet1"))
        Conn.DBName = Book
        ' DBName now names the book, so ExcelLink opens it and the sheet is queried as the table
        ' [Sheet1$].
        Dim Sheet = Conn.GetDSOle("select * from [Sheet1$]", Conn.ExcelLink(), "s").Tables("s")
        ' The header row gives the column names, and row 1 comes back as the strings 2, ink and 3.
        Assert.Equal({"id", "name", "price"}, Sheet.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal({"2", "ink", "3"}, Sheet.Rows(1).ItemArray)
    End Sub
End Class
