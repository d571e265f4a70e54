' Wraps database access for SQL Server through SqlClient and for file databases through OleDb: it
' builds and opens connections from the public server, name, user and password fields, then runs
' statements, single-value reads, readers, adapters and data sets over them. SQL Server methods
' that take no connection open their own through ConnSQL, which reads LinkMode and the credential
' fields, so those fields must be set before the first call. OleDb methods take a connection the
' caller opened with AccessLink, ExcelLink or FoxProLink, and they leave it open. Each public
' method resets ErrMsg on entry and reports failure mainly by returning Nothing or False with the
' message left in ErrMsg. Script runners split a file into batches on GO lines and send each batch
' through ExecSQL or ExecSQLOle, and ExcelFromDG writes a DataTable into a new workbook.
Imports System
Imports System.IO

Public Class clsConn
    ''' <summary>
    ''' Server name that ConnSQL puts into the connection string; the OleDb links do not read it.
    ''' </summary>
    Public DBServer As String
    ''' <summary>
    ''' Database name for ConnSQL, and the file path that AccessLink, ExcelLink and FoxProLink pass
    ''' as the data source.
    ''' </summary>
    Public DBName As String
    Public DBUser As String
    ''' <summary>
    ''' Read by ConnSQL in SQL mode and by AccessLink as the database password; Windows modes ignore
    ''' it.
    ''' </summary>
    Public DBPass As String
    ''' <summary>
    ''' Defaults to SQL, so ConnSQL signs in with DBUser and DBPass unless the caller switches to a
    ''' Windows mode.
    ''' </summary>
    Public LinkMode As SQLLinkMode = SQLLinkMode.SQL
    ''' <summary>
    ''' Message from the last failure. It is reset to "" at the start of every call, and nested
    ''' calls such as GetValue calling ConnSQL and GetDR overwrite it, so it reflects only the
    ''' latest step that ran.
    ''' </summary>
    Public ErrMsg As String = ""

    ''' <summary>
    ''' ConnSQL also treats 0 as SQL; any value outside these members makes ConnSQL return Nothing.
    ''' </summary>
    Public Enum SQLLinkMode      '数据库连接模式。
        SQL = 1   'SQLServer登录连接方式
        WIN = 2   'Windows集成验证连接方式（用于c/s部署时）
        ''' <summary>
        ''' Both SSPI and WIN use Windows authentication; SSPI builds its own string with the
        ''' Server/DataBase keywords, while WIN appends to the Data Source/Initial catalog form.
        ''' </summary>
        SSPI = 3
    End Enum

    ''' <summary>
    ''' FoxProLink maps IV to the "dBASE IV" extended property.
    ''' </summary>
    Public Enum FoxProVer
        IV = 5
    End Enum

    ''--------------------------------------------------生成一个新的SQL-Server连接
    Public Function ConnSQL() As SqlClient.SqlConnection

        ErrMsg = ""
        Dim SqlConn As New SqlClient.SqlConnection
        ' Example: DBServer "srv", DBName "db", DBUser "u", DBPass "p" in SQL mode give "Data
        ' Source=srv;Initial catalog=db;Integrated Security=False;User ID=u;Password=p;".
        Dim ConnStr As String = "Data Source=" & DBServer & ";Initial catalog=" & DBName & ";"
        Select Case LinkMode
            Case SQLLinkMode.SSPI
                ConnStr = "Server=" & DBServer & ";DataBase=" & DBName & ";Integrated Security=SSPI"
            Case SQLLinkMode.WIN
                ConnStr += "Integrated Security=SSPI;"
            ' Case 0 covers a LinkMode that has been set to zero by a cast, which is not a member
            ' of the enum.
            Case SQLLinkMode.SQL, 0 '如果不设置LinkMode那么默认是SQLLink
                ConnStr = ConnStr + "Integrated Security=False;User ID=" & DBUser & ";Password=" & DBPass & ";"
            ' An unknown mode returns before any connection attempt, with the reason left in
            ' ErrMsg.
            Case Else
                ErrMsg = "SQL Server认证模式录入错误！您必须选择Windows认证(WIN)或者SQLServer认证(SQL)。"
                Return Nothing
        End Select
        Try
            With SqlConn
                .Close()
                .ConnectionString = ConnStr
                ' Only SqlException is caught here; any other exception raised while setting the
                ' string or opening goes to the caller.
                .Open()
            End With
            ' The connection is returned open, and the caller owns it and must close it.
            Return SqlConn
        Catch ex As SqlClient.SqlException
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------生成一个新的Access连接
    Public Function AccessLink() As OleDb.OleDbConnection

        ErrMsg = ""
        Dim Ocn As New OleDb.OleDbConnection()
        ' Dir returns "" when no file matches the path, so a missing file fails early with a
        ' readable message instead of a provider error.
        If Dir(DBName) = "" Then
            ErrMsg = "文件[" & DBName & "]不存在。不能建立数据库连接。"
            Return Nothing
        End If
        Try
            With Ocn
                .Close()
                ' DBUser is not used here; only the database password is passed to the provider.
                .ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=" & _
                                    DBPass & ";Data Source=" & DBName
                .Open()
            End With
            Return Ocn
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------生成一个新的Excel连接
    Public Function ExcelLink() As OleDb.OleDbConnection

        ErrMsg = ""
        Dim Ecn As New OleDb.OleDbConnection()
        If Dir(DBName) = "" Then
            ErrMsg = "文件[" & DBName & "]不存在。不能建立数据库连接。"
            Return Nothing
        End If
        Try
            With Ecn
                .Close()
                ' The Excel 8.0 extended property makes the provider open the workbook as a data
                ' source.
                .ConnectionString = "provider=Microsoft.Jet.OLEDB.4.0;data source= " & _
                                    DBName & ";Extended Properties=Excel 8.0;"
                .Open()
            End With
            Return Ecn
        Catch ex As Exception
            ErrMsg = ex.Message
        End Try

    End Function

    ''--------------------------------------------------生成一个新的FoxPro连接
    Public Function FoxProLink(ByVal FoxVer As FoxProVer) As OleDb.OleDbConnection

        ' No file check happens here, unlike AccessLink and ExcelLink.
        ErrMsg = ""
        Dim Foxcn As New OleDb.OleDbConnection()
        Try
            With Foxcn
                .Close()
                Dim ExpString As String
                ' Only IV assigns ExpString. Any other value leaves it Nothing, which concatenates
                ' as empty and gives "Extended Properties=;".
                Select Case FoxVer
                    Case FoxProVer.IV
                        ExpString = "dBASE IV"
                End Select
                .ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                DBName & ";Extended Properties=" & ExpString & ";"
                .Open()
            End With
            Return Foxcn
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try
        'Extended Properties=dBASE IV
    End Function

    ''--------------------------------------------------获取一个SQL-Server DataReader
    Public Function GetDR(ByVal SQLString As String, ByVal CN As SqlClient.SqlConnection) _
    As SqlClient.SqlDataReader

        ErrMsg = ""
        Dim SqlComm As New SqlClient.SqlCommand()

        Try
            With SqlComm
                ' CN must already be open; the result of ConnSQL fits this.
                .Connection = CN
                .CommandType = CommandType.Text
                .CommandText = SQLString
                Dim DR As SqlClient.SqlDataReader
                ' The reader holds CN busy until it is closed, so further commands on the same
                ' SqlConnection wait for the caller to close it.
                DR = .ExecuteReader
                ' Disposing the command does not close the reader; the caller must close both the
                ' reader and the connection.
                .Dispose()
                Return DR

            End With
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        Finally
            '别忘记关闭DR！
        End Try

    End Function

    ''--------------------------------------------------获取一个OLE DataReader
    Public Function GetDROle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection) _
    As OleDb.OleDbDataReader

        ErrMsg = ""
        Dim OleDBComm As New OleDb.OleDbCommand()

        Try
            With OleDBComm
                ' Same contract as GetDR: CN must be open, and the caller closes the returned
                ' reader while CN stays open.
                .Connection = CN
                .CommandType = CommandType.Text
                .CommandText = SQLString
                Dim DR As OleDb.OleDbDataReader
                DR = .ExecuteReader
                .Dispose()
                Return DR

            End With
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        Finally
            '别忘记关闭DR！
        End Try

    End Function

    ''--------------------------------------------------执行一条SQL-Server函数
    Public Function ExecSQL(ByVal SQLString As String) As Boolean

        ErrMsg = ""
        Dim SqlComm As New SqlClient.SqlCommand
        Try
            ' Each call opens its own connection. If ConnSQL returns Nothing, ExecuteNonQuery
            ' throws, and the exception's message replaces the one ConnSQL left.
            Dim CN As SqlClient.SqlConnection = ConnSQL()

            With SqlComm
                .Connection = CN
                .CommandType = CommandType.Text '因为是直接操作，所以用这个
                .CommandText = SQLString
                ' The affected-row count is discarded; success means only that no exception
                ' occurred.
                .ExecuteNonQuery() '不返回记录条数
                .Dispose() 'and close
                CN.Close()
                Return True
            End With
        Catch ex As Exception
            ' Closes the connection on failure so a failed statement does not leave it open.
            If Not SqlComm.Connection Is Nothing Then SqlComm.Connection.Close()
            ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''--------------------------------------------------执行一条SQL-OleDb函数
    Public Function ExecSQLOle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection) As Boolean

        ErrMsg = ""
        Dim OLCM As New OleDb.OleDbCommand
        Try
            With OLCM
                ' The caller's connection stays open afterward; this method never closes CN.
                .Connection = CN
                .CommandType = CommandType.Text '因为是直接操作，所以用这个
                .CommandText = SQLString
                .ExecuteNonQuery() '不返回记录条数
                .Dispose() 'and close
                Return True
            End With
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''--------------------------------------------------取得SQL-Server单个值，带一个!!!strByRef!!!
    Public Function GetValue(ByVal SQLString As String, ByRef sValue As String) As Boolean

        ErrMsg = ""
        Dim SqlConn As New SqlClient.SqlConnection
        ' The new connection object created above is replaced at once by the open one from
        ' ConnSQL.
        SqlConn = ConnSQL()
        Dim TmpReader As SqlClient.SqlDataReader
        ' GetDR catches its own errors and returns Nothing; Read then throws inside the Try below
        ' and is caught there.
        TmpReader = GetDR(SQLString, SqlConn)

        Try
            If TmpReader.Read Then
                ' Only the first column of the first row is read and trimmed; a DBNull value
                ' becomes "".
                sValue = Trim(TmpReader.Item(0).ToString) '返回第一个值
                TmpReader.Close()
                SqlConn.Close()
                Return True
            Else
                ' With no rows, sValue keeps whatever the caller passed in.
                ErrMsg = "没有取到任何值。"
                TmpReader.Close()
                SqlConn.Close()
                Return False
            End If
        Catch ex As Exception
            ' Closes the connection opened by ConnSQL so a failed read does not leave it open.
            If Not SqlConn Is Nothing Then SqlConn.Close()
            ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''--------------------------------------------------取得OLE单个值，不用定Connect，需要传递。
    Public Function GetValueOle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection) As String

        ErrMsg = ""
        Dim TmpReader As OleDb.OleDbDataReader
        ' CN is left open for the caller; only the reader is closed here.
        TmpReader = GetDROle(SQLString, CN)

        Try
            If TmpReader.Read Then
                Dim FirstValue As String = Trim(TmpReader.Item(0).ToString) '返回第一个值
                TmpReader.Close()
                Return FirstValue
            Else
                ErrMsg = "没有取到任何值。"
                TmpReader.Close()
                ' Nothing is returned both when there are no rows and on error, so only ErrMsg
                ' tells the two apart.
                Return Nothing
            End If
        Catch ex As Exception
            If Not TmpReader Is Nothing Then TmpReader.Close()
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------执行SQL-Server并且取得值，带一个!!!strByRef!!!
    Public Function ExecSQLGetVal(ByVal SQLString As String, ByRef Values() As String) As Boolean

        ErrMsg = ""
        ' The trimmed text is the statement sent to the server; "from" is found in any case.
        SQLString = SQLString.Trim
        ' Position 7 is the first character after "select " in the 1-based indexing that Mid uses.
        Dim Startfrom As Integer = 7
        ' The column list is cut by position: for "select a, b from t", "from" sits at index 12,
        ' so Lenfrom is 6 and Mid from position 7 gives " a, b ", trimmed to "a, b". The text must
        ' start with "select "; its first "from" ends the column list, or without one the text does.
        Dim Lenfrom As Integer = If(SQLString.ToLower.Contains("from"), SQLString.ToLower.IndexOf("from"), SQLString.Length) - 6
        Dim PartFeild As String = Mid(SQLString, Startfrom, Lenfrom).Trim
        ' "*" is rejected because the number of values cannot be counted from the query text.
        If PartFeild = "*" Then
            ErrMsg = "不能使用[ * ]作为字段查询"
            Return False
        End If
        ' Each comma adds one slot, so an expression such as isnull(a,0) counts as two columns and
        ' shifts the count.
        Dim ValArray() As String = PartFeild.Split(",") '得到所需要值的个数
        Dim Count_Vals As Integer = ValArray.GetUpperBound(0)
        ' ReDim discards the caller's array. For "a, b", Count_Vals is 1 and Values gets two
        ' slots.
        ReDim Values(Count_Vals)

        Dim SqlConn As New SqlClient.SqlConnection
        Dim TmpReader As SqlClient.SqlDataReader
        Dim iCount As Integer

        Try
            SqlConn = ConnSQL()
            TmpReader = GetDR(SQLString, SqlConn)
            ' Only the first row is read. With no rows the slots stay Nothing and the method still
            ' returns True.
            If TmpReader.Read Then
                For iCount = 0 To Count_Vals
                    ' Values are not trimmed here, unlike GetValue; a DBNull becomes "".
                    Values(iCount) = TmpReader.Item(iCount).ToString
                Next
            End If
            TmpReader.Close()
            SqlConn.Close()
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            If Not TmpReader Is Nothing Then TmpReader.Close()
            If Not SqlConn Is Nothing Then SqlConn.Close()
            Return False
        End Try

    End Function

    ''--------------------------------------------------执行OLE并且取得值，需要传递连接，带一个!!!strByRef!!!
    Public Function ExecSQLOleGetVal(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection, ByRef Values() As String) As Boolean

        ErrMsg = ""
        SQLString = SQLString.Trim
        Dim Startfrom As Integer = 7
        Dim Lenfrom As Integer = If(SQLString.ToLower.Contains("from"), SQLString.ToLower.IndexOf("from"), SQLString.Length) - 6
        ' Same column-list parsing as ExecSQLGetVal: the text must start with "select ", and its
        ' first "from" ends the column list.
        Dim PartFeild As String = Mid(SQLString, Startfrom, Lenfrom).Trim
        If PartFeild = "*" Then
            ErrMsg = "不能使用[ * ]作为字段查询"
            Return False
        End If
        Dim ValArray() As String = PartFeild.Split(",") '得到所需要值的个数
        Dim Count_Vals As Integer = ValArray.GetUpperBound(0)
        ReDim Values(Count_Vals)

        Dim TmpReader As OleDb.OleDbDataReader
        Dim iCount As Integer

        Try
            ' Runs on the caller's connection, which stays open afterward.
            TmpReader = GetDROle(SQLString, CN)
            If TmpReader.Read Then
                For iCount = 0 To Count_Vals
                    Values(iCount) = TmpReader.Item(iCount).ToString
                Next
            End If
            TmpReader.Close()
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            If Not TmpReader Is Nothing Then TmpReader.Close()
            Return False
        End Try

    End Function

    ''--------------------------------------------------执行一个SQL-Server编写的文件
    Public Function ExecSQLFile(ByVal SQLFile As String) As Boolean

        Dim SQLCommand As String : Dim TmpString As String
        ErrMsg = ""      '标记\0x\sGO\0x\

        ' A missing script fails before any batch runs.
        If Dir(SQLFile) = "" Then
            ErrMsg = "执行SQL脚本失败。文件[" & SQLFile & "]不存在。"
            Return False
        End If

        Dim FS As FileStream
        Try
            FS = New FileStream(SQLFile, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            ErrMsg = "执行SQL脚本失败。" & ex.Message
            Return False
        End Try

        ' Script text is decoded with Encoding.Default, so the file must use that encoding.
        Dim SR As New StreamReader(FS, System.Text.Encoding.Default)
        Try
            Dim TmpLine As Object
            TmpLine = SR.ReadLine
            Do While Not TmpLine Is Nothing
                '得到一行,并用空格补齐。空格只用于解决偶在行中末尾的go
                TmpString = TmpLine & "  "
                ' A line whose first two characters are GO, in any case, followed by a blank or the
                ' line's end, ends the batch and is not itself sent. A line such as GOTO does not.
                ' Leading blanks before GO make it an ordinary line.
                If Left(TmpString, 3).TrimEnd.ToUpper <> "GO" Then
                    ' Each kept line, still carrying its two padding spaces, is joined with CR LF
                    ' to build the current batch.
                    SQLCommand = SQLCommand + TmpString + vbCr + vbLf
                Else
                    ' Empty batches, such as those made by consecutive GO lines, are skipped.
                    If Trim(SQLCommand) <> "" Then
                        ' The first failing batch stops the script. Earlier batches stay applied,
                        ' because each ExecSQL runs on its own connection with no shared
                        ' transaction, and ErrMsg holds the failing batch's message.
                        If ExecSQL(SQLCommand) = False Then SR.Close() : FS.Close() : Return False
                        SQLCommand = ""
                    End If
                End If
                TmpLine = SR.ReadLine
            Loop
            ' SQLCommand starts as Nothing, which compares equal to "", so an empty file returns
            ' True without running anything.
            If SQLCommand <> "" Then
                If ExecSQL(SQLCommand) = False Then SR.Close() : FS.Close() : Return False
                SQLCommand = ""
            End If          '确保最后一段可以执行
            SR.Close()
            FS.Close()
            Return True
        Catch ex As Exception
            ' Catches read errors; the batches already sent remain applied.
            ErrMsg = "执行SQL脚本失败。" & ex.Message
            SR.Close()
            FS.Close()
            Return False
        End Try

    End Function

    ''--------------------------------------------------执行一个OLE编写的文件
    Public Function ExecSQLFileOle(ByVal SQLFile As String, ByVal CN As OleDb.OleDbConnection) As Boolean

        Dim SQLCommand As String : Dim TmpString As String
        ErrMsg = ""      '标记\0x\sGO\0x\

        If Dir(SQLFile) = "" Then
            ErrMsg = "执行SQL脚本失败。文件[" & SQLFile & "]不存在。"
            Return False
        End If

        Dim FS As FileStream
        Try
            FS = New FileStream(SQLFile, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            ErrMsg = "执行SQL脚本失败。" & ex.Message
            Return False
        End Try

        Dim SR As New StreamReader(FS, System.Text.Encoding.Default)
        Try
            Dim TmpLine As Object
            TmpLine = SR.ReadLine
            Do While Not TmpLine Is Nothing
                '得到一行,并用空格补齐。空格只用于解决偶在行中末尾的go
                TmpString = TmpLine & "  "
                If Left(TmpString, 3).TrimEnd.ToUpper <> "GO" Then
                    SQLCommand = SQLCommand + TmpString + vbCr + vbLf
                Else
                    If Trim(SQLCommand) <> "" Then
                        ' The result is not checked, so batches run in order whatever their
                        ' outcome. Because ExecSQLOle resets ErrMsg on each call, ErrMsg afterward
                        ' reflects only the last batch.
                        ExecSQLOle(SQLCommand, CN)
                        SQLCommand = ""
                    End If
                End If
                TmpLine = SR.ReadLine
            Loop
            If SQLCommand <> "" Then
                ' All batches share the caller's single connection, which stays open afterward.
                ExecSQLOle(SQLCommand, CN)
                SQLCommand = ""
            End If          '确保最后一段可以执行
            SR.Close()
            FS.Close()
            Return True
        Catch ex As Exception
            ErrMsg = "执行SQL脚本失败。" & ex.Message
            SR.Close()
            FS.Close()
            Return False
        End Try

    End Function

    ''--------------------------------------------------执行一个带有::值代替的SQL-Server文件
    Public Function ExecSQLFileWithValue(ByVal SQLFile As String, ByVal ValSouces() As String, ByVal ValReplaces() As String) As Boolean

        Dim SQLCommand As String : Dim TmpString As String
        ErrMsg = ""      '标记\0x\sGO\0x\

        If Dir(SQLFile) = "" Then
            ErrMsg = "执行SQL脚本失败。文件[" & SQLFile & "]不存在。"
            Return False
        End If

        Dim FS As FileStream
        Try
            FS = New FileStream(SQLFile, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            ErrMsg = "执行SQL脚本失败。" & ex.Message
            Return False
        End Try

        Dim SR As New StreamReader(FS, System.Text.Encoding.Default)
        Try
            Dim TmpLine As Object : Dim iCount As Integer
            TmpLine = SR.ReadLine
            Do While Not TmpLine Is Nothing
                '得到一行,并用空格补齐。空格只用于解决偶在行中末尾的go
                TmpString = TmpLine & "  "
                ' Pairs are applied in array order to each line before the GO test, so a
                ' replacement can turn a line into GO or out of it. ValReplaces needs at least as
                ' many elements as ValSouces. Example: ValSouces {"::DB"} with ValReplaces
                ' {"Sales"} turns "use ::DB" into "use Sales"; the match is case-sensitive.
                For iCount = 0 To ValSouces.GetUpperBound(0)
                    TmpString = TmpString.Replace(ValSouces(iCount), ValReplaces(iCount))
                Next
                If Left(TmpString, 3).TrimEnd.ToUpper <> "GO" Then
                    SQLCommand = SQLCommand + TmpString + vbCr + vbLf
                Else
                    If Trim(SQLCommand) <> "" Then
                        ' As in ExecSQLFile, the first failing batch stops the run and earlier
                        ' batches stay applied.
                        If ExecSQL(SQLCommand) = False Then SR.Close() : FS.Close() : Return False
                        SQLCommand = ""
                    End If
                End If
                TmpLine = SR.ReadLine
            Loop
            If SQLCommand <> "" Then
                If ExecSQL(SQLCommand) = False Then SR.Close() : FS.Close() : Return False
                SQLCommand = ""
            End If          '确保最后一段可以执行
            SR.Close()
            FS.Close()
            ErrMsg = ""
            Return True
        Catch ex As Exception
            SR.Close()
            FS.Close()
            ' The message is stored without the prefix that the other script runners add.
            ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''--------------------------------------------------取得SQL-Server DataView
    Public Function GetDV(ByVal SQLString As String, ByVal TableName As String) As DataView

        ErrMsg = ""
        Dim SqlConn As New SqlClient.SqlConnection
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim SqlDS As New DataSet
        Dim SqlDV As New DataView
        Try
            ' The connection is opened outside the adapter, so Fill leaves it open and it is
            ' closed explicitly below.
            SqlConn = ConnSQL()
            SqlDa = New SqlClient.SqlDataAdapter(SQLString, SqlConn) '使用DataAdapter从一个或数据源中提取信息
            SqlDa.Fill(SqlDS, TableName) '将查询结果加入到dataset中，TableName为表名
            ' The view sits over the in-memory table, so closing the connection does not affect
            ' it.
            SqlDV = New DataView(SqlDS.Tables(TableName)) '得到dataview
            SqlConn.Close()
            Return SqlDV
        Catch ex As Exception
            ' Closes the connection if the query or the fill failed.
            If Not SqlConn Is Nothing Then SqlConn.Close()
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------取得Ole DataView
    Public Function GetDVOle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection, _
    ByVal TableName As String) As DataView

        ErrMsg = ""
        Dim OleDBDa As New OleDb.OleDbDataAdapter()
        Dim OleDBDataSet As New DataSet()
        Dim OleDBDV As New DataView
        Try
            ' If CN is closed, Fill opens and closes it itself; if it is open, Fill leaves it
            ' open.
            OleDBDa = New OleDb.OleDbDataAdapter(SQLString, CN)
            OleDBDa.Fill(OleDBDataSet, TableName)
            OleDBDV = New DataView(OleDBDataSet.Tables(TableName)) '得到dataview
            Return OleDBDV
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------取得SQL-Server DataAdapter
    Public Function GetDA(ByVal SQLString As String, ByVal TableName As String) As SqlClient.SqlDataAdapter

        ErrMsg = ""
        Dim MyConnection As New SqlClient.SqlConnection
        MyConnection = ConnSQL()
        Dim MyDataAdapter As SqlClient.SqlDataAdapter
        Dim MyDataSet As New DataSet()
        MyDataAdapter = New SqlClient.SqlDataAdapter(SQLString, MyConnection)
        ' The builder attached to the adapter generates the insert, update and delete commands
        ' from the select when Update runs; the select must return a key or unique column for this
        ' to work.
        Dim CB As New SqlClient.SqlCommandBuilder(MyDataAdapter)
        Try
            ' The filled DataSet is discarded; the fill only proves the query runs. The returned
            ' adapter keeps the closed connection, which Fill and Update reopen as needed, so
            ' GetDSWithDA and DGSave can reuse it.
            MyDataAdapter.Fill(MyDataSet, TableName)
            MyConnection.Close()
            Return MyDataAdapter
        Catch ex As Exception
            If Not MyConnection Is Nothing Then MyConnection.Close()
            ErrMsg = ex.Message
            Return Nothing
        End Try


    End Function

    ''--------------------------------------------------取得OLE DataAdapter
    Public Function GetDAOle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection, _
    ByVal TableName As String) As OleDb.OleDbDataAdapter

        ErrMsg = ""
        Dim MyDataSet As New DataSet()
        Dim MyDataAdapter As New OleDb.OleDbDataAdapter(SQLString, CN)
        ' Same as GetDA but on the caller's connection; when the fill fails, control falls through
        ' and the caller receives Nothing.
        Dim CB As New OleDb.OleDbCommandBuilder(MyDataAdapter)
        Try
            MyDataAdapter.Fill(MyDataSet, TableName)
            Return MyDataAdapter
        Catch ex As Exception
            ErrMsg = ex.Message
        End Try

    End Function

    ''--------------------------------------------------取得SQL-Server DataSet
    Public Function GetDS(ByVal SQLString As String, ByVal TableName As String) As DataSet

        ErrMsg = ""
        Dim MyConnection As New SqlClient.SqlConnection
        MyConnection = ConnSQL()
        Dim MyDataAdapter As SqlClient.SqlDataAdapter
        Dim MyDataSet As New DataSet()
        MyDataAdapter = New SqlClient.SqlDataAdapter(SQLString, MyConnection)
        Dim CB As New SqlClient.SqlCommandBuilder(MyDataAdapter)
        Try
            ' The open connection is closed after the fill; the returned DataSet holds the rows in
            ' memory.
            MyDataAdapter.Fill(MyDataSet, TableName)
            MyConnection.Close()
            Return MyDataSet

        Catch ex As Exception
            ErrMsg = ex.Message
            If Not MyConnection Is Nothing Then MyConnection.Close()
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------通过传递DataAdapter获取一个新的DataSet 
    Public Function GetDSWithDA(ByVal DA As SqlClient.SqlDataAdapter, ByVal TableName As String) _
    As DataSet

        ErrMsg = ""
        Dim MyDataSet As New DataSet()
        Try
            ' Each call runs the adapter's select again into a fresh DataSet; an adapter from
            ' GetDA reopens its closed connection for this.
            DA.Fill(MyDataSet, TableName)
            Return MyDataSet
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------通过Ole方式取得DataSet
    Public Function GetDSOle(ByVal SQLString As String, ByVal CN As OleDb.OleDbConnection, _
    ByVal TableName As String) As DataSet

        ErrMsg = ""
        Dim MyDataSet As New DataSet()
        Dim MyDataAdapter As OleDb.OleDbDataAdapter
        ' Whether CN is left open or closed follows the state it had before the call, as with
        ' GetDVOle.
        MyDataAdapter = New OleDb.OleDbDataAdapter(SQLString, CN)
        Try
            MyDataAdapter.Fill(MyDataSet, TableName)
            Return MyDataSet
        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''--------------------------------------------------通过Ole方式传递DataAdapter获取一个新的DataSet
    Public Function GetDSOleWithDA(ByVal DA As OleDb.OleDbDataAdapter, ByVal TableName As String) _
    As DataSet

        ErrMsg = ""
        Dim MyDataSet As New DataSet()
        Try
            DA.Fill(MyDataSet, TableName)
            Return MyDataSet
        Catch ex As Exception
            ' On failure, control falls through and the caller receives Nothing.
            ErrMsg = ex.Message
        End Try

    End Function

    ''--------------------------------------------------与表格绑定
    Public Function BindDataGrid(ByVal DataGrid As Object, ByVal DS As DataSet, ByVal TableName As String) As Boolean

        ErrMsg = ""
        Try
            ' DataGrid is typed Object, so DataSource and databind are bound late. Any control
            ' exposing both works; anything else throws and returns False.
            DataGrid.DataSource = DS.Tables(TableName)
            DataGrid.databind()
            BindDataGrid = True
        Catch ex As Exception
            ErrMsg = ex.Message
            BindDataGrid = False
        End Try

    End Function

    ''--------------------------------------------------存储
    Public Function DGSave(ByVal DS As DataSet, ByVal DA As SqlClient.SqlDataAdapter, ByVal TableName As String) As Boolean

        ' DA should be an adapter from GetDA for the same select, so its command builder supplies
        ' the write commands and it reopens its closed connection.
        ErrMsg = ""
        Try
            ' Updates go Modified, then Deleted, then Added, so a new row can reuse a key deleted
            ' in the same save. There is no transaction: if a later group fails, earlier groups
            ' are already written. Each Update works on a copy from GetChanges, so the saved table
            ' accepts its changes only after all three groups succeed.
            If Not DS.GetChanges(DataRowState.Modified) Is Nothing Then DA.Update(DS.GetChanges(DataRowState.Modified), TableName)
            If Not DS.GetChanges(DataRowState.Deleted) Is Nothing Then DA.Update(DS.GetChanges(DataRowState.Deleted), TableName)
            If Not DS.GetChanges(DataRowState.Added) Is Nothing Then DA.Update(DS.GetChanges(DataRowState.Added), TableName)
            ' Only the named table accepts its changes; other tables in DS keep theirs pending.
            DS.Tables(TableName).AcceptChanges()
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''--------------------------------------------------导出DataGrid到Excel
    Public Function ExcelFromDG(ByVal DT As DataTable, ByVal ExcelFile As String, ByVal SheetName As String) As Boolean

        ErrMsg = ""
        Dim xlBook As Excel.Workbook
        ' Starts a new Excel application instance through COM for this export.
        Dim xlApp As New Excel.Application
        Dim xlSheet As New Excel.Worksheet
        Try
            '增加一个工作薄
            xlBook = xlApp.Workbooks.Add()
            '增加工作表
            xlSheet = xlBook.Worksheets.Add()
            ' A name Excel rejects throws here, and the method returns False.
            xlSheet.Name = SheetName

            '写ColumnHead
            Dim CellNum As Integer = 1
            Dim Col As DataColumn
            For Each Col In DT.Columns
                ' Row 1 holds the captions, with cells indexed from 1. Two columns give headers in
                ' A1 and B1.
                xlSheet.Cells(1, CellNum) = Col.Caption
                CellNum = CellNum + 1
            Next
            '将DataTable中的内容写入工作表
            Dim RowNum As Integer = 1
            Dim Row As DataRow
            For Each Row In DT.Rows
                CellNum = 1
                For Each Col In DT.Columns
                    ' Values are looked up by Caption, so each Caption must match its column name,
                    ' which is the default when Caption is unset. Three rows fill rows 2 to 4.
                    xlSheet.Cells(1 + RowNum, CellNum) = Row(Col.Caption).ToString
                    CellNum = CellNum + 1
                Next
                RowNum = RowNum + 1
            Next

            '保存到指定文件
            xlBook.SaveAs(ExcelFile)
            xlBook.Close()
            xlApp.Workbooks.Close()
            ' Closes the workbooks and quits the instance started above once the file is saved.
            xlApp.Quit()
            Return True
        Catch ex As Exception
            ErrMsg = "导出错误。" & ex.Message
            Return False
        End Try

    End Function

End Class
