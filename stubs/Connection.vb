' Stand-in for the host's data library: the connection to the host's database, here a SQLite file
' opened through Microsoft.Data.Sqlite. Only the members the handler calls.

Namespace EarthSoft.Common.Data

    ''' <summary>
    ''' A connection to the database, for one facility.
    ''' </summary>
    Public Class Connection

        ''' <summary>
        ''' The id sequences besides the general one, each kept as a row of id_sequence.
        ''' </summary>
        Public Enum Ids
            COC_Seq
        End Enum

        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String, facilityId As Integer)
            _connectionString = connectionString
            Me.FacilityId = facilityId
        End Sub

        Public ReadOnly Property FacilityId As Integer

        Public Function ExecuteScalar(sql As String) As Object
            Using cn As SqliteConnection = Open(), cmd As New SqliteCommand(sql, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Loads the query's rows into the table tableName of ds; the table, and any column it
        ''' lacks, is made from the query.
        ''' </summary>
        Public Sub Fill(ds As DataSet, tableName As String, sql As SafeSqlString)
            Using cn As SqliteConnection = Open(), cmd As New SqliteCommand(sql.Sql, cn), reader As SqliteDataReader = cmd.ExecuteReader()
                Dim table As DataTable = If(ds.Tables(tableName), ds.Tables.Add(tableName))
                For i As Integer = 0 To reader.FieldCount - 1
                    If Not table.Columns.Contains(reader.GetName(i)) Then table.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
                Next
                While reader.Read()
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    table.Rows.Add(row)
                End While
            End Using
        End Sub

        ''' <summary>
        ''' The next number of the general id sequence.
        ''' </summary>
        Public Function NewId() As Integer
            Return NextId("id")
        End Function

        Public Function NewId(sequence As Ids) As Integer
            Return NextId(sequence.ToString)
        End Function

        ''' <summary>
        ''' Counts the sequence up in the database, so an id never repeats, across runs too.
        ''' </summary>
        Private Function NextId(name As String) As Integer
            Using cn As SqliteConnection = Open(), cmd As New SqliteCommand("insert into id_sequence (name, last_id) values ($name, 1) on conflict (name) do update set last_id = last_id + 1 returning last_id", cn)
                cmd.Parameters.AddWithValue("$name", name)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

        Private Function Open() As SqliteConnection
            Dim cn As New SqliteConnection(_connectionString)
            cn.Open()
            Return cn
        End Function

    End Class

    ''' <summary>
    ''' SQL text the caller has built safe to run.
    ''' </summary>
    Public Class SafeSqlString

        Public ReadOnly Property Sql As String

        Public Sub New(sql As String)
            Me.Sql = sql
        End Sub

    End Class

End Namespace
