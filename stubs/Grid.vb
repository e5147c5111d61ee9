' Stand-in for the host's data grid and for the host's side of AfterCellUpdate: only the members
' the handler touches, late-bound, in Grid_AfterCellUpdate.
Namespace EarthSoft.EDP

    ''' <summary>
    ''' The event the grid raises after a cell is edited.
    ''' </summary>
    Public Class GridCellEventArgs

        Public ReadOnly Property Cell As GridCell

        Public Sub New(cell As GridCell)
            Me.Cell = cell
        End Sub

    End Class

    ''' <summary>
    ''' A grid row bound to a section row, with a cell for each column, by column key.
    ''' </summary>
    Public Class GridRow

        Public ReadOnly Property ListObject As DataRowView

        Public ReadOnly Property Cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(view As DataRowView)
            ListObject = view
            For Each column As DataColumn In view.Row.Table.Columns
                Cells.Add(column.ColumnName, New GridCell(Me, New GridColumn(column.ColumnName)))
            Next
        End Sub

    End Class

    Public Class GridCell

        Public ReadOnly Property Row As GridRow

        Public ReadOnly Property Column As GridColumn

        Public Sub New(row As GridRow, column As GridColumn)
            Me.Row = row
            Me.Column = column
        End Sub

    End Class

    Public Class GridColumn

        Public ReadOnly Property Key As String

        Public Sub New(key As String)
            Me.Key = key
        End Sub

    End Class

    ''' <summary>
    ''' The host's side: re-runs the checks of a cell by setting its value again, so that the
    ''' section's ColumnChanged fires.
    ''' </summary>
    Public Class GridHost

        Public Sub AfterCellUpdate(sender As Object, cell As GridCell)
            Dim row As DataRow = cell.Row.ListObject.Row
            row(cell.Column.Key) = row(cell.Column.Key)
        End Sub

    End Class

End Namespace
