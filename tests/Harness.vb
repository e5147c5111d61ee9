''' <summary>
''' Attaches the handler to the shipped format on a fresh stand-in database, as the host does.
''' </summary>
Public Class Harness

    Public ReadOnly Handler As New MireRix_Handler
    Public ReadOnly Connection As Connection
    Public ReadOnly Efd As EddFormatDefinition
    Private ReadOnly _connectionString As String = "Data Source=" & Path.GetTempFileName()

    ''' <summary>
    ''' Each row is a table name, then the values of its columns in order.
    ''' </summary>
    Public Sub New(ParamArray rows()() As Object)
        Execute(File.ReadAllText("database.sql"))
        For Each row As Object() In rows
            Execute(String.Format("insert into {0} values ({1})", row(0), String.Join(", ", Enumerable.Range(1, row.Length - 1).Select(Function(i) "$" & i))), row)
        Next
        Connection = New Connection(_connectionString, 1)
        Efd = New EddFormatDefinition("MireRix.xsd", New EddPackage(Connection))
        Handler.AddDataHandlers(Efd)
    End Sub

    Private Sub Execute(sql As String, Optional row As Object() = Nothing)
        Using cn As New SqliteConnection(_connectionString), cmd As SqliteCommand = cn.CreateCommand
            cn.Open()
            cmd.CommandText = sql
            For i As Integer = 1 To If(row?.Length, 1) - 1
                cmd.Parameters.AddWithValue("$" & i, row(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds a row to the section, then sets the named cells in turn: name, value, name, value...
    ''' </summary>
    Public Function AddRow(section As String, ParamArray cells() As Object) As DataRow
        Dim row As DataRow = Efd.Tables(section).Rows.Add()
        SetCells(row, cells)
        Return row
    End Function

    Public Shared Sub SetCells(row As DataRow, ParamArray cells() As Object)
        For i As Integer = 0 To cells.Length - 1 Step 2
            row(cells(i)) = cells(i + 1)
        Next
    End Sub

    ''' <summary>
    ''' A row of a table made as a function expects it, one column a cell: name, value...
    ''' </summary>
    Public Shared Function MadeRow(tableName As String, ParamArray cells() As Object) As DataRow
        Dim table As New DataTable(tableName)
        For i As Integer = 0 To cells.Length - 1 Step 2
            table.Columns.Add(cells(i), If(cells(i + 1) Is DBNull.Value, GetType(String), cells(i + 1).GetType))
        Next
        Dim row As DataRow = table.Rows.Add()
        SetCells(row, cells)
        Return row
    End Function

    ''' <summary>
    ''' Asserts that the cell shows the handler's text of exactly these codes; none, no error.
    ''' </summary>
    Public Sub AssertErrors(row As DataRow, column As String, ParamArray codes() As EddErrors)
        Assert.Equal(String.Join(" ", codes.Select(AddressOf Handler.ErrorMessage)), row.GetColumnError(column))
    End Sub

End Class
