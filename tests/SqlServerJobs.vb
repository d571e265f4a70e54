' The SQL Server jobs, through clsConn and the real System.Data.SqlClient on the SQL Server stand-in.
Public Class SqlServerJobs
    ''' <summary>
    ''' One server is shared by every test in the run; Start(0) takes a free port, and the data
    ''' folder lies in the temp directory.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = New SqlServer.SqlServerStandIn("sa", "secret", Path.Combine(Path.GetTempPath(), "clsConnTests")).Start(0)
    ''' <summary>
    ''' A GUID catalog name gives each test instance, made anew for each Fact, its own fresh
    ''' database file, which the server creates at login.
    ''' </summary>
    Private ReadOnly Conn As New clsConn.clsConn With {.DBServer = "127.0.0.1," & Port, .DBName = "t" & Guid.NewGuid().ToString("N"), .DBUser = "sa", .DBPass = "secret"}

    Public Sub New()
        Conn.ExecSQL("create table item (id integer primary key, name text, price real); insert into item values (1, 'pen', 1.5), (2, 'ink', 3)")
    End Sub

    Private Function Script(ParamArray Lines As String()) As String
        Dim File = Path.GetTempFileName()
        IO.File.WriteAllLines(File, Lines)
        Return File
    End Function

    <Fact>
    Sub ConnSQLOpensAndReportsLoginAndModeErrors()
        Dim CN = Conn.ConnSQL()
        Assert.Equal(ConnectionState.Open, CN.State)
        CN.Close()
        ' A wrong password gives Nothing and the server's login message; after that, a LinkMode of
        ' 7 is refused with a message of clsConn's own.
        Conn.DBPass = "wrong"
        Assert.Null(Conn.ConnSQL())
        Assert.Equal("Login failed for user 'sa'.", Conn.ErrMsg)
        Conn.LinkMode = 7
        Assert.Null(Conn.ConnSQL())
        Assert.StartsWith("SQL Server认证模式录入错误！", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLRunsAndReportsBadSql()
        ' A failing ExecSQL must give its connection back: if each failure kept one, these calls
        ' would use up the pool and the successful calls after the loop would wait and fail.
        For Failures = 1 To 100 ' as many as the connection pool holds
            Assert.False(Conn.ExecSQL("delete from missing"))
        Next
        Assert.True(Conn.ExecSQL("delete from item where id = 2"))
        Assert.Equal(1, Conn.GetDS("select * from item", "item").Tables("item").Rows.Count)
        Assert.False(Conn.ExecSQL("delete from missing"))
        Assert.Contains("no such table: missing", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub GetDRReadsRowsOnTheConnection()
        Dim CN = Conn.ConnSQL()
        Dim DR = Conn.GetDR("select id, name, price from item order by id", CN)
        Assert.True(DR.Read())
        ' Values keep their types: the integer column comes back as Long, the text as String and
        ' the real as Double.
        Assert.Equal({1L, "pen", 1.5}, {DR(0), DR(1), DR(2)})
        Assert.True(DR.Read())
        Assert.False(DR.Read())
        DR.Close()
        CN.Close()
    End Sub

    <Fact>
    Sub GetValueReadsOneValueOrSaysNoRow()
        Dim Value As String = Nothing
        Assert.True(Conn.GetValue("select name from item where id = 2", Value))
        Assert.Equal("ink", Value)
        Assert.False(Conn.GetValue("select name from item where id = 9", Value))
        Assert.Equal("没有取到任何值。", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLGetValReadsColumnListAndRefusesStar()
        Dim Values() As String = Nothing
        Assert.True(Conn.ExecSQLGetVal("Select name, price From item Where id = 1", Values))
        Assert.Equal({"pen", "1.5"}, Values)
        Assert.True(Conn.ExecSQLGetVal("select 1, 2", Values))
        Assert.Equal({"1", "2"}, Values)
        Assert.False(Conn.ExecSQLGetVal("select * from item", Values))
        Assert.Equal("不能使用[ * ]作为字段查询", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub ExecSQLFileStopsAtTheFirstFailingBatch()
        ' Unlike ExecSQLFileOle, this stops at the failing batch and returns False, so only the
        ' first insert lands: ids 1, 2 and 3, with no 4.
        Assert.False(Conn.ExecSQLFile(Script("insert into item values (3, 'cap', 1)", "GO", "insert into missing values (1)", "go",
                                             "insert into item values (4, 'nib', 2)")))
        Assert.Contains("no such table: missing", Conn.ErrMsg)
        Dim Ids = Conn.GetDS("select id from item", "item").Tables("item").Rows.Cast(Of DataRow).Select(Function(R) R(0))
        Assert.Equal({1L, 2L, 3L}, Ids)
    End Sub

    <Fact>
    Sub ExecSQLFileWithValueReplacesPlaceholdersLineByLine()
        ' Placeholders are replaced line by line, so the statement split over two lines becomes an
        ' update to quill where id = 1; with row 2 deleted, group_concat gives just quill.
        Assert.True(Conn.ExecSQLFileWithValue(Script("update item set name = '::name::'", "where id = ::id::", "GO", "delete from item where id = 2"),
                                              {"::name::", "::id::"}, {"quill", "1"}))
        Dim Value As String = Nothing
        Assert.True(Conn.GetValue("select group_concat(name) from item", Value))
        Assert.Equal("quill", Value)
    End Sub

    <Fact>
    Sub GetsDataViewAndDataSets()
        Assert.Equal(2, Conn.GetDV("select * from item", "item").Count)
        Assert.Equal("ink", CStr(Conn.GetDS("select * from item order by id", "item").Tables("item").Rows(1)("name")))
        Assert.Equal(2, Conn.GetDSWithDA(Conn.GetDA("select * from item", "item"), "item").Tables("item").Rows.Count)
        Assert.Null(Conn.GetDV("select * from missing", "item"))
        Assert.Contains("no such table: missing", Conn.ErrMsg)
    End Sub

    <Fact>
    Sub DGSaveWritesChangedDeletedAndAddedRows()
        Dim DA = Conn.GetDA("select * from item", "item")
        Dim DS = Conn.GetDSWithDA(DA, "item")
        Dim Rows = DS.Tables("item").Rows
        Rows(0)("name") = "quill"
        Rows(1).Delete()
        ' The added row takes id 2 again, so the save works only if the delete of the old row 2
        ' reaches the database before the insert.
        Rows.Add(2, "pad", 4.25)
        Assert.True(Conn.DGSave(DS, DA, "item"))
        ' After a save nothing is pending, and a second DGSave must still return True.
        Assert.True(Conn.DGSave(DS, DA, "item"))
        Dim Saved = Conn.GetDS("select id, name, price from item order by id", "item").Tables("item").Rows
        ' Row 1 keeps its price under the new name, and the added row replaces the deleted one,
        ' leaving two rows.
        Assert.Equal({1L, "quill", 1.5}, Saved(0).ItemArray)
        Assert.Equal({2L, "pad", 4.25}, Saved(1).ItemArray)
        Assert.Equal(2, Saved.Count)
    End Sub
End Class
