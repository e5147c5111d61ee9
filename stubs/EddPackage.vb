' Stand-in for the host's data package, filled from the stand-in database.

Namespace EarthSoft.EDP

    ''' <summary>
    ''' One table per table of the database, its columns typed from the declared SQL types. The
    ''' rt_ tables hold the database's rows; the other tables start empty, to receive what a load
    ''' creates.
    ''' </summary>
    Public Class EddPackage
        Inherits DataSet

        Public ReadOnly Property Connection As Connection

        Public Sub New(connection As Connection)
            Me.Connection = connection
            Dim schema As New DataSet
            connection.Fill(schema, "columns", New SafeSqlString("select m.name as table_name, p.name as column_name, lower(p.type) as column_type from sqlite_master m join pragma_table_info(m.name) p where m.type = 'table' order by m.name, p.cid"))
            For Each col As DataRow In schema.Tables("columns").Rows
                Dim tableName As String = col("table_name")
                If Not Tables.Contains(tableName) Then Tables.Add(tableName)
                Tables(tableName).Columns.Add(col("column_name"), ColumnType(col("column_type")))
            Next
            For Each table As DataTable In Tables
                If table.TableName.StartsWith("rt_") Then connection.Fill(Me, table.TableName, New SafeSqlString("select * from " & table.TableName))
            Next
        End Sub

        Private Shared Function ColumnType(sqlType As String) As Type
            If sqlType.Contains("int") Then Return GetType(Integer)
            If sqlType.Contains("date") Then Return GetType(Date)
            Return GetType(String)
        End Function

    End Class

End Namespace
