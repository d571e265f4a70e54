' Stand-in for the Jet OLE DB provider (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0), which exists only
' on Windows. It holds only what clsConn and its callers use and hands the work on to
' Microsoft.Data.Sqlite: the Data Source of the connection string is opened as a SQLite database file,
' whatever the Provider and Extended Properties say; the Jet database password is not used.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits SqliteConnection

        Public Overrides Property ConnectionString As String
            Get
                Return MyBase.ConnectionString
            End Get
            Set(value As String)
                Dim Parts As New DbConnectionStringBuilder With {.ConnectionString = value}
                Dim Source As Object = Nothing
                Parts.TryGetValue("Data Source", Source)
                MyBase.ConnectionString = New SqliteConnectionStringBuilder With {
                    .DataSource = Trim(Source), .Mode = SqliteOpenMode.ReadWrite, .Pooling = False}.ToString()
            End Set
        End Property
    End Class

    Public Class OleDbCommand
        Inherits SqliteCommand

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(MyBase.ExecuteReader())
        End Function

        ' A reader stays open after its command is disposed, as with Jet; the statements go with it.
        Protected Overrides Sub Dispose(Disposing As Boolean)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Rows As SqliteDataReader

        Friend Sub New(Rows As SqliteDataReader)
            Me.Rows = Rows
        End Sub

        Public Function Read() As Boolean
            Return Rows.Read()
        End Function

        Default Public ReadOnly Property Item(Index As Integer) As Object
            Get
                Return Rows(Index)
            End Get
        End Property

        Public Sub Close()
            Rows.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(SelectCommandText As String, SelectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand With {.CommandText = SelectCommandText, .Connection = SelectConnection}
        End Sub

        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    ''' <summary>Gives its adapter the INSERT, UPDATE and DELETE commands, built from the select's key and base-table schema.</summary>
    Public Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(Adapter As OleDbDataAdapter)
            DataAdapter = Adapter
        End Sub

        Protected Overrides Sub SetRowUpdatingHandler(Adapter As DbDataAdapter)
            AddHandler CType(Adapter, OleDbDataAdapter).RowUpdating, Sub(Sender, Args) RowUpdatingHandler(Args)
        End Sub

        ' The builder leaves Size 0, which Microsoft.Data.Sqlite takes as a limit that empties text; -1 is none.
        Protected Overrides Sub ApplyParameterInfo(Parameter As DbParameter, Row As DataRow, Type As StatementType, WhereClause As Boolean)
            Parameter.Size = -1
        End Sub

        Protected Overrides Function GetParameterName(Ordinal As Integer) As String
            Return "@p" & Ordinal
        End Function

        Protected Overrides Function GetParameterName(Name As String) As String
            Return "@" & Name
        End Function

        Protected Overrides Function GetParameterPlaceholder(Ordinal As Integer) As String
            Return GetParameterName(Ordinal)
        End Function
    End Class

End Namespace
