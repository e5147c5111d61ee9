''' <summary>
''' The functions the host calls while it imports a checked EDD, each with the EDD row and the
''' package row it is filling.
''' </summary>
Public Class ImportTests

    <Fact>
    Public Sub SampleIdComesFromThePackageTheDatabaseOrANewId()
        ' The second value of each dt_sample row is its facility. S-OTHER lies in facility 2,
        ' outside the harness's facility 1.
        Dim h As New Harness({"dt_sample", 7, 1, "S-DB", 1}, {"dt_sample", 8, 2, "S-OTHER", 1})
        Dim samples As DataTable = h.Efd.Package.Tables("dt_sample")
        samples.Rows.Add(11, 1, "S-PKG", 1)
        Dim target As DataRow = samples.NewRow
        ' S-PKG is only in the package table, so it is found there. S-DB, from the database, gives
        ' 7 whether its key is LabResult's Sample_ID or FieldCollection's Field_Sample_ID.
        Assert.Equal(11, h.Handler.GetCreateSampleID(h.AddRow("LabCollection", "Sample_ID", "S-PKG"), target))
        Assert.Equal(7, h.Handler.GetCreateSampleID(h.AddRow("LabResult", "Sample_ID", "S-DB"), target))
        Assert.Equal(7, h.Handler.GetCreateSampleID(h.AddRow("FieldCollection", "Field_Sample_ID", "S-DB"), target))
        ' -1: no sample of this facility has the code, though the database holds it for another
        ' facility.
        Assert.Equal(-1, h.Handler.GetSampleIDFacility(h.AddRow("LabCollection", "Sample_ID", "S-OTHER"), target))
        ' Unknown codes each get a new positive id, and the two calls return different ones.
        Dim first As Integer = h.Handler.GetCreateSampleID(h.AddRow("LabCollection", "Sample_ID", "S-NEW1"), target)
        Dim second As Integer = h.Handler.GetCreateSampleID(h.AddRow("LabCollection", "Sample_ID", "S-NEW2"), target)
        Assert.True(first > 0)
        Assert.NotEqual(first, second)
    End Sub

    <Fact>
    Public Sub TestIdMatchesSampleMethodDateToTheSecondAndFraction()
        Dim h As New Harness({"dt_sample", 7, 1, "S-DB", 1})
        Dim tests As DataTable = h.Efd.Package.Tables("dt_test")
        tests.Rows.Add(21, 7, "SW6010", #5/2/2024 8:30:00 AM#, "T")
        tests.Rows.Add(22, 7, "FIELD-PH", #5/1/2024 10:00:00 AM#, "NA")
        Dim target As DataRow = tests.NewRow
        ' The analysis time is 400 ms past the stored 8:30:00, yet test 21 matches: dates are
        ' compared to the second.
        Dim result As DataRow = h.AddRow("LabResult", "Sample_ID", "S-DB", "Analytical_Method_ID", "SW6010", "Analysis_Date", New Date(2024, 5, 2, 8, 30, 0, 400), "Sample_Fraction", "T")
        Assert.Equal(21, h.Handler.GetTestID(result, target))
        result("Sample_Fraction") = "D"
        ' With fraction D no stored test matches, so -1 comes back.
        Assert.Equal(-1, h.Handler.GetTestID(result, target))
        ' The field row sets no fraction and uses Sample_Date. It is expected to match test 22,
        ' which is stored with fraction NA.
        Dim field As DataRow = h.AddRow("FieldCollection", "Field_Sample_ID", "S-DB", "Analytical_Method_ID", "FIELD-PH", "Sample_Date", #5/1/2024 10:00:00 AM#)
        Assert.Equal(22, h.Handler.GetTestID(field, target))
    End Sub

    <Fact>
    Public Sub ChainOfCustodyIdDependsOnTheTable()
        Dim h As New Harness({"dt_chain_of_custody", 41, 1, "COC-DB"})
        h.Efd.Package.Tables("dt_chain_of_custody").Rows.Add(31, 1, "COC-PKG")
        ' COC_Analysis_v1 reads only the package: 31 is found and COC-DB is not. COC_Other_v1
        ' reads the database: 41 is found, and an unknown code gives -1.
        Assert.Equal(31, h.Handler.GetCOCId(Harness.MadeRow("COC_Analysis_v1", "chain_of_custody", "COC-PKG")))
        Assert.Equal(-1, h.Handler.GetCOCId(Harness.MadeRow("COC_Analysis_v1", "chain_of_custody", "COC-DB")))
        Assert.Equal(41, h.Handler.GetCOCId(Harness.MadeRow("COC_Other_v1", "chain_of_custody", "COC-DB")))
        Assert.Equal(-1, h.Handler.GetCOCId(Harness.MadeRow("COC_Other_v1", "chain_of_custody", "COC-NEW")))
        ' The general sequence is advanced first, yet COC_v1 gets 1 and then 2, so its ids do not
        ' come from the general sequence.
        h.Connection.NewId()
        Assert.Equal(1, h.Handler.GetCOCId(Harness.MadeRow("COC_v1", "chain_of_custody", "COC-NEW")))
        Assert.Equal(2, h.Handler.GetCOCId(Harness.MadeRow("COC_v1", "chain_of_custody", "COC-NEW2")))
    End Sub

    <Fact>
    Public Sub ValuesAtImport()
        Dim h As New Harness
        Dim target As DataRow = h.Efd.Package.Tables("dt_sample").NewRow
        ' 14:05:59.900 becomes 14:05, so seconds are dropped rather than rounded; rounding 59.9 s
        ' would give 14:06.
        Assert.Equal(#5/1/2024 2:05:00 PM#, h.Handler.GetFileDate(Harness.MadeRow("EDD", "file_date", New Date(2024, 5, 1, 14, 5, 59, 900))))
        Assert.Equal(DBNull.Value, h.Handler.GetFileDate(Harness.MadeRow("EDD", "file_date", DBNull.Value)))

        Dim result As DataRow = h.AddRow("LabResult", "Result_Value", "1.5E-3")
        ' The exponent form parses to 0.0015, and CheckIsNumeric hands back the text unchanged. A
        ' value with < gives DBNull and Nothing.
        Assert.Equal(0.0015, h.Handler.GetResultNumeric(result, target))
        Assert.Equal("1.5E-3", CStr(h.Handler.CheckIsNumeric(result)))
        result("Result_Value") = "<0.5"
        Assert.Equal(DBNull.Value, h.Handler.GetResultNumeric(result, target))
        Assert.Null(h.Handler.CheckIsNumeric(result))

        Dim location As DataRow = h.AddRow("Location", "Well_Top_Screen_Depth", "10")
        ' Screen while a top screen depth is present; the empty text once it is null.
        Assert.Equal("Screen", h.Handler.SetSegmentType(location, target))
        location("Well_Top_Screen_Depth") = DBNull.Value
        Assert.Equal("", h.Handler.SetSegmentType(location, target))
    End Sub

    <Fact>
    Public Sub ConditionsAtImport()
        Dim h As New Harness
        Dim target As DataRow = h.Efd.Package.Tables("dt_sample").NewRow
        Dim location As DataRow = h.AddRow("Location", "Well_SubType", "Monitoring")
        Assert.True(h.Handler.HasValue(location, target, "Well_SubType"))
        Assert.True(h.Handler.HasWellType(location))
        ' The screen material cell was never assigned, so it did not receive the UNKNOWN that
        ' assigning null gives, and it counts as absent.
        Assert.False(h.Handler.HasScreenMaterial(location))
        Dim collection As DataRow = h.AddRow("LabCollection", "Well_Purge_Volume", "3")
        Assert.True(h.Handler.HasWellPurgeVolume(collection))
        Assert.False(h.Handler.HasValue(collection, target, "Sample_Type"))

        Dim result As DataRow = h.AddRow("LabResult", "Lab_Batch_ID", "")
        ' This batch id counts for HasLabBatchID but not for AssignTestBatch, which is true here
        ' only for B-1.
        Assert.True(h.Handler.HasLabBatchID(result))
        Assert.False(h.Handler.AssignTestBatch(result))
        result("Lab_Batch_ID") = DBNull.Value
        Assert.False(h.Handler.AssignTestBatch(result))
        result("Lab_Batch_ID") = "B-1"
        Assert.True(h.Handler.AssignTestBatch(result))

        Dim coordinate As DataRow = Harness.MadeRow("Coordinate", "coord_identifier", "C-1", "coord_type_code", "GPS", "x_coord", "4.5", "rank", DBNull.Value)
        ' MadeRow types each column from its value. The further columns the function expects are
        ' added here, all null.
        For Each name As String In "observation_date y_coord surf_elev elev_unit source_scale subcontractor_name_code horz_accuracy_value horz_accuracy_unit horz_datum_code horz_collect_method_code elev_accuracy_value elev_accuracy_unit elev_datum_code elev_collect_method_code verification_code reference_point geometric_type_code".Split(" "c)
            coordinate.Table.Columns.Add(name)
        Next
        Assert.True(h.Handler.Populate_dt_coordinate(coordinate))
        coordinate("coord_type_code") = DBNull.Value
        ' A null coord_type_code makes it false.
        Assert.False(h.Handler.Populate_dt_coordinate(coordinate))
    End Sub

    <Fact>
    Public Sub ReferenceRowsAtImport()
        Dim h As New Harness
        Dim target As DataRow = h.Efd.Package.Tables("dt_sample").Rows.Add(5, 1, "S-1", 9)
        ' The CAS number is returned, and a rt_analyte_detail row is expected with it in its first
        ' column and R in its fifth.
        Assert.Equal("7440-38-2", h.Handler.Populate_lnapl_analyte_detail(Harness.MadeRow("Well", "lnapl_cas_rn", "7440-38-2"), target))
        Dim detail As DataRow = h.Efd.Package.Tables("rt_analyte_detail").Rows(0)
        Assert.Equal("7440-38-2", CStr(detail(0)))
        Assert.Equal("R", CStr(detail(4)))

        Dim matrixClasses As DataTable = h.Efd.Package.Tables("rt_matrix_class")
        Assert.Equal("FIELD", h.Handler.MatrixClass_FIELD(Nothing, target))
        Assert.Equal("FIELD", h.Handler.MatrixClass_FIELD(Nothing, target))
        ' Two calls leave one FIELD row, so the second reuses the first. Its ebatch, 9, is the
        ' fourth value of the target sample row.
        Assert.Equal(1, matrixClasses.Rows.Count)
        Assert.Equal(9, CInt(matrixClasses.Rows(0)("ebatch")))
    End Sub

End Class
