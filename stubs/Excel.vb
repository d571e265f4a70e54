' Stand-in for Excel's COM automation (Microsoft.Office.Interop.Excel), which needs Excel on Windows.
' It holds only what clsConn uses. SaveAs writes the book through Microsoft.Data.Sqlite as a SQLite
' file with one table a sheet, named "<sheet name>$", whose columns are named by the sheet's row 1, as
' Jet reads a sheet with a header row; the OLE DB stand-in opens that file.

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Workbooks As New Workbooks

        ''' <summary>
        ''' Quit does nothing here; in Excel it closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)

        ''' <summary>
        ''' A new book holds no sheets here, while a new Excel workbook always has at least one
        ''' worksheet.
        ''' </summary>
        Public Overloads Function Add() As Workbook
            Dim Book As New Workbook
            MyBase.Add(Book)
            Return Book
        End Function

        Public Sub Close()
            Clear()
        End Sub
    End Class

    Public Class Sheets
        Inherits List(Of Worksheet)

        Public Overloads Function Add() As Worksheet
            Dim Sheet As New Worksheet With {.Name = "Sheet" & (Count + 1)}
            MyBase.Add(Sheet)
            Return Sheet
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Worksheets As New Sheets

        Public Sub SaveAs(Filename As String)
            IO.File.Delete(Filename)
            Using Conn As New SqliteConnection("Data Source=" & Filename & ";Pooling=False")
                Conn.Open()
                For Each Sheet In Worksheets
                    Dim LastRow = Sheet.Values.Keys.Select(Function(Cell) Cell.Item1).DefaultIfEmpty(1).Max()
                    Dim LastColumn = Sheet.Values.Keys.Select(Function(Cell) Cell.Item2).DefaultIfEmpty(0).Max()
                    If LastColumn = 0 Then Continue For
                    Dim Columns = Enumerable.Range(1, LastColumn).Select(Function(Col) Quote(Sheet.Cells(1, Col)))
                    Dim Slots = Enumerable.Range(1, LastColumn).Select(Function(Col) "@c" & Col)
                    Dim Command = Conn.CreateCommand()
                    Command.CommandText = "CREATE TABLE " & Quote(Sheet.Name & "$") & " (" & String.Join(", ", Columns) & ")"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "INSERT INTO " & Quote(Sheet.Name & "$") & " VALUES (" & String.Join(", ", Slots) & ")"
                    For RowNum = 2 To LastRow
                        Command.Parameters.Clear()
                        For Col = 1 To LastColumn
                            Command.Parameters.AddWithValue("@c" & Col, If(Sheet.Cells(RowNum, Col), DBNull.Value))
                        Next
                        Command.ExecuteNonQuery()
                    Next
                Next
            End Using
        End Sub

        Private Shared Function Quote(Name As String) As String
            Return """" & Name.Replace("""", """""") & """"
        End Function

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Public Name As String
        Friend ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)

        ''' <summary>
        ''' Cells gives and takes the stored value itself here, where Excel gives a Range object.
        ''' </summary>
        Public Property Cells(Row As Integer, Column As Integer) As Object
            Get
                Return If(Values.ContainsKey((Row, Column)), Values((Row, Column)), Nothing)
            End Get
            Set(value As Object)
                Values((Row, Column)) = value
            End Set
        End Property
    End Class

End Namespace
