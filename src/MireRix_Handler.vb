' Adds validation and value derivation to a five-table electronic data deliverable: Location,
' FieldCollection, LabCollection, LabResult and WellWaterLevel. AddDataHandlers must run first,
' because it captures the tables and connection, attaches a ColumnChanged handler to each table
' and loads two lookup tables from the schema's enumeration includes. Each handler skips comment
' rows and, based on the changed column's ordinal, runs ERRnn rules. Each rule sets or clears one
' EddErrors flag on one cell through AddError and RemoveError. Grid_AfterCellUpdate passes related
' cells back to the editor so that paired rules are re-run. The remaining public functions supply
' keys and derived values when EDD rows are mapped to target tables. Option Compare Text makes the
' = operator and Select Case compare strings case-insensitively, but Equals, Contains and EndsWith
' calls are not affected.
Option Compare Text

Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Schema

''' <Summary>
''' Custom handler for the Mining EDD format.
''' </Summary>
Public Class MireRix_Handler
    Inherits EddCustomHandler
    ''' <summary>
    ''' Format definition captured in AddDataHandlers; PopulateChemicalName, GetSampleIDFacility,
    ''' GetCOCId and the populate helpers read package tables and the connection through it.
    ''' </summary>
    Private _efd As EddFormatDefinition
    ''' <summary>
    ''' Package connection. ERR10 and ERR24 use it for facility-scoped count queries against the
    ''' database when a key is not found in the EDD itself.
    ''' </summary>
    Dim Connection As Connection = Nothing
    ''' <summary>
    ''' Each *_v1 field holds the EDD table of that name; the column ordinals in the structures
    ''' below must match these tables' column order.
    ''' </summary>
    Dim Location_v1 As DataTable
    Dim FieldCollection_v1 As DataTable
    Dim LabCollection_v1 As DataTable
    Dim LabResult_v1 As DataTable
    Dim WellWaterLevel_v1 As DataTable
    Dim sampleRow As DataRow

    Dim Smp_TrsQc As EddRelation

    ''' <summary>
    ''' Station existence cache for ERR10, keyed by Station_ID text: True means the station was
    ''' found, False means both the Location section and the database lacked it at the last check.
    ''' </summary>
    Dim _dbStationIDs As New Dictionary(Of String, Boolean)
    Dim _dbSampleIDs As New Dictionary(Of String, Boolean)
    Dim _sampleCache As New Dictionary(Of String, Integer)
    Dim resultChecker As Checks.Result

    ''' <summary>
    ''' Set by GetSampleIDFacility to the facility id followed by the sample code when no sample is
    ''' found, and reset to empty by GetCreateSampleID once a new id is issued.
    ''' </summary>
    Dim tempFac As String = String.Empty
    ''' <summary>
    ''' Choice-list lookup built in AddDataHandlers from the result_value_code enumeration: one row
    ''' per allowed result_code, with the characteristic_name it belongs to. ERR36 validates against
    ''' it.
    ''' </summary>
    Dim dtResultValue As New Data.DataTable("ResultValue")

    ''' <summary>
    ''' Activity type lookup built from the activity_type_code enumeration; each row holds the code
    ''' and its Y/N flags for sample method, location and method requirements, read by ERR40.
    ''' </summary>
    Dim dtActivityType As New Data.DataTable("ActivityType")
    ''' <summary>
    ''' Chain-of-custody ids keyed by chain_of_custody text; GetCOCId returns a cached entry before
    ''' querying the database.
    ''' </summary>
    Dim cocIds As New Dictionary(Of String, Integer)

#Region "Column ordinals"

    ''' <summary>
    ''' Zero-based column positions in FieldCollection. The Check handlers switch on
    ''' e.Column.Ordinal against these constants, so inserting or reordering a column in the table
    ''' definition shifts every later constant and sends changes to the wrong rule.
    ''' </summary>
    Private Structure FieldCollection
        Const Field_Sample_ID As Integer = 0
        Const Station_ID As Integer = 1
        Const Sample_Date As Integer = 2
        Const Personnel As Integer = 3
        Const Matrix As Integer = 4
        Const Start_Depth As Integer = 5
        Const End_Depth As Integer = 6
        Const Depth_Units As Integer = 7
        Const Composite_YN As Integer = 8
        Const Composite_Description As Integer = 9
        Const Sampling_Comments As Integer = 10
        Const Characteristic_ID As Integer = 11
        Const Characteristic_Name As Integer = 12
        Const Result_Value As Integer = 13
        Const Result_Value_Unit As Integer = 14
        Const Analytical_Method_ID As Integer = 15
        Const Reportable_Result As Integer = 16
        Const Result_Comment As Integer = 17
        Const CrestGage_Last_Date_Checked As Integer = 18
    End Structure

    ''' <summary>
    ''' Zero-based column positions in LabCollection used by CheckLabCollection_v1; they have to
    ''' stay aligned with that table's column order.
    ''' </summary>
    Private Structure LabCollection
        Const Sample_ID As Integer = 0
        Const Sample_Type As Integer = 1
        Const Medium As Integer = 2
        Const Matrix As Integer = 3
        Const Sample_Source As Integer = 4
        Const Parent_Sample_ID As Integer = 5
        Const Sample_Date As Integer = 6
        Const Station_ID As Integer = 7
        Const Sample_Start_Depth As Integer = 8
        Const Sample_End_Depth As Integer = 9
        Const Sample_Depth_Units As Integer = 10
        Const Sampler As Integer = 11
        Const Sample_Collection_Method As Integer = 12
        Const Composite_YN As Integer = 13
        Const Composite_Description As Integer = 14
        Const Well_Purge_Volume As Integer = 15
        Const Well_Purge_Volume_Unit As Integer = 16
        Const Sampling_Comments As Integer = 17
        Const Bottle_Height As Integer = 18
        Const Autosampler_Last_Date_Checked As Integer = 19
    End Structure


    ''' <summary>
    ''' Zero-based column positions in LabResult used by CheckLabResult_v1; the qc_* positions are
    ''' declared but no handler case uses them.
    ''' </summary>
    Private Structure LabResult
        Const Sample_ID As Integer = 0
        Const Analytical_Method_ID As Integer = 1
        Const Analysis_Date As Integer = 2
        Const Sample_Fraction As Integer = 3
        Const Test_Type As Integer = 4
        Const Lab_Matrix As Integer = 5
        Const Basis As Integer = 6
        Const Dilution_Factor As Integer = 7
        Const Prep_Method As Integer = 8
        Const Prep_Date As Integer = 9
        Const Leachate_Method As Integer = 10
        Const Leachate_Date As Integer = 11
        Const Lab_Name As Integer = 12
        Const Lab_Sample_ID As Integer = 13
        Const Percent_Moisture As Integer = 14
        Const Result_Comment As Integer = 15
        Const Preservative As Integer = 16
        Const Preservation_Date As Integer = 17
        Const Characteristic_ID As Integer = 18
        Const Characteristic_Name As Integer = 19
        Const Method_Speciation As Integer = 20
        Const Result_Value As Integer = 21
        Const Result_Value_Unit As Integer = 22
        Const Detect_Flag As Integer = 23
        Const Reportable_Result As Integer = 24
        Const Lab_Qualifiers As Integer = 25
        Const Interpreted_Qualifiers As Integer = 26
        Const Method_Detection_Limit As Integer = 27
        Const Lower_Reporting_Limit As Integer = 28
        Const Quantitation_Limit As Integer = 29
        Const Detection_Limit_Unit As Integer = 30
        Const Lab_Batch_ID As Integer = 31
        Const Batch_Type As Integer = 32
        Const Result_Type_Code As Integer = 33
        Const qc_original_conc As Integer = 34
        Const qc_spike_added As Integer = 35
        Const qc_spike_measured As Integer = 36
        Const qc_spike_recovery As Integer = 37
        Const qc_dup_original_conc As Integer = 38
        Const qc_dup_spike_added As Integer = 39
        Const qc_dup_spike_measured As Integer = 40
        Const qc_dup_spike_recovery As Integer = 41
        Const qc_rpd As Integer = 42
        Const qc_spike_lcl As Integer = 43
        Const qc_spike_ucl As Integer = 44
        Const qc_rpd_cl As Integer = 45
        Const qc_spike_status As Integer = 46
        Const qc_dup_spike_status As Integer = 47
        Const qc_rpd_status As Integer = 48

    End Structure

    ''' <summary>
    ''' Zero-based column positions in Location used by CheckLocation_v1; Station_Type is not among
    ''' the switched positions, so editing it triggers no rule here.
    ''' </summary>
    Private Structure Location
        Const Station_ID As Integer = 0
        Const Station_Name As Integer = 1
        Const Station_Description As Integer = 2
        Const Station_Type As Integer = 3
        Const Well_SubType As Integer = 4
        Const Station_Establishment_Date As Integer = 5
        Const Station_End_Date As Integer = 6
        Const Site_Status As Integer = 7
        Const Latitude As Integer = 8
        Const Longitude As Integer = 9
        Const Geopositioning_Method As Integer = 10
        Const Geopositioning_Datum As Integer = 11
        Const Surface_Elevation As Integer = 12
        Const Surface_Elevation_Unit As Integer = 13
        Const Surface_Elevation_Method As Integer = 14
        Const Well_Formation_Type As Integer = 15
        Const Well_Aquifer_Name As Integer = 16
        Const Well_Depth As Integer = 17
        Const Well_Top_Screen_Depth As Integer = 18
        Const Well_Bottom_Screen_Depth As Integer = 19
        Const Well_Depth_Units As Integer = 20
        Const Well_Screen_Material As Integer = 21
        Const Well_Stickup_Height As Integer = 22
        Const Well_Stickup_Height_Unit As Integer = 23
        Const Well_Top_Casing_elev As Integer = 24
    End Structure

    ''' <summary>
    ''' Zero-based column positions in WellWaterLevel used by CheckWellWaterLevel_v1.
    ''' </summary>
    Private Structure WellWaterLevel
        Const Station_ID As Integer = 0
        Const Measurment_Date As Integer = 1
        Const Measurement_Point_Elevation As Integer = 2
        Const Water_Depth_From_MP As Integer = 3
        Const Water_Level_Elevation As Integer = 4
        Const Depth_Unit As Integer = 5
        Const Dry_Well_YN As Integer = 6
        Const Reportable_YN As Integer = 7
        Const Personnel As Integer = 8
        Const Comments As Integer = 9
    End Structure

#End Region

    ''' <summary>
    ''' Entry point that wires the handler to the format definition; it has to run before any cell
    ''' edits, since every Check handler and rule reads the table fields and lookups filled here.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        _efd = Efd
        Connection = Efd.package.Connection
        Location_v1 = Efd.Tables("Location")
        FieldCollection_v1 = Efd.Tables("FieldCollection")
        LabCollection_v1 = Efd.Tables("LabCollection")
        LabResult_v1 = Efd.Tables("LabResult")
        WellWaterLevel_v1 = Efd.Tables("WellWaterLevel")

        ' From here on every cell change in these tables raises ColumnChanged after the value is
        ' stored, so the rules always read the row with its new value already in place.
        AddHandler Location_v1.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler FieldCollection_v1.ColumnChanged, AddressOf CheckFieldCollection_v1
        AddHandler LabCollection_v1.ColumnChanged, AddressOf CheckLabCollection_v1
        AddHandler LabResult_v1.ColumnChanged, AddressOf CheckLabResult_v1
        AddHandler WellWaterLevel_v1.ColumnChanged, AddressOf CheckWellWaterLevel_v1

        ' The lookup tables get untyped string columns; they are populated only by the schema scan
        ' below, so they stay empty if no include's location contains "-enum".
        dtResultValue.Columns.Add("result_code")
        dtResultValue.Columns.Add("characteristic_name")

        dtActivityType.Columns.Add("activity_code")
        dtActivityType.Columns.Add("sample_meth_required")
        dtActivityType.Columns.Add("location_required")
        dtActivityType.Columns.Add("method_required")
        ' Each schema include is converted to XmlSchemaInclude through an implicit conversion, so
        ' the loop expects Includes to contain only plain includes.
        For Each xObj As XmlSchemaObject In Efd.Schema.Includes
            Dim xInclude As XmlSchemaInclude = xObj
            ' Only enumeration schemas are scanned; the match is on the lowercased location text,
            ' so "Format-ENUM.xsd" and "format-enum.xsd" both qualify.
            If xInclude.SchemaLocation.ToLower().Contains("-enum") Then
                For Each xo As XmlSchemaObject In xInclude.Schema.Items
                    ' Every item of an enumeration schema is treated as a simple type; the type
                    ' name decides which lookup its facets feed.
                    Select Case DirectCast(xo, XmlSchemaSimpleType).Name
                        ' county_code is recognised but loads nothing.
                        Case "county_code"
                        Case "result_value_code"
                            ' Each enumeration facet's value becomes a result_code;
                            ' non-enumeration facets such as patterns are skipped.
                            For Each obj As XmlSchemaObject In DirectCast(DirectCast(xo, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                If TypeOf obj Is XmlSchemaEnumerationFacet Then
                                    Dim newDr As DataRow = dtResultValue.NewRow()
                                    newDr("result_code") = DirectCast(obj, XmlSchemaEnumerationFacet).Value.Trim
                                    ' The first extra (non-schema) attribute on the facet is taken
                                    ' as the characteristic name, so a facet for "Clear" carrying
                                    ' that attribute "Color (Choice List)" yields the row (Clear,
                                    ' Color (Choice List)); facets without extra attributes leave
                                    ' characteristic_name null and never match in ERR36.
                                    If DirectCast(obj, XmlSchemaEnumerationFacet).UnhandledAttributes.Length > 0 Then
                                        newDr("characteristic_name") = DirectCast(obj, XmlSchemaEnumerationFacet).UnhandledAttributes(0).Value.Trim
                                    End If
                                    dtResultValue.Rows.Add(newDr)
                                End If
                            Next
                        Case "activity_type_code"
                            For Each obj As XmlSchemaObject In DirectCast(DirectCast(xo, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                If TypeOf obj Is XmlSchemaEnumerationFacet Then
                                    Dim newDr As DataRow = dtActivityType.NewRow()
                                    newDr("activity_code") = DirectCast(obj, XmlSchemaEnumerationFacet).Value.Trim
                                    ' Attribute names are lowercased before matching the three
                                    ' edd: flags, and values are trimmed and uppercased, so "y "
                                    ' is stored as "Y"; flags that are absent stay null in the
                                    ' row.
                                    If DirectCast(obj, XmlSchemaEnumerationFacet).UnhandledAttributes.Length > 0 Then
                                        For Each attr As XmlAttribute In DirectCast(obj, XmlSchemaEnumerationFacet).UnhandledAttributes
                                            Select Case attr.Name.ToLower
                                                Case "edd:sample_meth_required_yn"
                                                    newDr("sample_meth_required") = attr.Value.Trim.ToUpper
                                                Case "edd:location_required_yn"
                                                    newDr("location_required") = attr.Value.Trim.ToUpper
                                                Case "edd:method_required_yn"
                                                    newDr("method_required") = attr.Value.Trim.ToUpper
                                            End Select
                                        Next
                                    End If
                                    dtActivityType.Rows.Add(newDr)
                                End If
                            Next
                    End Select
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Maps each EddErrors value raised by this handler to the user-facing text; any other value,
    ''' including LabSta_ID_Req raised by ERR40, falls through to the base class message.
    ''' </summary>
    Public Overrides Function ErrorMessage(err As EddErrors) As String
        Select Case err
            Case EddErrors.ResVal_Unit_Miss
                Return "If result_value is populated then result_unit is required."
            Case EddErrors.LocSub_Type_Miss
                Return "Must be null if Station_Type is not 'Well'"
            Case EddErrors.LocWell_SubType_Miss
                Return "If Station_Type is 'Well', then Well_SubType is required."
            Case EddErrors.Loc_Sur_Elev_Unit_Miss
                Return "If Surface_Elevation is populated, then Surface_Elevation_Unit and Surface_Elevation_Method is required."
            Case EddErrors.LabRes_Date_Mis
                Return "Date cannot preceed sample_date"
            Case EddErrors.LabRes_DetLmt_Miss
                Return "If detect_flag='N' and result_type_code='SC', 'TRG' or 'TIC' then reporting_detection_limit is required."
            Case EddErrors.LocWell_Top_Screen_Miss
                Return "Well_Top_Screen_Depth is required if Well_Bottom_Screen_Depth is populated."
            Case EddErrors.LocWell_Depth_Units_Miss
                Return "If Well_Depth, Well_Top_Screen_Depth, or Well_Bottom_Screen_Depth is populated, Well_Depth_Units is required."
            Case EddErrors.LocWell_StickupUnit_Miss
                Return "If Well_Stickup_Height is populated, Well_Stickup_Height_Unit is required."
            Case EddErrors.LocSta_ID_Exist
                Return "Station_ID must exist in the database, or in the Location section of this format/EDD"
            Case EddErrors.SamSta_DepthEnd_Miss
                Return "If End_Depth is populated, Start_Depth is required."
            Case EddErrors.SamSta_DepthStart_Miss
                Return "If Start_Depth or End_Depth are populated, Depth_Units are required."
            Case EddErrors.SamSta_Compos_Miss
                Return "Required if Composite_YN = 'Y'."
            Case EddErrors.LabRes_Detect_Miss
                Return "If Detect_Flag = 'N', then Result_Value must be null. If Detect_Flag='Y' and Result_Type_Code = 'TARGET', then Result_Value is required."
            Case EddErrors.LabRes_Result_Miss
                Return "Result_Value is required."
            Case EddErrors.LabRes_ResvalUnid_Miss
                Return "If Result_Value is populated and numeric, Result_Value_Unit is required. Result_Value_Unit not required if Characteristic_Name ends with the phrase '(Choice List)'."
            Case EddErrors.LabSam_ParentId_Chk
                Return "Parent_Sample_ID must have a corresponding parent value in LabCollecton.SampleID."
            Case EddErrors.LabSam_ParentReq
                Return "Parent_Sample_ID is required when Sample_Type = QC-BD, QC-FD, QC-QC-FR, QC-FS, QC-LR, QC-LSD, or QC-LMSD."
            Case EddErrors.LabSam_Depth_EndMis
                Return "If Sample_End_Depth is populated, Sample_Start_Depth is required."
            Case EddErrors.LabSam_Depth_UnitMis
                Return "If Sample_Start_Depth or Sample_End_Depth are populated, Sample_Depth_Units is required."
            Case EddErrors.LabSam_PurgeVolMis
                Return "If Well_Purge_Volume is populated, must be numeric."
            Case EddErrors.LabSam_PurgeVolUnitmis
                Return "If Well_Purge_Volume is populated, Well_Purge_Volume_Unit is required."
            Case EddErrors.LabSam_CollectMethMis
                Return "If Sample_Collection_Method = AUTOSAMPLER or TOPFILL or SIPHON, Bottle_Height and Autosampler_Last_Date_Checked are required."
            Case EddErrors.LabSam_ID_Mis
                Return "Sample_ID must have a parent record in the LabCollection.Sample_ID field."
            Case EddErrors.LabRes_AnaDate_Mis
                Return "Analysis_Date must be equal to or greater than LabCollection.Sample_Date."
            Case EddErrors.LabRes_PrepLeaDate_Mis
                Return "Prep_Date and/or Leachate Date cannot precede LabCollection.Sample_Date."
            Case EddErrors.LabRes_RepRes_N_chk
                Return "Samples with more than one result with the same cas_rn cannot have reportable_result = 'Y'"
            Case EddErrors.LabRes_LowerDetLmt_Miss
                Return "If Detect_Flag = 'N' and Result_Type_Code IS SC, TARGET, or TIC, Lower_Reporting_Limit is required."
            Case EddErrors.LabRes_DetLimUnit_Miss
                Return "If Method_Detection_Limit, Lower_Reporting_Limit, or Quantitation_Limit are populated, Detection_Limit_Unit is required."
            Case EddErrors.LabRes_BatchType_mis
                Return "If Lab_Batch_ID is populated, Batch_Type  is required."
            Case EddErrors.WWL_Measur_MisElev
                Return "If Water_Depth_From_MP is populated, Measurement_Point_Elevation is required."
            Case EddErrors.WWL_Elevation_Miss
                Return "If Water_Level_Elevation is populated, Water_Depth_From_MP is required."
            Case EddErrors.WWL_Depth_MPMiss
                Return "If Water_Depth_From_MP is populated, Water_Level_Elevation is required. Water_Level_Elevation will be calculated if Water_Depth_From_MP and Measurement_Point_Elevation are populated."
            Case EddErrors.WWL_Water_UnitMiss
                Return "If Measurement_Point_Elevation, Water_Depth_From_MP, or Water_Level_Elevation are populated, Depth_Unit is required."
            Case EddErrors.WWL_Water_NA
                Return "If Measurement_Point_Elevation, Water_Depth_From_MP, and Water_Level_Elevation are all null, Depth_Unit must be null."
          Case EddErrors.LabRes_ResVal_Clist
            Return "If Characteristic_Name ends with the phrase 'Choice List', then Result_Value must match the domain list value."
          Case EddErrors.LabRes_Crest_Miss
            Return "If analytic_method is 'DEPTH-CREST-IEMB' or 'FLOW-CREST-IEMB', CrestGage_Last_Date_Checked is required."
          Case EddErrors.LabSta_ID_Mis ' ERR38
            Return "If Sample_Type = 'activity_type', then Station_ID is required"
          Case EddErrors.LabSam_CollectMeth_NA 'ERR39
            Return "Sample_Collection_Method is required if Sample_Source is not 'Lab'"

          Case EddErrors.LabSam_Depth_UnitNA ' ERR41
            Return "If Sample_Start_Depth and Sample_End_Depth are NULL, Sample_Depth_Units must be NULL."
          Case EddErrors.LabRes_ResultValUnit_NA 'ERR42
            Return "If Result_Value is NULL, then Result_Value_Unit must also be NULL."
          Case EddErrors.LabRes_DetectLmtNA ' ERR43
             Return "If Detection_Limit_Unit is reported, either Lower_Reporting_Limit_Value or Method_Detection_Limit_Value must also be reported."
          Case Else
            Return MyBase.ErrorMessage(err)
        End Select

    End Function
    ''' <summary>
    ''' Runs the Location rules for the column just changed. A rule is re-evaluated only when one of
    ''' the columns wired to it changes, so editing Surface_Elevation alone does not refresh the
    ''' ERR04 flags on its unit and method columns.
    ''' </summary>
    Sub CheckLocation_v1(sender As Object, e As DataColumnChangeEventArgs)

    ' Rows marked as comments are never validated, so an existing flag on such a row is neither
    ' added nor cleared.
    If isCommentRow(e) = True Then
      Return
    End If

    Select Case e.Column.Ordinal

      ' Well_SubType is checked both ways: ERR02 flags it when the station is not a well, and
      ' ERR03 flags it when a well lacks it.
      Case Location.Well_SubType
        ERR02(e, Location.Well_SubType)
        ERR03(e)
      Case Location.Surface_Elevation_Unit
        ERR04(e, Location.Surface_Elevation_Unit)

      Case Location.Surface_Elevation_Method
        ERR04(e, Location.Surface_Elevation_Method)

      Case Location.Well_Formation_Type
        ERR02(e, Location.Well_Formation_Type)

      Case Location.Well_Aquifer_Name
        ERR02(e, Location.Well_Aquifer_Name)

      Case Location.Well_Depth
        ERR02(e, Location.Well_Depth)

      Case Location.Well_Top_Screen_Depth
        ERR02(e, Location.Well_Top_Screen_Depth)
        ' ERR07 rides on the top screen column because it places its flag there, but it is not run
        ' when only Well_Bottom_Screen_Depth changes.
        ERR07(e)

      Case Location.Well_Bottom_Screen_Depth
        ERR02(e, Location.Well_Bottom_Screen_Depth)

      Case Location.Well_Depth_Units
        ERR02(e, Location.Well_Depth_Units)
        ERR08(e)

      Case Location.Well_Screen_Material
        ERR02(e, Location.Well_Screen_Material)
        ' GetDefaultWellScreenMaterial may write into the column being handled, which raises
        ' ColumnChanged again for it; the second pass finds the column filled and does not write
        ' again.
        GetDefaultWellScreenMaterial(e)

      Case Location.Well_Stickup_Height
        ERR02(e, Location.Well_Stickup_Height)

      Case Location.Well_Stickup_Height_Unit
        ERR02(e, Location.Well_Stickup_Height_Unit)
        ERR09(e)

      Case Location.Well_Top_Casing_elev
        ERR02(e, Location.Well_Top_Casing_elev)

    End Select

  End Sub
  ''' <summary>
  ''' Runs the FieldCollection rules for the changed column after skipping comment rows.
  ''' </summary>
  Public Sub CheckFieldCollection_v1(sender As Object, e As DataColumnChangeEventArgs)
    If isCommentRow(e) = True Then
      Return
    End If
    Select Case e.Column.Ordinal

      Case FieldCollection.Station_ID
        ERR10(e)
      Case FieldCollection.Start_Depth
        ERR11(e)
      Case FieldCollection.Depth_Units
        ERR12(e)
      Case FieldCollection.Composite_Description
        ERR13(e)

      ' A field result is always required (ERR15) and, for choice-list characteristics, must be
      ' one of the enumerated codes (ERR36).
      Case FieldCollection.Result_Value
        ERR15(e)
        ERR36(e)
      Case FieldCollection.Result_Value_Unit
        ERR16(e)
      Case FieldCollection.Characteristic_ID
        ' Filling Characteristic_Name from the analyte table raises another ColumnChanged on that
        ' column, which lands in the empty Characteristic_Name case below.
        PopulateChemicalName(e)
      Case FieldCollection.Analytical_Method_ID
        ' ERR37 reads both Analytical_Method_ID and CrestGage_Last_Date_Checked, so it is run when
        ' either one changes.
        ERR37(e)
      Case FieldCollection.CrestGage_Last_Date_Checked
        ERR37(e)

      ' These columns are listed without rules; changes to them are accepted without any check.
      Case FieldCollection.Sample_Date
      Case FieldCollection.Personnel
      Case FieldCollection.Matrix
      Case FieldCollection.End_Depth
      Case FieldCollection.Composite_YN
      Case FieldCollection.Sampling_Comments
      Case FieldCollection.Characteristic_Name

    End Select


  End Sub

  ''' <summary>
  ''' Runs the LabCollection rules for the changed column after skipping comment rows.
  ''' </summary>
  Public Sub CheckLabCollection_v1(sender As Object, e As DataColumnChangeEventArgs)
    If isCommentRow(e) = True Then
      Return
    End If
    Select Case e.Column.Ordinal
      Case LabCollection.Sample_ID
        ' Changing Sample_ID re-runs the parent check for this row only; other rows that name it
        ' as their parent are not re-checked.
        ERR17(e)
      Case LabCollection.Parent_Sample_ID
        ERR17(e)
        ERR18(e)
      Case LabCollection.Station_ID
        ERR10(e)
        ' Station_ID gets three checks: it must exist (ERR10), it is required when the activity
        ' type demands a location (ERR40), and it is required for the literal sample type
        ' "activity_type" (ERR38).
        ERR40(e)
        ERR38(e)
      Case LabCollection.Sample_Start_Depth
        ERR19(e)
      Case LabCollection.Sample_Depth_Units
        ERR20(e)
        ' ERR20 and ERR41 are mirror images on Sample_Depth_Units: one requires units when a depth
        ' is present, the other forbids units when both depths are empty.
        ERR41(e)
      Case LabCollection.Composite_Description
        ERR13(e)
      Case LabCollection.Well_Purge_Volume
        ERR21(e)
      Case LabCollection.Well_Purge_Volume_Unit
        ERR22(e)
      Case LabCollection.Bottle_Height
        ' ERR23 is run once per column so that Bottle_Height and Autosampler_Last_Date_Checked
        ' each carry their own flag.
        ERR23(e, LabCollection.Bottle_Height)

      Case LabCollection.Autosampler_Last_Date_Checked
        ERR23(e, LabCollection.Autosampler_Last_Date_Checked)
      Case LabCollection.Sample_Collection_Method
        ERR39(e)

    End Select


  End Sub

  ''' <summary>
  ''' Runs the LabResult rules for the changed column after skipping comment rows.
  ''' </summary>
  Public Sub CheckLabResult_v1(sender As Object, e As DataColumnChangeEventArgs)
    If isCommentRow(e) = True Then
      Return
    End If
    Select Case e.Column.Ordinal

      Case LabResult.Analysis_Date
        ERR25(e)
      Case LabResult.Batch_Type
        ERR30(e)
      Case LabResult.Characteristic_ID
        PopulateChemicalName(e)
      Case LabResult.Detect_Flag
        ' ERR14 depends on Detect_Flag, Result_Type_Code and Result_Value, so it is run when any
        ' of the three changes.
        ERR14(e)

      Case LabResult.Detection_Limit_Unit
        ERR29(e)
        ' Detection_Limit_Unit is checked in both directions: ERR29 requires it when a limit is
        ' given, and ERR43 requires a limit when it is given.
        ERR43(e)

      Case LabResult.Leachate_Date
        ERR26(e, LabResult.Leachate_Date)

      Case LabResult.Lower_Reporting_Limit
        ERR28(e)
        ERR43(e)

      Case LabResult.Method_Detection_Limit
        ERR43(e)

      Case LabResult.Prep_Date
        ERR26(e, LabResult.Prep_Date)

      Case LabResult.Result_Type_Code
        ERR14(e)

      Case LabResult.Result_Value
        ERR14(e)
        ERR36(e)

      Case LabResult.Result_Value_Unit
        ERR16(e)
        ERR42(e)

      Case LabResult.Sample_ID
        ' ERR24 looks for the sample in LabCollection and then in the database's dt_sample table.
        ERR24(e)


    End Select
  End Sub
  ''' <summary>
  ''' Runs the WellWaterLevel rules for the changed column after skipping comment rows.
  ''' </summary>
  Public Sub CheckWellWaterLevel_v1(sender As Object, e As DataColumnChangeEventArgs)
    If isCommentRow(e) = True Then
      Return
    End If
    Select Case e.Column.Ordinal
      Case WellWaterLevel.Station_ID
        ERR10(e)
      Case WellWaterLevel.Measurement_Point_Elevation
        ERR31(e)
      Case WellWaterLevel.Water_Depth_From_MP
        ERR32(e)
      Case WellWaterLevel.Water_Level_Elevation
        ' ERR33 derives Water_Level_Elevation rather than validating it, and only runs when that
        ' column itself changes, for example when it is cleared while depth and measurement point
        ' are present.
        ERR33(e)
      Case WellWaterLevel.Depth_Unit
        ERR34(e)
        ' ERR34 and ERR35 cover opposite cases on Depth_Unit, so at most one of the two flags is
        ' set at a time.
        ERR35(e)

    End Select

  End Sub

  ''' <summary>
  ''' A row counts as a comment when its first column's text contains '#' anywhere, so both
  ''' "#header" and "MW#1" are skipped by every Check handler.
  ''' </summary>
  Public Function isCommentRow(e As DataColumnChangeEventArgs) As Boolean
    If e.Row(0).ToString.Contains("#") Then Return True
    Return False

  End Function

  ''' <summary>
  ''' Any well-specific Location column that holds a value on a station whose Station_Type is not
  ''' exactly "Well" is flagged. The comparison is case-sensitive, so "well" counts as not a well;
  ''' for example, Station_Type "Spring" with Well_Depth "50" flags Well_Depth.
  ''' </summary>
  Private Sub ERR02(e As DataColumnChangeEventArgs, columnIndex As Integer)
    With e.Row
      If Not Equals(.Item("Station_Type").ToString, "Well") AndAlso Not Equals(.Item(columnIndex).ToString, "") AndAlso Not Equals(.Item(columnIndex).ToString, Nothing) Then
        AddError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LocSub_Type_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LocSub_Type_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Station_Type is compared as the raw cell object, so a null type or any spelling other than
  ''' "Well" leaves Well_SubType optional.
  ''' </summary>
  Private Sub ERR03(e As DataColumnChangeEventArgs)
    With e.Row
      If Equals(.Item("Station_Type"), "Well") AndAlso String.IsNullOrEmpty(.Item("Well_SubType").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Well_SubType"), EddErrors.LocWell_SubType_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Well_SubType"), EddErrors.LocWell_SubType_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Surface_Elevation requires both a unit and a method; each call checks the one column it is
  ''' given, so the two flags are independent.
  ''' </summary>
  Private Sub ERR04(e As DataColumnChangeEventArgs, columnIndex As Integer)
    With e.Row
      If Not String.IsNullOrEmpty(.Item("Surface_Elevation").ToString) AndAlso String.IsNullOrEmpty(.Item(columnIndex).ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.Loc_Sur_Elev_Unit_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.Loc_Sur_Elev_Unit_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Bottom screen depth without a top screen depth flags the top screen column; a top depth alone
  ''' is acceptable.
  ''' </summary>
  Private Sub ERR07(e As DataColumnChangeEventArgs)
    With e.Row
      If Not String.IsNullOrEmpty(.Item("Well_Bottom_Screen_Depth").ToString) AndAlso String.IsNullOrEmpty(.Item("Well_Top_Screen_Depth").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Well_Top_Screen_Depth"), EddErrors.LocWell_Top_Screen_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Well_Top_Screen_Depth"), EddErrors.LocWell_Top_Screen_Miss)
      End If
    End With
  End Sub
  ''' <summary>
  ''' Any of the three depth columns being filled makes Well_Depth_Units required; the flag sits on
  ''' the units column.
  ''' </summary>
  Private Sub ERR08(e As DataColumnChangeEventArgs)
    With e.Row
      If (Not String.IsNullOrEmpty(.Item("Well_Depth").ToString) OrElse Not String.IsNullOrEmpty(.Item("Well_Top_Screen_Depth").ToString) OrElse Not String.IsNullOrEmpty(.Item("Well_Bottom_Screen_Depth").ToString)) AndAlso String.IsNullOrEmpty(.Item("Well_Depth_Units").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Well_Depth_Units"), EddErrors.LocWell_Depth_Units_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Well_Depth_Units"), EddErrors.LocWell_Depth_Units_Miss)
      End If
    End With
  End Sub
  ''' <summary>
  ''' The flag is placed on the unit column; an empty Well_Stickup_Height clears it regardless of
  ''' the unit.
  ''' </summary>
  Private Sub ERR09(e As DataColumnChangeEventArgs)
    With e.Row
      If Not String.IsNullOrEmpty(.Item("Well_Stickup_Height").ToString) AndAlso String.IsNullOrEmpty(.Item("Well_Stickup_Height_Unit").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Well_Stickup_Height_Unit"), EddErrors.LocWell_StickupUnit_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Well_Stickup_Height_Unit"), EddErrors.LocWell_StickupUnit_Miss)
      End If
    End With
  End Sub
  ''' <summary>
  ''' Resolves Station_ID in three tiers: the _dbStationIDs cache, then the EDD Location section,
  ''' then a facility-scoped count on dt_location. A cached True ends the check at once. A cached
  ''' False still falls through, because the station may since have been added to the Location
  ''' section. An empty Station_ID clears the flag without any lookup.
  ''' </summary>
  Private Sub ERR10(e As DataColumnChangeEventArgs)
    ' Station_ID must exist in the database, or in the Location section of this format/EDD
    With e.Row
      Dim _stationID As String = .Item("Station_ID").ToString
      If String.IsNullOrEmpty(_stationID) Then
        RemoveError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
      Else
        If _dbStationIDs.ContainsKey(_stationID) Then
          If _dbStationIDs.Item(_stationID) Then
            RemoveError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
            Exit Sub
          Else
            AddError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
          End If
        End If
        ' Single quotes are doubled so an id such as MW'1 stays inside the filter literal; a match
        ' here caches True so later rows with the same id return early.
        If Location_v1.Select(String.Format("Station_ID = '{0}'", _stationID.Replace("'", "''"))).Length > 0 Then
          RemoveError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
          If Not _dbStationIDs.ContainsKey(_stationID) Then
            _dbStationIDs.Add(_stationID, True)
          Else
            _dbStationIDs(_stationID) = True
          End If
        Else
          AddError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
          ' Only reached when the Location section lacks the station; the error is set first and
          ' withdrawn if the database count is above zero.
          Dim sql As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, _stationID.Replace("'", "''"))
          Dim _result As Object = Connection.ExecuteScalar(sql)
          ' A database hit clears the flag but is not cached, so the same id is queried again on
          ' each later change; a miss caches False.
          If _result > 0 Then
            RemoveError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
          Else
            AddError(e.Row, e.Column, EddErrors.LocSta_ID_Exist)
            If Not _dbStationIDs.ContainsKey(_stationID) Then
              _dbStationIDs.Add(_stationID, False)
            Else
              _dbStationIDs(_stationID) = False
            End If
          End If
        End If
      End If
    End With

  End Sub

  ''' <summary>
  ''' Checked only when Start_Depth changes; entering End_Depth alone does not flag the missing
  ''' Start_Depth until Start_Depth is touched.
  ''' </summary>
  Private Sub ERR11(e As DataColumnChangeEventArgs)
    With e.Row
      ' If End_Depth is populated, Start_Depth is required
      If Not String.IsNullOrEmpty(.Item("End_Depth").ToString) AndAlso String.IsNullOrEmpty(.Item("Start_Depth").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Start_Depth"), EddErrors.SamSta_DepthEnd_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Start_Depth"), EddErrors.SamSta_DepthEnd_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Either depth being present makes Depth_Units required; both empty clears the flag regardless
  ''' of units.
  ''' </summary>
  Private Sub ERR12(e As DataColumnChangeEventArgs)
    With e.Row
      ' If Start_Depth or End_Depth are populated, Depth_Units are required
      If (Not String.IsNullOrEmpty(.Item("End_Depth").ToString) OrElse Not String.IsNullOrEmpty(.Item("Start_Depth").ToString)) AndAlso String.IsNullOrEmpty(.Item("Depth_Units").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Depth_Units"), EddErrors.SamSta_DepthStart_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Depth_Units"), EddErrors.SamSta_DepthStart_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Composite_YN is compared as the raw cell object with case-sensitive Equals, so only an exact
  ''' "Y" makes the description required; a lowercase "y" does not.
  ''' </summary>
  Private Sub ERR13(e As DataColumnChangeEventArgs)
    With e.Row
      ' Composite_Description is required if Composite_YN = 'Y'
      If Equals(.Item("Composite_YN"), "Y") AndAlso String.IsNullOrEmpty(.Item("Composite_Description").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Composite_Description"), EddErrors.SamSta_Compos_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Composite_Description"), EddErrors.SamSta_Compos_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Detect_Flag chooses the rule: with "N" a value is forbidden, with "Y" plus Result_Type_Code
  ''' "TARGET" a value is required, and with any other flag, null included, the flag is cleared. For
  ''' example, Detect_Flag "N" with Result_Value "0.5" is flagged.
  ''' </summary>
  Private Sub ERR14(e As DataColumnChangeEventArgs)
    With e.Row
      ' if not detected then Result_Value must be null
      If Equals(.Item("Detect_Flag"), "N") Then
        If Not String.IsNullOrEmpty(.Item("Result_Value").ToString) Then
          AddError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Detect_Miss)
        Else
          RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Detect_Miss)
        End If
        ' if detected and result type is target then Result_Value is required
      ElseIf Equals(.Item("Detect_Flag"), "Y") Then
        If Equals(.Item("Result_Type_Code").ToString, "TARGET") AndAlso String.IsNullOrEmpty(.Item("Result_Value").ToString) Then
          AddError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Detect_Miss)
        Else
          RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Detect_Miss)
        End If
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Detect_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' An empty string and a null Result_Value both count as missing, since DBNull converts to an
  ''' empty string.
  ''' </summary>
  Private Sub ERR15(e As DataColumnChangeEventArgs)
    With e.Row
      ' Result_Value is required
      If String.IsNullOrEmpty(.Item("Result_Value").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Result_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_Result_Miss)
      End If
    End With
  End Sub

  ''' <summary>
  ''' A unit is required only for numeric values, so "ND" or "Clear" need none while "12.5" does. A
  ''' Characteristic_Name ending in "(choice list)" in any case clears the flag again afterwards, so
  ''' "pH (Choice List)" with value 7 and no unit passes.
  ''' </summary>
  Public Sub ERR16(e As DataColumnChangeEventArgs)
      With e.Row

      ' If Result_Value is populated and numeric, Result_Value_Unit is required
      If Not String.IsNullOrEmpty(.Item("Result_Value").ToString) AndAlso IsNumeric(.Item("Result_Value").ToString) AndAlso String.IsNullOrEmpty(.Item("Result_Value_Unit").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Result_Value_Unit"), EddErrors.LabRes_ResvalUnid_Miss)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value_Unit"), EddErrors.LabRes_ResvalUnid_Miss)
      End If

      ' Result_Value_Unit not required if Characteristic_Name ends with the phrase '(Choice List)'; chance that this error is removed, even though an error was added on the above code.
      If .Item("Characteristic_Name").ToString.EndsWith("(choice list)", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrEmpty(.Item("Result_Value_Unit").ToString) Then
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value_Unit"), EddErrors.LabRes_ResvalUnid_Miss)
      End If

    End With

  End Sub

    ''' <summary>
    ''' Used by LabCollection rows for both Sample_ID and Parent_Sample_ID edits. The parent is
    ''' searched among all LabCollection rows, this row included, and an empty Parent_Sample_ID
    ''' clears the flag.
    ''' </summary>
    Public Sub ERR17(e As DataColumnChangeEventArgs)
        With e.Row
            ' Parent_Sample_ID must have a corresponding parent value in LabCollecton.SampleID. 
            If Not String.IsNullOrEmpty(.Item("Parent_Sample_ID").ToString) Then
                If LabCollection_v1.Select(String.Format("Sample_ID = '{0}'", .Item("Parent_Sample_ID").ToString.Replace("'", "''"))).Length > 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentId_Chk)
                Else
                    AddError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentId_Chk)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentId_Chk)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sample_Type is matched by substring, so any type containing one of the listed codes (for
    ''' example "QC-FD2") also needs a parent. A filled Parent_Sample_ID always clears this flag;
    ''' its existence is ERR17's job.
    ''' </summary>
    Public Sub ERR18(e As DataColumnChangeEventArgs)
        With e.Row
            ' Parent_Sample_ID is required when Sample_Type = QC-BD, QC-FD, QC-QC-FR, QC-FS, QC-LR, QC-LSD, or QC-LMSD. 
            If String.IsNullOrEmpty(.Item("Parent_Sample_ID").ToString) Then
                If .Item("Sample_Type").ToString.Contains("QC-BD") OrElse
             .Item("Sample_Type").ToString.Contains("QC-FD") OrElse
             .Item("Sample_Type").ToString.Contains("QC-QC-FR") OrElse
             .Item("Sample_Type").ToString.Contains("QC-FS") OrElse
             .Item("Sample_Type").ToString.Contains("QC-LR") OrElse
             .Item("Sample_Type").ToString.Contains("QC-LSD") OrElse
             .Item("Sample_Type").ToString.Contains("QC-LMSD") Then
                    AddError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentReq)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentReq)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Parent_Sample_ID"), EddErrors.LabSam_ParentReq)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Only the end depth makes the start depth required; a start depth alone is accepted.
    ''' </summary>
    Public Sub ERR19(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Sample_End_Depth is populated, Sample_Start_Depth is required
            If Not String.IsNullOrEmpty(.Item("Sample_End_Depth").ToString) AndAlso String.IsNullOrEmpty(.Item("Sample_Start_Depth").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Sample_Start_Depth"), EddErrors.LabSam_Depth_EndMis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Sample_Start_Depth"), EddErrors.LabSam_Depth_EndMis)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The flag sits on Sample_Depth_Units, and ERR41 enforces the opposite case.
    ''' </summary>
    Public Sub ERR20(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Sample_Start_Depth or Sample_End_Depth are populated, Depth_Units is required
            If (Not String.IsNullOrEmpty(.Item("Sample_End_Depth").ToString) OrElse Not String.IsNullOrEmpty(.Item("Sample_Start_Depth").ToString)) AndAlso String.IsNullOrEmpty(.Item("Sample_Depth_Units").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Sample_Depth_Units"), EddErrors.LabSam_Depth_UnitMis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Sample_Depth_Units"), EddErrors.LabSam_Depth_UnitMis)
            End If
        End With

    End Sub

    ''' <summary>
    ''' IsNumeric accepts forms such as "1,000" or " 5 " under the current culture, so only clearly
    ''' non-numeric text like "ten" is flagged.
    ''' </summary>
    Public Sub ERR21(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Well_Purge_Volume is populated, must be numeric
            If Not String.IsNullOrEmpty(.Item("Well_Purge_Volume").ToString) AndAlso IsNumeric(.Item("Well_Purge_Volume").ToString) = False Then
                AddError(e.Row, e.Row.Table.Columns.Item("Well_Purge_Volume"), EddErrors.LabSam_PurgeVolMis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Well_Purge_Volume"), EddErrors.LabSam_PurgeVolMis)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Checked only when Well_Purge_Volume_Unit changes; the flag is on the unit column.
    ''' </summary>
    Public Sub ERR22(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Well_Purge_Volume is populated, Well_Purge_Volume_Unit is required 
            If Not String.IsNullOrEmpty(.Item("Well_Purge_Volume").ToString) AndAlso String.IsNullOrEmpty(.Item("Well_Purge_Volume_Unit").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Well_Purge_Volume_Unit"), EddErrors.LabSam_PurgeVolUnitmis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Well_Purge_Volume_Unit"), EddErrors.LabSam_PurgeVolUnitmis)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The collection method must equal AUTOSAMPLER, TOPFILL or SIPHON exactly, in upper case,
    ''' because Equals is case-sensitive; any other method clears the flag on the given column.
    ''' </summary>
    Public Sub ERR23(e As DataColumnChangeEventArgs, columnIndex As Integer)
        With e.Row
            ' If Sample_Collection_Method = AUTOSAMPLER or TOPFILL or SIPHON, Bottle_Height and Autosampler_Last_Date_Checked are required
            If (Equals(.Item("Sample_Collection_Method").ToString, "AUTOSAMPLER") OrElse Equals(.Item("Sample_Collection_Method").ToString, "TOPFILL") OrElse Equals(.Item("Sample_Collection_Method").ToString, "SIPHON")) AndAlso String.IsNullOrEmpty(.Item(columnIndex).ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LabSam_CollectMethMis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LabSam_CollectMethMis)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sample_ID passes when it appears in LabCollection or, failing that, in the database's
    ''' dt_sample table for the current facility. An empty Sample_ID returns without touching the
    ''' flag, so any earlier flag remains.
    ''' </summary>
    Public Sub ERR24(e As DataColumnChangeEventArgs)
        With e.Row
            ' Sample_ID must have a parent record in the LabCollection.Sample_ID field
            If Not String.IsNullOrEmpty(.Item("Sample_ID").ToString) Then
                If LabCollection_v1.Select(String.Format("Sample_ID = '{0}'", .Item("Sample_ID").ToString.Replace("'", "''"))).Length > 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns.Item("Sample_ID"), EddErrors.LabSam_ID_Mis)
                    Exit Sub
                Else
                    Dim sql As String = String.Format("select count(*) from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, .Item("Sample_ID").ToString.Replace("'", "''"))
                    Dim _result As Object = Connection.ExecuteScalar(sql)
                    If _result > 0 Then
                        RemoveError(e.Row, e.Column, EddErrors.LabSam_ID_Mis)
                        Exit Sub
                    Else
                        AddError(e.Row, e.Row.Table.Columns.Item("Sample_ID"), EddErrors.LabSam_ID_Mis)
                    End If
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Compares Analysis_Date with the Sample_Date of the first LabCollection row sharing this
    ''' Sample_ID. For example, an analysis on 2 Mar against a sample dated 5 Mar is flagged. The
    ''' method returns early, leaving the flag as it was, when the date is empty or no such row with
    ''' a date exists.
    ''' </summary>
    Public Sub ERR25(e As DataColumnChangeEventArgs)
        With e.Row
            ' Analysis_Date must be equal to or greater than LabCollection.Sample_Date.
            If String.IsNullOrEmpty(.Item("Analysis_Date").ToString) Then Exit Sub

            If LabCollection_v1.Select(String.Format("Sample_Date IS NOT NULL AND Sample_ID = '{0}'", e.Row.Item("Sample_ID").ToString.Replace("'", "''"))).Length = 0 Then Exit Sub

            ' Both sides go through CDate, so the cells must hold dates or date-convertible text;
            ' equal dates pass.
            If CDate(.Item("Analysis_Date")) < CDate(LabCollection_v1.Select(String.Format("Sample_ID = '{0}'", .Item("Sample_ID").ToString.Replace("'", "''")))(0).Item("Sample_Date")) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Analysis_Date"), EddErrors.LabRes_AnaDate_Mis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Analysis_Date"), EddErrors.LabRes_AnaDate_Mis)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same comparison as ERR25 for the Prep_Date or Leachate_Date column given by index, with the
    ''' same early exits that leave an earlier flag in place.
    ''' </summary>
    Public Sub ERR26(e As DataColumnChangeEventArgs, columnIndex As Integer)
        With e.Row
            If String.IsNullOrEmpty(.Item(columnIndex).ToString) Then Exit Sub
            If LabCollection_v1.Select(String.Format("Sample_Date IS NOT NULL AND Sample_ID = '{0}'", .Item("Sample_ID").ToString.Replace("'", "''"))).Length = 0 Then Exit Sub
            ' Prep_Date and/or Leachate Date cannot precede LabCollection.Sample_Date.
            If CDate(.Item(columnIndex)) < CDate(LabCollection_v1.Select(String.Format("Sample_ID = '{0}'", .Item("Sample_ID").ToString.Replace("'", "''")))(0).Item("Sample_Date")) Then
                AddError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LabRes_PrepLeaDate_Mis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item(columnIndex), EddErrors.LabRes_PrepLeaDate_Mis)
            End If

        End With
    End Sub

    ''' <summary>
    ''' The Lower_Reporting_Limit is required only for non-detects whose Result_Type_Code is exactly
    ''' SC, TARGET or TIC; every other combination clears the flag.
    ''' </summary>
    Public Sub ERR28(e As DataColumnChangeEventArgs)
        With e.Row
            ' if Detect_Flag = 'N' and Result_Type_Code IS SC, TARGET, or TIC, Lower_Reporting_Limit is required.
            If Equals(.Item("Detect_Flag").ToString, "N") AndAlso (.Item("Result_Type_Code").ToString.Equals("SC") OrElse .Item("Result_Type_Code").ToString.Equals("TARGET") OrElse .Item("Result_Type_Code").ToString.Equals("TIC")) Then
                If String.IsNullOrEmpty(.Item("Lower_Reporting_Limit").ToString) Then
                    AddError(e.Row, e.Row.Table.Columns.Item("Lower_Reporting_Limit"), EddErrors.LabRes_LowerDetLmt_Miss)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns.Item("Lower_Reporting_Limit"), EddErrors.LabRes_LowerDetLmt_Miss)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Lower_Reporting_Limit"), EddErrors.LabRes_LowerDetLmt_Miss)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Run only when Detection_Limit_Unit changes, so adding a limit later does not flag the
    ''' missing unit until the unit column is edited.
    ''' </summary>
    Public Sub ERR29(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Method_Detection_Limit, Lower_Reporting_Limit, or Quantitation_Limit are populated, Detection_Limit_Unit is required
            If (Not String.IsNullOrEmpty(.Item("Method_Detection_Limit").ToString) OrElse Not String.IsNullOrEmpty(.Item("Lower_Reporting_Limit").ToString) OrElse Not String.IsNullOrEmpty(.Item("Quantitation_Limit").ToString)) AndAlso String.IsNullOrEmpty(.Item("Detection_Limit_Unit").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Detection_Limit_Unit"), EddErrors.LabRes_DetLimUnit_Miss)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Detection_Limit_Unit"), EddErrors.LabRes_DetLimUnit_Miss)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Run only when Batch_Type changes; filling Lab_Batch_ID alone does not raise the flag.
    ''' </summary>
    Public Sub ERR30(e As DataColumnChangeEventArgs)
        With e.Row
            ' if Lab_Batch_ID is populated, Batch_Type  is required
            If Not String.IsNullOrEmpty(.Item("Lab_Batch_ID").ToString) AndAlso String.IsNullOrEmpty(.Item("Batch_Type").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Batch_Type"), EddErrors.LabRes_BatchType_mis)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Batch_Type"), EddErrors.LabRes_BatchType_mis)
            End If
        End With

    End Sub
    ''' <summary>
    ''' The flag lands on Measurement_Point_Elevation and is evaluated only when that column
    ''' changes.
    ''' </summary>
    Public Sub ERR31(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Water_Depth_From_MP is populated, Measurement_Point_Elevation is required
            If Not String.IsNullOrEmpty(.Item("Water_Depth_From_MP").ToString) AndAlso String.IsNullOrEmpty(.Item("Measurement_Point_Elevation").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Measurement_Point_Elevation"), EddErrors.WWL_Measur_MisElev)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Measurement_Point_Elevation"), EddErrors.WWL_Measur_MisElev)
            End If
        End With
    End Sub
    ''' <summary>
    ''' The flag lands on Water_Depth_From_MP and is evaluated only when that column changes.
    ''' </summary>
    Public Sub ERR32(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Water_Level_Elevation is populated, Water_Depth_From_MP is required
            If Not String.IsNullOrEmpty(.Item("Water_Level_Elevation").ToString) AndAlso String.IsNullOrEmpty(.Item("Water_Depth_From_MP").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Water_Depth_From_MP"), EddErrors.WWL_Elevation_Miss)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Water_Depth_From_MP"), EddErrors.WWL_Elevation_Miss)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Derives Water_Level_Elevation as measurement point elevation minus depth, for example 1250.5
    ''' - 12.3 = 1238.2; the subtraction is late-bound and converts both cells to numbers. Storing
    ''' the result raises ColumnChanged on the same column, and the second pass finds it filled and
    ''' stops. An existing elevation is never overwritten.
    ''' </summary>
    Public Sub ERR33(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Water_Depth_From_MP and Measurement_Point_Elevation are populated and Water_Level_Elevation is not populated; Calculate the Water_Level_Elevation
            If Not String.IsNullOrEmpty(.Item("Water_Depth_From_MP").ToString) AndAlso Not String.IsNullOrEmpty(.Item("Measurement_Point_Elevation").ToString) AndAlso String.IsNullOrEmpty(.Item("Water_Level_Elevation").ToString) Then
                .Item("Water_Level_Elevation") = .Item("Measurement_Point_Elevation") - .Item("Water_Depth_From_MP")
            End If
        End With
    End Sub


    ''' <summary>
    ''' Any of the three level values being present makes Depth_Unit required.
    ''' </summary>
    Public Sub ERR34(e As DataColumnChangeEventArgs)
        With e.Row
            ' If Measurement_Point_Elevation, Water_Depth_From_MP, or Water_Level_Elevation are populated, Depth_Unit is required
            If (Not String.IsNullOrEmpty(.Item("Measurement_Point_Elevation").ToString) OrElse Not String.IsNullOrEmpty(.Item("Water_Depth_From_MP").ToString) OrElse Not String.IsNullOrEmpty(.Item("Water_Level_Elevation").ToString)) AndAlso String.IsNullOrEmpty(.Item("Depth_Unit").ToString) Then
                AddError(e.Row, e.Row.Table.Columns.Item("Depth_Unit"), EddErrors.WWL_Water_UnitMiss)
            Else
                RemoveError(e.Row, e.Row.Table.Columns.Item("Depth_Unit"), EddErrors.WWL_Water_UnitMiss)
            End If

        End With
    End Sub

  ''' <summary>
  ''' The inverse of ERR34: a Depth_Unit with all three level values empty is flagged.
  ''' </summary>
  Public Sub ERR35(e As DataColumnChangeEventArgs)
    With e.Row
      ' If Measurement_Point_Elevation, Water_Depth_From_MP and Water_Level_Elevation are all null and Depth_Unit is not null; should add error as all of these fields should be null
      ' If Measurement_Point_Elevation, Water_Depth_From_MP, and Water_Level_Elevation are all null, Depth_Unit must be null.
      If String.IsNullOrEmpty(.Item("Measurement_Point_Elevation").ToString) AndAlso String.IsNullOrEmpty(.Item("Water_Depth_From_MP").ToString) AndAlso String.IsNullOrEmpty(.Item("Water_Level_Elevation").ToString) AndAlso Not String.IsNullOrEmpty(.Item("Depth_Unit").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Depth_Unit"), EddErrors.WWL_Water_NA)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Depth_Unit"), EddErrors.WWL_Water_NA)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Checks choice-list characteristics: when the trimmed Characteristic_Name matches the
  ''' choice-list pattern, Result_Value has to be one of the result codes loaded for that exact
  ''' name. A null value or name clears the flag.
  ''' </summary>
  Public Sub ERR36(e As DataColumnChangeEventArgs)
        With e.Row
      If .IsNull("Result_Value") OrElse .IsNull("Characteristic_Name") Then
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_ResVal_Clist)
      Else
        Dim charName As String = .Item("Characteristic_Name").ToString.Trim
        ' The pattern needs at least one character before "choice list", ignores case from (?i)
        ' onward, allows the parentheses to be missing and is not anchored, so "Color (Choice
        ' List)" and "Odor choice list notes" both match while "Choice List" alone does not.
        If Regex.IsMatch(charName, ".+(?i)(\(?choice list\)?)") Then
          Dim dv As New DataView(dtResultValue)
          Dim originalFilter As String = dv.RowFilter
          ' The view is created for this call only, so setting its filter does not affect
          ' dtResultValue; restoring it afterwards only resets this local view.
          dv.RowFilter = String.Format("characteristic_name = '{0}'", charName.Replace("'", "''"))
          Dim dt As DataTable = dv.ToTable
          ' The trimmed Result_Value must equal a result_code among the rows for this name; a name
          ' that has no loaded rows fails every value.
          If dt.Select(String.Format("result_code='{0}'", .Item("Result_Value").ToString.Trim.Replace("'", "''"))).Length > 0 Then
            RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_ResVal_Clist)
          Else
            AddError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_ResVal_Clist)
          End If
          dv.RowFilter = originalFilter
        Else
          RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value"), EddErrors.LabRes_ResVal_Clist)
        End If
      End If
    End With
    End Sub

  ''' <summary>
  ''' When Analytical_Method_ID is exactly DEPTH-CREST-IEMB or FLOW-CREST-IEMB,
  ''' CrestGage_Last_Date_Checked is required; any other method clears the flag.
  ''' </summary>
  Public Sub ERR37(e As DataColumnChangeEventArgs)
    With e.Row
      'If analytic_method is 'DEPTH-CREST-IEMB' or 'FLOW-CREST-IEMB', CrestGage_Last_Date_Checked is required.
      If Equals(.Item("Analytical_Method_ID").ToString, "DEPTH-CREST-IEMB") OrElse Equals(.Item("Analytical_Method_ID").ToString, "FLOW-CREST-IEMB") Then
        If String.IsNullOrEmpty(.Item("CrestGage_Last_Date_Checked").ToString) Then
          AddError(e.Row, e.Row.Table.Columns.Item("CrestGage_Last_Date_Checked"), EddErrors.LabRes_Crest_Miss)
        Else
          RemoveError(e.Row, e.Row.Table.Columns.Item("CrestGage_Last_Date_Checked"), EddErrors.LabRes_Crest_Miss)
        End If
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("CrestGage_Last_Date_Checked"), EddErrors.LabRes_Crest_Miss)
      End If
    End With
  End Sub

  Public Sub ERR38(e As DataColumnChangeEventArgs)
    With e.Row
      ' Only the literal Sample_Type "activity_type" triggers this; the comparison is
      ' case-sensitive.
      If Equals(.Item("Sample_Type").ToString, "activity_type") AndAlso String.IsNullOrEmpty(.Item("Station_ID").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Mis)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Mis)

      End If
    End With
  End Sub

  Public Sub ERR39(e As DataColumnChangeEventArgs)
    With e.Row
      ' Any Sample_Source other than exactly "Lab", null included, requires a collection method.
      If Not Equals(.Item("Sample_Source").ToString, "Lab") AndAlso String.IsNullOrEmpty(.Item("Sample_Collection_Method").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Sample_Collection_Method"), EddErrors.LabSam_CollectMeth_NA)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Sample_Collection_Method"), EddErrors.LabSam_CollectMeth_NA)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Applies only when Station_ID is null and Sample_Type is set: the type is looked up in the
  ''' activity type enumeration, and a location_required of "Y" raises LabSta_ID_Req. Unknown types
  ''' and all other cases clear the flag.
  ''' </summary>
  Public Sub ERR40(e As DataColumnChangeEventArgs)
    With e.Row
      If .IsNull("Station_ID") AndAlso Not .IsNull("Sample_Type") Then
        Dim dr() As DataRow = dtActivityType.Select(String.Format("activity_code='{0}'", .Item("Sample_Type").ToString.Replace("'", "''")))
        If dr.Length > 0 Then
          If dr(0)("location_required").ToString.ToUpper = "Y" Then
            AddError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Req)
          Else
            RemoveError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Req)
          End If
        Else
          RemoveError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Req)
        End If
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Station_ID"), EddErrors.LabSta_ID_Req)
      End If
    End With
  End Sub

  ''' <summary>
  ''' A Sample_Depth_Units value with both depths empty is flagged; it is the opposite case from
  ''' ERR20.
  ''' </summary>
  Public Sub ERR41(e As DataColumnChangeEventArgs)
    With e.Row
      'If Sample_Start_Depth and Sample_End_Depth are NULL, Sample_Depth_Units must be NULL.
      If String.IsNullOrEmpty(.Item("Sample_End_Depth").ToString) AndAlso String.IsNullOrEmpty(.Item("Sample_Start_Depth").ToString) AndAlso Not String.IsNullOrEmpty(.Item("Sample_Depth_Units").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Sample_Depth_Units"), EddErrors.LabSam_Depth_UnitNA)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Sample_Depth_Units"), EddErrors.LabSam_Depth_UnitNA)
      End If
    End With
  End Sub
  ''' <summary>
  ''' A unit with no result value is flagged; it complements ERR16, which requires a unit for
  ''' numeric values.
  ''' </summary>
  Public Sub ERR42(e As DataColumnChangeEventArgs)
    With e.Row
      'If Result_Value is NULL, then Result_Value_Unit must also be NULL
      If String.IsNullOrEmpty(.Item("Result_Value").ToString) AndAlso Not String.IsNullOrEmpty(.Item("Result_Value_Unit").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Result_Value_Unit"), EddErrors.LabRes_ResultValUnit_NA)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Result_Value_Unit"), EddErrors.LabRes_ResultValUnit_NA)
      End If
    End With
  End Sub

  ''' <summary>
  ''' A unit with neither a Lower_Reporting_Limit nor a Method_Detection_Limit is flagged;
  ''' Quantitation_Limit alone does not satisfy this rule, although ERR29 counts it.
  ''' </summary>
  Public Sub ERR43(e As DataColumnChangeEventArgs)
    With e.Row
      If Not String.IsNullOrEmpty(.Item("Detection_Limit_Unit").ToString) AndAlso String.IsNullOrEmpty(.Item("Lower_Reporting_Limit").ToString) AndAlso String.IsNullOrEmpty(.Item("Method_Detection_Limit").ToString) Then
        AddError(e.Row, e.Row.Table.Columns.Item("Detection_Limit_Unit"), EddErrors.LabRes_DetectLmtNA)
      Else
        RemoveError(e.Row, e.Row.Table.Columns.Item("Detection_Limit_Unit"), EddErrors.LabRes_DetectLmtNA)
      End If
    End With

  End Sub

  ''' <summary>
  ''' Fills "UNKNOWN" only when a top screen depth exists and the material is empty; since it runs
  ''' only on a Well_Screen_Material change, in practice it takes effect when the material is
  ''' cleared.
  ''' </summary>
  Public Sub GetDefaultWellScreenMaterial(e As DataColumnChangeEventArgs)
    With e.Row
      If Not String.IsNullOrEmpty(.Item("Well_Top_Screen_Depth").ToString) AndAlso String.IsNullOrEmpty(.Item("Well_Screen_Material").ToString) Then
        .Item("Well_Screen_Material") = "UNKNOWN"
      End If
    End With
  End Sub

  ''' Automatically fill characteristic_name based on characteristic_cas_rn passed to function
  Private Sub PopulateChemicalName(e As DataColumnChangeEventArgs)
    ' Looks up Characteristic_ID as a cas_rn in the package's rt_analyte table and copies the
    ' first match's chemical_name; nothing changes when the id is empty, the table is absent or no
    ' row matches.
    With e.Row
        If .IsNull("Characteristic_ID") OrElse .Item("Characteristic_ID").ToString.Length = 0 OrElse Not _efd.package.Tables.Contains("rt_analyte") Then Exit Sub
        Dim rt_analyte As Data.DataTable = _efd.package.Tables("rt_analyte")
        Dim drs() As Data.DataRow = rt_analyte.Select(String.Format("cas_rn='{0}'", .Item("Characteristic_ID").ToString.Replace("'", "''")))
        If drs.Length > 0 Then
            .Item("Characteristic_Name") = drs(0)("chemical_name")
        End If
    End With
End Sub

''' <summary>
''' Copies company_name from the first rt_company row whose company_code matches; it does nothing
''' when the code is empty or the table is absent.
''' </summary>
Private Sub PopulateCompanyName(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("company_code").ToString.Length = 0 OrElse Not _efd.package.Tables.Contains("rt_company") Then Exit Sub
            Dim rt_company As Data.DataTable = _efd.package.Tables("rt_company")
            Dim drs() As Data.DataRow = rt_company.Select(String.Format("company_code='{0}'", .Item("company_code").ToString.Replace("'", "''")))
            If drs.Length > 0 Then
                .Item("company_name") = drs(0)("company_name")
            End If
        End With
    End Sub


#Region "RunTime Populate Parent-Child Columns"

    ''' <summary>
    ''' Runs after a grid cell is edited. It finds the table behind the edited row through late
    ''' binding and sends the edit to that table's refresh routine. Table names are compared
    ''' case-insensitively, and any exception is discarded, so a failed refresh leaves the grid
    ''' unchanged without reporting anything.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Try
            Select Case CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
                Case Location_v1.TableName
                    Location_v1_Refresh(sender, e, edp)
                Case FieldCollection_v1.TableName
                    FieldCollection_v1_Refresh(sender, e, edp)
                Case LabCollection_v1.TableName
                    LabCollection_v1_Refresh(sender, e, edp)
                Case LabResult_v1.TableName
                    LabResult_v1_Refresh(sender, e, edp)
                Case WellWaterLevel_v1.TableName
                    WellWaterLevel_v1_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Purpose: To populate parent/child and child only columns
    ''' </summary>
    Private Sub Location_v1_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Passes company_name to edp.AfterCellUpdate after a company_code edit so the dependent
        ' cell is processed as well.
        Dim updatedColumn = e.Cell.Column.Key.ToLower

        If updatedColumn = "company_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("company_name"))
        End If

    End Sub
    ''' <summary>
    ''' Pairs cells whose rules depend on each other: a characteristic id edit passes the name cell,
    ''' and each of the two ERR37 inputs passes the other.
    ''' </summary>
    Private Sub FieldCollection_v1_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim updatedColumn = e.Cell.Column.Key.ToLower
        If updatedColumn = "characteristic_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
        ElseIf updatedColumn = "analytical_method_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("CrestGage_Last_Date_Checked"))
        ElseIf updatedColumn = "crestgage_last_date_checked" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID"))
        End If

    End Sub

    ''' <summary>
    ''' Sample_ID and Parent_Sample_ID edits pass the same cell back to edp.AfterCellUpdate; no
    ''' other LabCollection cell is passed.
    ''' </summary>
    Private Sub LabCollection_v1_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim updatedColumn = e.Cell.Column.Key.ToLower
        If updatedColumn = "characteristic_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
        ElseIf updatedColumn = "sample_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_ID"))
        ElseIf updatedColumn = "parent_sample_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Parent_Sample_ID"))
        End If

    End Sub
    ''' <summary>
    ''' Passes the cells whose rules read the edited column: a detect flag or result value edit
    ''' passes both Result_Value and Result_Value_Unit, and any limit edit passes
    ''' Detection_Limit_Unit, matching ERR14, ERR16, ERR42 and ERR43.
    ''' </summary>
    Private Sub LabResult_v1_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim updatedColumn = e.Cell.Column.Key.ToLower
        If updatedColumn = "analysis_date" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Date"))
        ElseIf updatedColumn = "characteristic_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
        ElseIf updatedColumn = "detect_flag" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Value_Unit"))
        ElseIf updatedColumn = "detection_limit_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Detection_Limit_Unit"))
        ElseIf updatedColumn = "lower_reporting_limit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Detection_Limit_Unit"))
        ElseIf updatedColumn = "method_detection_limit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Detection_Limit_Unit"))
        ElseIf updatedColumn = "result_value" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Value_Unit"))
        End If

    End Sub

    ''' <summary>
    ''' Handles only a characteristic_id column for this table.
    ''' </summary>
    Private Sub WellWaterLevel_v1_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim updatedColumn = e.Cell.Column.Key.ToLower
        If updatedColumn = "characteristic_id" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
        End If

    End Sub

#End Region


    ''' <Summary>
    ''' Returns ID for the sample. Creates a new ID if the sample does not exist.
    ''' </Summary>
    Public Function GetCreateSampleID(eddRow As DataRow, targetRow As DataRow) As Integer
        ' GetSampleIDFacility returns -1 when the sample is unknown both in the package and in the
        ' database; a new id is then drawn from the connection and tempFac is reset.
        Dim sampleID As Integer = GetSampleIDFacility(eddRow, targetRow)
        If sampleID = -1 Then
            sampleID = _efd.package.Connection.NewId()
            tempFac = String.Empty

        End If
        Return sampleID
    End Function

    ''' <Summary>
    ''' Checks to see whether or not the Sample_Code is bound to a sample within the database and returns the sample's ID. 
    ''' </Summary>
    Public Function GetSampleIDFacility(eddRow As DataRow, targetRow As DataRow) As Integer

        ' FieldCollection rows carry the code in Field_Sample_ID, and all other tables use
        ' Sample_ID.
        Dim Sample_Code As String = ""
        If Equals(eddRow.Table.TableName, "FieldCollection") Then
            Sample_Code = eddRow("Field_Sample_ID").ToString
        Else
            Sample_Code = eddRow("Sample_ID").ToString
        End If
        Dim facid As Object = _efd.package.Connection.FacilityId
        ' The facility id text followed by the sample code, for example facility 12 and code
        ' "MW-1" give "12MW-1"; it is kept in tempFac only when the lookup fails.
        Dim fcode As String = facid.ToString() & Sample_Code

        ' check existing sample and return if already assigned an ID
        Dim rws() As DataRow = _efd.package.Tables("dt_sample").Select(String.Format("sys_sample_code = '{0}' and facility_id = {1}", Sample_Code.Replace("'", "''"), facid))
        ' Samples already staged in the package's dt_sample table take priority over the database.
        If rws.Length > 0 Then Return rws(0)("sample_id")

        ' try to get the existing sample_id from the database. If that fails then return -1
        Dim tmp As New DataSet
        ' Queries the database for the same facility and code; the first row's sample_id is
        ' returned when present.
        _efd.package.Connection.Fill(tmp,
             "dt_sample",
             New SafeSqlString(String.Format("select sample_id from dt_sample where sys_sample_code = '{0}' and facility_id = {1}",
                               Sample_Code.Replace("'", "''"),
                               facid)))
        If tmp.Tables("dt_sample").Rows.Count > 0 Then Return tmp.Tables("dt_sample").Rows(0)("sample_id")
        tempFac = fcode
        Return -1


    End Function

    ''' <summary>
    ''' A single-entry memo for GetTestID: the last key looked up and the test_id found for it, so
    ''' consecutive rows with the same key skip the DataView filter.
    ''' </summary>
    Dim lastTestID As Integer
    Dim lastTestAlternateKey As TestAlternateKey

    ''' <Summary>
    ''' Returns the ID of the test that matches the alternate key in the EDD row. Returns -1 if the test does not exist.
    ''' </Summary>
    Public Function GetTestID(eddRow As DataRow, targetRow As DataRow) As Integer

        ' Builds the test key from the row. FieldCollection rows use Sample_Date as the analysis
        ' date and the fixed fraction "NA", and lab results use Analysis_Date and Sample_Fraction.
        ' GetCreateSampleID is called in both cases, so an unknown sample receives a new id while
        ' the key is being built.
        Dim currentKey As TestAlternateKey = New TestAlternateKey
        Dim testView As DataView

        If Equals(eddRow.Table.TableName, "FieldCollection") Then

            currentKey.sample_id = GetCreateSampleID(eddRow, targetRow)
            currentKey.analytic_method = eddRow("Analytical_Method_ID").ToString
            currentKey.analysis_date = eddRow("Sample_Date")
            currentKey.fraction = "NA"

        Else
            currentKey.sample_id = GetCreateSampleID(eddRow, targetRow)
            currentKey.analytic_method = eddRow("Analytical_Method_ID").ToString
            currentKey.analysis_date = eddRow("Analysis_Date")
            currentKey.fraction = eddRow("Sample_Fraction").ToString
        End If

        'Look at the previous alternate key. If the current alternate key matches the previous alternate key, don't waste resources getting the
        'DataView of dt_test and finding the test_id. Just use the stored test_id. 

        If Not Me.lastTestAlternateKey.Equals(currentKey) Then
            Me.lastTestAlternateKey = currentKey
            Dim sb As New StringBuilder(255)

            ' The filter expression treats a null analysis_date as 0001-01-01 and a null fraction
            ' as empty; the date is formatted to whole seconds, so 2021-05-03 10:15:30.7 is
            ' matched as #2021-05-03 10:15:30#.
            sb.Append("sample_id = '" & currentKey.sample_id & "' " & "AND " & "analytic_method = '" & currentKey.analytic_method.Replace("'", "''") & "' ")
            sb.Append(String.Format(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{0}#",
                                currentKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
            sb.Append(String.Format(" and isnull(fraction, '') = '{0}'",
                                currentKey.fraction.Replace("'", "''")))

            ' The shared DefaultView of dt_test is filtered in place, and its earlier RowFilter is
            ' put back afterwards so other users of the view see the filter they had.
            testView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            Dim _rowfilter As String = testView.RowFilter
            testView.RowFilter = sb.ToString

            ' The first matching test wins, and -1 means no test was found for the key.
            If testView.Count > 0 Then
                Me.lastTestID = testView.Item(0)("test_id")
            Else
                Me.lastTestID = -1
            End If
            testView.RowFilter = _rowfilter

        End If

        Return Me.lastTestID
    End Function

    ''' <summary>
    ''' COC_Analysis_v1 rows resolve against the package's dt_chain_of_custody table and return -1
    ''' when no row is found. Other tables check cocIds, then the database, and only COC_v1 rows get
    ''' a new id from the COC sequence when the chain is unknown; any other table returns -1.
    ''' </summary>
    Public Function GetCOCId(eddRow As DataRow) As Integer
        If eddRow.Table.TableName = "COC_Analysis_v1" Then
      Dim dr() As DataRow = _efd.package.Tables("dt_chain_of_custody").Select(String.Format("facility_id={0} and chain_of_custody='{1}'", _efd.package.Connection.FacilityId, eddRow("chain_of_custody").ToString.Replace("'", "''")))
      If dr.Length > 0 Then
        Return dr(0)("chain_of_custody_id")
      Else
        Return -1
      End If
    Else
      Dim _key As String = eddRow("chain_of_custody").ToString
      If cocIds.ContainsKey(_key) Then
        Return cocIds(_key)
      Else
        Dim _result As Object = _efd.package.Connection.ExecuteScalar(String.Format("select chain_of_custody_id from dt_chain_of_custody where facility_id={0} and chain_of_custody='{1}'", _efd.package.Connection.FacilityId, eddRow("chain_of_custody").ToString.Replace("'", "''")))
        If _result IsNot Nothing AndAlso _result IsNot DBNull.Value Then
          Return _result
        ElseIf eddRow.Table.TableName = "COC_v1" Then
          Return _efd.package.Connection.NewId(EarthSoft.Common.Data.Connection.Ids.COC_Seq)
        Else
          Return -1
        End If
      End If
      End If
    End Function

    ''' <summary>
    ''' Truncates the file date to whole minutes, for example 14:37:52.9 becomes 14:37:00; a null
    ''' date yields DBNull.
    ''' </summary>
    Public Function GetFileDate(eddRow As DataRow) As Object
        If eddRow.IsNull("file_date") Then Return DBNull.Value
        Dim dt As Date = eddRow("file_date")
        Dim dtr As New Date(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)

        Return dtr
    End Function

    ''' <summary>
    ''' Returns the result as a Double when it parses under the current culture, for example
    ''' "1.5E-3" gives 0.0015, while "&lt;5" or an empty value gives DBNull.
    ''' </summary>
    Public Function GetResultNumeric(eddRow As DataRow, targetRow As DataRow) As Object
        Dim result_value As String = eddRow("result_value").ToString
        Dim value As Double
        If Not String.IsNullOrEmpty(result_value) AndAlso Double.TryParse(result_value, value) Then
            Return value
        Else
            Return DBNull.Value
        End If
    End Function

    Public Function HasValue(eddRow As DataRow, targetRow As DataRow, columnName As String) As Boolean
        Return Not eddRow.IsNull(columnName)
    End Function

    Public Function HasWellType(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Well_SubType")
    End Function

    Public Function HasScreenMaterial(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Well_Screen_Material")
    End Function

    Public Function HasWellPurgeVolume(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Well_Purge_Volume")
    End Function

    Public Function HasLabBatchID(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Lab_Batch_ID")

    End Function

    ''' <summary>
    ''' Only a non-null, non-empty Lab_Batch_ID assigns a batch; the upper-case column name still
    ''' resolves because DataRow name lookup falls back to a case-insensitive match.
    ''' </summary>
    Public Function AssignTestBatch(eddRow As DataRow) As Boolean
        If eddRow("LAB_Batch_ID") Is DBNull.Value Then
            Return False
        ElseIf eddRow("LAB_Batch_ID").ToString.Length = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function CheckIsNumeric(eddRow As DataRow) As Object


        ' A null Result_value is not numeric, so it yields Nothing as does any text value.
        If IsNumeric(eddRow("Result_value")) Then
            Return eddRow("Result_value")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A coordinate row is created only when both coord_identifier and coord_type_code are present
    ''' and, in addition, at least one of the listed detail columns is set or rank is set; a row
    ''' with only the identifier and type is skipped.
    ''' </summary>
    Public Function Populate_dt_coordinate(eddRow As DataRow) As Boolean
        With eddRow
            If Not .IsNull("coord_identifier") AndAlso _
                Not .IsNull("coord_type_code") AndAlso _
                (Not (.IsNull("observation_date") AndAlso _
                 .IsNull("x_coord") AndAlso _
                 .IsNull("y_coord") AndAlso _
                 .IsNull("surf_elev") AndAlso _
                 .IsNull("elev_unit") AndAlso _
                 .IsNull("source_scale") AndAlso _
                 .IsNull("subcontractor_name_code") AndAlso _
                 .IsNull("horz_accuracy_value") AndAlso _
                 .IsNull("horz_accuracy_unit") AndAlso _
                 .IsNull("horz_datum_code") AndAlso _
                 .IsNull("horz_collect_method_code") AndAlso _
                 .IsNull("elev_accuracy_value") AndAlso _
                 .IsNull("elev_accuracy_unit") AndAlso _
                 .IsNull("elev_datum_code") AndAlso _
                 .IsNull("elev_collect_method_code") AndAlso _
                 .IsNull("verification_code") AndAlso _
                 .IsNull("reference_point") AndAlso _
                 .IsNull("geometric_type_code")) _
                OrElse Not .IsNull("rank")) Then Return True
            Return False
        End With
    End Function


    Public Function Populate_lnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        ' Adds an rt_analyte_detail row holding the lnapl cas_rn, three nulls and "R" in the
        ' table's column order, then returns the cas_rn for the mapped column; each call adds a
        ' row.
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() _
                                                                     {eddRow("lnapl_cas_rn"),
                                                                      DBNull.Value,
                                                                      DBNull.Value,
                                                                      DBNull.Value,
                                                                      "R"})

        Return eddRow("lnapl_cas_rn")
    End Function

    Public Function Populate_dnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        ' Same as the lnapl variant for the dnapl cas_rn.
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() _
                                                                     {eddRow("dnapl_cas_rn"),
                                                                      DBNull.Value,
                                                                      DBNull.Value,
                                                                      DBNull.Value,
                                                                      "R"})

        Return eddRow("dnapl_cas_rn")
    End Function
    Public Function MatrixClass_FIELD(eddRow As DataRow, targetRow As DataRow) As String
        ' Makes sure an rt_matrix_class row for FIELD exists, adding it once with the target row's
        ' ebatch; "FIELD" is returned even when the table is missing.
        Dim dt As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not dt Is Nothing AndAlso dt.Select(" matrix_class = 'FIELD' ").Length = 0 Then
            dt.Rows.Add({"FIELD", "FIELD", "A", targetRow("ebatch")})
        End If
        Return "FIELD"
    End Function
    Public Function SetSegmentType(eddRow As DataRow, targetRow As DataRow) As String

        ' A filled Well_Top_Screen_Depth marks the segment as "Screen"; otherwise an empty string
        ' is returned.
        If Not String.IsNullOrEmpty(eddRow("Well_Top_Screen_Depth").ToString) Then
            Return "Screen"
        Else
            Return String.Empty
        End If

    End Function

End Class
