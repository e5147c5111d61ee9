''' <summary>
''' The alternate key of a test: GetTestID compares it with the previous call's key.
''' </summary>
Public Structure TestAlternateKey
    Dim sample_id As Integer
    Dim analytic_method As String
    Dim analysis_date As Date
    Dim fraction As String
End Structure
