' Uses clsConn as a caller would. Arguments: the SQL Server's address ("host,port"), user and password.
Module Program
    Sub Main(Args As String())
        Dim Conn As New clsConn.clsConn With {.DBServer = Args(0), .DBUser = Args(1), .DBPass = Args(2), .DBName = "shop"}
        ' Each clsConn call reports failure by its result, False or Nothing, and leaves the reason
        ' in ErrMsg, which is printed before stopping.
        If Not Conn.ExecSQLFile(Path.Combine(AppContext.BaseDirectory, "shop.sql")) Then Console.WriteLine("ExecSQLFile: " & Conn.ErrMsg) : Return

        Dim Count As String = Nothing
        If Conn.GetValue("select count(*) from item", Count) Then Console.WriteLine("items: " & Count) Else Console.WriteLine("GetValue: " & Conn.ErrMsg)

        Dim DA = Conn.GetDA("select * from item", "item")
        ' The adapter from GetDA both fills the set and is handed to DGSave, so the price change
        ' on row 0 is written back through that same adapter; an empty item table makes the row 0
        ' access throw instead of printing an error.
        Dim DS = Conn.GetDSWithDA(DA, "item")
        If DS Is Nothing Then Console.WriteLine("GetDSWithDA: " & Conn.ErrMsg) : Return
        DS.Tables("item").Rows(0)("price") = 2.75
        If Not Conn.DGSave(DS, DA, "item") Then Console.WriteLine("DGSave: " & Conn.ErrMsg)

        Dim Items = Conn.GetDS("select * from item order by id", "item")
        If Items Is Nothing Then Console.WriteLine("GetDS: " & Conn.ErrMsg) : Return
        Dim Book = Path.Combine(Path.GetTempPath(), "items.xls")
        If Not Conn.ExcelFromDG(Items.Tables("item"), Book, "Sheet1") Then Console.WriteLine("ExcelFromDG: " & Conn.ErrMsg) : Return

        ' DBName now names the book, so ExcelLink connects to that file and its sheet is read as
        ' the table [Sheet1$].
        Conn.DBName = Book
        Dim Sheet = Conn.GetDSOle("select * from [Sheet1$]", Conn.ExcelLink(), "Sheet1")
        If Sheet Is Nothing Then Console.WriteLine("GetDSOle: " & Conn.ErrMsg) : Return
        Console.WriteLine("read back from " & Book & ":")
        For Each Row As DataRow In Sheet.Tables("Sheet1").Rows
            Console.WriteLine("  " & String.Join(", ", Row.ItemArray))
        Next
    End Sub
End Module
