' Stand-in for the host's handler base class, its error codes and the types the handler only
' declares.
Namespace EarthSoft.EDP

    ''' <summary>
    ''' The base of a format's custom handler. It keeps the codes each cell holds and shows them
    ''' as the cell's column error text.
    ''' </summary>
    Public MustInherit Class EddCustomHandler

        Private ReadOnly _cellErrors As New Dictionary(Of (DataRow, DataColumn), List(Of EddErrors))

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        ''' <summary>
        ''' The base text of a code: its name.
        ''' </summary>
        Public Overridable Function ErrorMessage(err As EddErrors) As String
            Return err.ToString
        End Function

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Protected Sub AddError(row As DataRow, column As DataColumn, err As EddErrors)
            Dim codes As List(Of EddErrors) = CellErrors(row, column)
            If Not codes.Contains(err) Then codes.Add(err)
            row.SetColumnError(column, String.Join(" ", codes.Select(AddressOf ErrorMessage)))
        End Sub

        Protected Sub RemoveError(row As DataRow, column As DataColumn, err As EddErrors)
            Dim codes As List(Of EddErrors) = CellErrors(row, column)
            codes.Remove(err)
            row.SetColumnError(column, String.Join(" ", codes.Select(AddressOf ErrorMessage)))
        End Sub

        Private Function CellErrors(row As DataRow, column As DataColumn) As List(Of EddErrors)
            Dim codes As List(Of EddErrors) = Nothing
            If Not _cellErrors.TryGetValue((row, column), codes) Then
                codes = New List(Of EddErrors)
                _cellErrors.Add((row, column), codes)
            End If
            Return codes
        End Function

    End Class

    ''' <summary>
    ''' The error codes the handler names.
    ''' </summary>
    Public Enum EddErrors
        ResVal_Unit_Miss
        LocSub_Type_Miss
        LocWell_SubType_Miss
        Loc_Sur_Elev_Unit_Miss
        LabRes_Date_Mis
        LabRes_DetLmt_Miss
        LocWell_Top_Screen_Miss
        LocWell_Depth_Units_Miss
        LocWell_StickupUnit_Miss
        LocSta_ID_Exist
        SamSta_DepthEnd_Miss
        SamSta_DepthStart_Miss
        SamSta_Compos_Miss
        LabRes_Detect_Miss
        LabRes_Result_Miss
        LabRes_ResvalUnid_Miss
        LabSam_ParentId_Chk
        LabSam_ParentReq
        LabSam_Depth_EndMis
        LabSam_Depth_UnitMis
        LabSam_PurgeVolMis
        LabSam_PurgeVolUnitmis
        LabSam_CollectMethMis
        LabSam_ID_Mis
        LabRes_AnaDate_Mis
        LabRes_PrepLeaDate_Mis
        LabRes_RepRes_N_chk
        LabRes_LowerDetLmt_Miss
        LabRes_DetLimUnit_Miss
        LabRes_BatchType_mis
        WWL_Measur_MisElev
        WWL_Elevation_Miss
        WWL_Depth_MPMiss
        WWL_Water_UnitMiss
        WWL_Water_NA
        LabRes_ResVal_Clist
        LabRes_Crest_Miss
        LabSta_ID_Mis
        LabSam_CollectMeth_NA
        LabSta_ID_Req
        LabSam_Depth_UnitNA
        LabRes_ResultValUnit_NA
        LabRes_DetectLmtNA
    End Enum

    Public Class EddRelation
    End Class

End Namespace

Namespace EarthSoft.EDP.Checks

    Public Class Result
    End Class

End Namespace
