''' <summary>
''' The rules of each section, run as the host runs them: a changed cell raises ColumnChanged.
''' </summary>
Public Class CheckTests

    ''' <summary>
    ''' Each assignment raises ColumnChanged, even when the cell already holds that value, so adding
    ''' a cell as null still runs its rule. A code lands on the cell the rule names and goes once
    ''' that cell is filled.
    ''' </summary>
    <Fact>
    Public Sub LocationRulesFlagAndClear()
        Dim h As New Harness
        Dim well As DataRow = h.AddRow("Location", "Station_ID", "MW-1", "Station_Type", "Well", "Well_SubType", DBNull.Value)
        h.AssertErrors(well, "Well_SubType", EddErrors.LocWell_SubType_Miss)
        well("Well_SubType") = "Monitoring"
        ' With no codes given, AssertErrors expects no error text, so filling the subtype must
        ' remove LocWell_SubType_Miss.
        h.AssertErrors(well, "Well_SubType")

        ' ERR07: a bottom screen depth needs a top one; ERR08: any depth needs its units.
        Harness.SetCells(well, "Well_Depth", "30", "Well_Bottom_Screen_Depth", "20", "Well_Top_Screen_Depth", DBNull.Value, "Well_Depth_Units", DBNull.Value)
        ' The codes land on the two cells left null, not on the depth cells whose values set off
        ' the rules.
        h.AssertErrors(well, "Well_Top_Screen_Depth", EddErrors.LocWell_Top_Screen_Miss)
        h.AssertErrors(well, "Well_Depth_Units", EddErrors.LocWell_Depth_Units_Miss)
        Harness.SetCells(well, "Well_Top_Screen_Depth", "10", "Well_Depth_Units", "ft")
        h.AssertErrors(well, "Well_Top_Screen_Depth")
        h.AssertErrors(well, "Well_Depth_Units")

        ' A null screen material is expected to be replaced in the cell itself with UNKNOWN.
        well("Well_Screen_Material") = DBNull.Value
        Assert.Equal("UNKNOWN", CStr(well("Well_Screen_Material")))

        ' On a Spring station, any well depth is expected to be marked LocSub_Type_Miss on the
        ' depth cell itself.
        Dim spring As DataRow = h.AddRow("Location", "Station_ID", "SP-1", "Station_Type", "Spring", "Well_Depth", "5")
        h.AssertErrors(spring, "Well_Depth", EddErrors.LocSub_Type_Miss)
        spring("Well_Depth") = DBNull.Value
        h.AssertErrors(spring, "Well_Depth")
    End Sub

    <Fact>
    Public Sub FieldCollectionStationMustExistInTheEddOrTheFacilitysDatabase()
        ' Each database row holds a facility and a location code. The harness connects as facility
        ' 1, so MW-DB is this facility's and MW-OTHER is facility 2's.
        Dim h As New Harness({"dt_location", 1, "MW-DB"}, {"dt_location", 2, "MW-OTHER"})
        h.AddRow("Location", "Station_ID", "MW-EDD")
        Dim row As DataRow = h.AddRow("FieldCollection", "Field_Sample_ID", "F-1", "Station_ID", "MW-EDD")
        ' MW-EDD is not among the database rows given, so it passes through the Location row added
        ' just before.
        h.AssertErrors(row, "Station_ID")
        row("Station_ID") = "MW-DB"
        h.AssertErrors(row, "Station_ID")
        row("Station_ID") = "MW-OTHER"
        h.AssertErrors(row, "Station_ID", EddErrors.LocSta_ID_Exist)
        ' A station added to the Location section later clears the error.
        h.AddRow("Location", "Station_ID", "MW-OTHER")
        ' Assigning the same value again reruns the rule on this row, now with MW-OTHER in the
        ' Location section.
        row("Station_ID") = "MW-OTHER"
        h.AssertErrors(row, "Station_ID")
    End Sub

    <Fact>
    Public Sub FieldCollectionCrestGageAndCharacteristicName()
        Dim h As New Harness({"rt_analyte", "7440-38-2", "Arsenic"})
        Dim row As DataRow = h.AddRow("FieldCollection", "Field_Sample_ID", "F-1", "Analytical_Method_ID", "DEPTH-CREST-IEMB")
        ' Only the method was set, yet the code shows on the crest gage date cell, which was never
        ' assigned.
        h.AssertErrors(row, "CrestGage_Last_Date_Checked", EddErrors.LabRes_Crest_Miss)
        row("CrestGage_Last_Date_Checked") = #5/1/2024#
        h.AssertErrors(row, "CrestGage_Last_Date_Checked")

        ' EddPackage loads rt_ tables from the database, so the rt_analyte row given to the
        ' harness is where the name is found.
        row("Characteristic_ID") = "7440-38-2"
        Assert.Equal("Arsenic", CStr(row("Characteristic_Name")))
    End Sub

    <Fact>
    Public Sub LabCollectionRulesFlagAndClear()
        Dim h As New Harness
        ' A QC-FD sample with no parent gets LabSam_ParentReq. A parent that names no Sample_ID of
        ' the section gets LabSam_ParentId_Chk instead.
        Dim row As DataRow = h.AddRow("LabCollection", "Sample_ID", "S-2", "Sample_Type", "QC-FD", "Parent_Sample_ID", DBNull.Value)
        h.AssertErrors(row, "Parent_Sample_ID", EddErrors.LabSam_ParentReq)
        row("Parent_Sample_ID") = "S-1"
        h.AssertErrors(row, "Parent_Sample_ID", EddErrors.LabSam_ParentId_Chk)
        h.AddRow("LabCollection", "Sample_ID", "S-1")
        row("Parent_Sample_ID") = "S-1"
        h.AssertErrors(row, "Parent_Sample_ID")

        ' ERR23: an autosampler needs its bottle height.
        Harness.SetCells(row, "Sample_Collection_Method", "AUTOSAMPLER", "Bottle_Height", DBNull.Value)
        h.AssertErrors(row, "Bottle_Height", EddErrors.LabSam_CollectMethMis)
        row("Bottle_Height") = "30"
        h.AssertErrors(row, "Bottle_Height")

        ' ERR40 reads location_required from the format's activity types; ERR38 names one type.
        Harness.SetCells(row, "Sample_Type", "N", "Station_ID", DBNull.Value)
        h.AssertErrors(row, "Station_ID", EddErrors.LabSta_ID_Req)
        Harness.SetCells(row, "Sample_Type", "QC-LR", "Station_ID", DBNull.Value)
        h.AssertErrors(row, "Station_ID")
        Harness.SetCells(row, "Sample_Type", "activity_type", "Station_ID", DBNull.Value)
        h.AssertErrors(row, "Station_ID", EddErrors.LabSta_ID_Mis)
    End Sub

    <Fact>
    Public Sub LabResultValueRules()
        Dim h As New Harness
        ' LabRes_Detect_Miss covers both cases: a value with Detect_Flag N, and a missing value on
        ' a detected TARGET result.
        Dim row As DataRow = h.AddRow("LabResult", "Sample_ID", "S-1", "Detect_Flag", "N", "Result_Value", "5")
        h.AssertErrors(row, "Result_Value", EddErrors.LabRes_Detect_Miss)
        Harness.SetCells(row, "Detect_Flag", "Y", "Result_Type_Code", "TARGET", "Result_Value", DBNull.Value)
        h.AssertErrors(row, "Result_Value", EddErrors.LabRes_Detect_Miss)
        row("Result_Value") = "5"
        h.AssertErrors(row, "Result_Value")

        ' ERR36: a choice-list characteristic takes only the values the format lists for it.
        Harness.SetCells(row, "Characteristic_Name", "Water Appearance (Choice List)", "Result_Value", "Purple")
        h.AssertErrors(row, "Result_Value", EddErrors.LabRes_ResVal_Clist)
        row("Result_Value") = "Clear"
        h.AssertErrors(row, "Result_Value")
        ' ERR16: a choice-list characteristic needs no unit, even for a numeric value.
        Harness.SetCells(row, "Result_Value", "5", "Result_Value_Unit", DBNull.Value)
        h.AssertErrors(row, "Result_Value_Unit")

        ' ERR43: a detection limit unit needs a reporting or detection limit.
        row("Detection_Limit_Unit") = "mg/L"
        ' mg/L with neither limit gives the code; a method detection limit of 0.1 alone clears it.
        h.AssertErrors(row, "Detection_Limit_Unit", EddErrors.LabRes_DetectLmtNA)
        row("Method_Detection_Limit") = "0.1"
        h.AssertErrors(row, "Detection_Limit_Unit")
    End Sub

    <Fact>
    Public Sub LabResultSampleRules()
        Dim h As New Harness({"dt_sample", 7, 1, "S-DB", 1})
        h.AddRow("LabCollection", "Sample_ID", "S-1", "Sample_Date", #5/1/2024 10:00:00 AM#)
        Dim row As DataRow = h.AddRow("LabResult", "Sample_ID", "S-1")
        ' S-1 passes as a Sample_ID of the LabCollection section, and S-DB because the database
        ' holds it. S-NONE is in neither.
        h.AssertErrors(row, "Sample_ID")
        row("Sample_ID") = "S-DB"
        h.AssertErrors(row, "Sample_ID")
        row("Sample_ID") = "S-NONE"
        h.AssertErrors(row, "Sample_ID", EddErrors.LabSam_ID_Mis)

        ' ERR25: the analysis cannot precede the sampling, to the hour.
        Harness.SetCells(row, "Sample_ID", "S-1", "Analysis_Date", #5/1/2024 9:00:00 AM#)
        ' 9:00 against a sample taken at 10:00 the same day is flagged. 10:00 itself is accepted,
        ' so equal times pass.
        h.AssertErrors(row, "Analysis_Date", EddErrors.LabRes_AnaDate_Mis)
        row("Analysis_Date") = #5/1/2024 10:00:00 AM#
        h.AssertErrors(row, "Analysis_Date")
    End Sub

    <Fact>
    Public Sub WellWaterLevelComputesTheElevationAndChecksTheUnit()
        Dim h As New Harness
        ' The elevation is expected to be filled as the point elevation less the depth: 105.2 -
        ' 12.7 = 92.5.
        Dim row As DataRow = h.AddRow("WellWaterLevel", "Measurement_Point_Elevation", "105.2", "Water_Depth_From_MP", "12.7", "Water_Level_Elevation", DBNull.Value)
        Assert.Equal("92.5", CStr(row("Water_Level_Elevation")))

        row("Depth_Unit") = DBNull.Value
        ' A null unit is flagged while measurements are present. With all three measurements null,
        ' a given unit is flagged WWL_Water_NA, and no unit clears it.
        h.AssertErrors(row, "Depth_Unit", EddErrors.WWL_Water_UnitMiss)
        Harness.SetCells(row, "Measurement_Point_Elevation", DBNull.Value, "Water_Depth_From_MP", DBNull.Value, "Water_Level_Elevation", DBNull.Value, "Depth_Unit", "ft")
        h.AssertErrors(row, "Depth_Unit", EddErrors.WWL_Water_NA)
        row("Depth_Unit") = DBNull.Value
        h.AssertErrors(row, "Depth_Unit")
    End Sub

    <Fact>
    Public Sub CommentRowIsNotChecked()
        Dim h As New Harness
        ' The leading # in Field_Sample_ID, set first, keeps the row from being checked, so the
        ' unknown station marks nothing.
        Dim row As DataRow = h.AddRow("FieldCollection", "Field_Sample_ID", "# field notes", "Station_ID", "NOWHERE")
        Assert.False(row.HasErrors)
    End Sub

    <Fact>
    Public Sub ErrorMessageMapsCodesAndFallsBackToTheBaseText()
        Dim handler As New MireRix_Handler
        ' A code with its own text gets that text. LabSta_ID_Req has none, so it falls back to the
        ' base class's text, the code's name.
        Assert.Equal("Result_Value is required.", handler.ErrorMessage(EddErrors.LabRes_Result_Miss))
        Assert.Equal("LabSta_ID_Req", handler.ErrorMessage(EddErrors.LabSta_ID_Req))
    End Sub

End Class
