''' <summary>
''' Checks that attaching the handler makes plain cell assignments run the Location rules: a Spring
''' station given a well subtype shows the rule's text on Well_SubType.
''' </summary>
Public Class AttachTests

    <Fact>
    Public Sub AttachedHandlerMarksABrokenLocationRule()
        Dim h As New Harness
        Dim row As DataRow = h.AddRow("Location", "Station_ID", "SP-1", "Station_Type", "Spring", "Well_SubType", "Monitoring")
        Assert.Equal("Must be null if Station_Type is not 'Well'", row.GetColumnError("Well_SubType"))
    End Sub

End Class
