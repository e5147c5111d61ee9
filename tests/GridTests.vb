''' <summary>
''' Checks that Grid_AfterCellUpdate reruns checks beyond the edited cell: the unit cell starts
''' clean, and after a reported edit of Result_Value it shows LabRes_ResvalUnid_Miss.
''' </summary>
Public Class GridTests

    <Fact>
    Public Sub GridEditOfResultValueRechecksTheUnitCell()
        Dim h As New Harness
        Dim row As DataRow = h.AddRow("LabResult", "Sample_ID", "S-1", "Result_Value", "5")
        h.AssertErrors(row, "Result_Value_Unit")
        Dim grid As New GridRow(h.Efd.Tables("LabResult").DefaultView(0))
        h.Handler.Grid_AfterCellUpdate(Nothing, New GridCellEventArgs(grid.Cells("Result_Value")), New GridHost)
        h.AssertErrors(row, "Result_Value_Unit", EddErrors.LabRes_ResvalUnid_Miss)
    End Sub

End Class
