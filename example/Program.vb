''' <summary>
''' The start: does the host's part. Loads a format and an EDD, runs the handler's checks and
''' prints each value the handler fills in and each error it marks.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- FORMAT.xsd EDD_FOLDER DATABASE FACILITY_ID")
            Return 1
        End If
        Dim efd As New EddFormatDefinition(args(0), New EddPackage(New Connection("Data Source=" & args(2), CInt(args(3)))))
        Dim handler As New MireRix_Handler
        handler.AddDataHandlers(efd)

        ' Each section reads EDD_FOLDER/<Section>.txt: tab-delimited, the first line names the
        ' columns it holds, every other line a row. An empty field, or a column left out, is null.
        For Each table As DataTable In efd.Tables
            Dim fileName As String = Path.Combine(args(1), table.TableName & ".txt")
            If Not File.Exists(fileName) Then Continue For
            Dim lines() As String = File.ReadAllLines(fileName)
            Dim names() As String = lines(0).Split(vbTab)
            For Each line As String In lines.Skip(1)
                Dim fields() As String = line.Split(vbTab)
                Dim values(table.Columns.Count - 1) As Object
                For i As Integer = 0 To names.Length - 1
                    values(table.Columns(names(i)).Ordinal) = If(i < fields.Length AndAlso fields(i).Length > 0, fields(i), DBNull.Value)
                Next
                table.Rows.Add(values)
            Next
        Next

        ' The check pass: every cell is set to its own value, in column order, so that each rule
        ' runs with the whole EDD present; then each value the handler filled in on the row is printed.
        For Each table As DataTable In efd.Tables
            For n As Integer = 0 To table.Rows.Count - 1
                Dim row As DataRow = table.Rows(n)
                Dim before() As Object = row.ItemArray
                For Each column As DataColumn In table.Columns
                    row(column) = row(column)
                Next
                For Each column As DataColumn In table.Columns
                    If Not Object.Equals(before(column.Ordinal), row(column)) Then Console.WriteLine("{0} row {1} {2} = {3}", table.TableName, n + 1, column.ColumnName, row(column))
                Next
            Next
        Next

        Dim count As Integer = 0
        For Each table As DataTable In efd.Tables
            For n As Integer = 0 To table.Rows.Count - 1
                For Each column As DataColumn In table.Rows(n).GetColumnsInError
                    Console.WriteLine("{0} row {1} {2}: {3}", table.TableName, n + 1, column.ColumnName, table.Rows(n).GetColumnError(column))
                    count += 1
                Next
            Next
        Next
        Console.WriteLine("{0} errors", count)
        Return 0
    End Function

End Module
