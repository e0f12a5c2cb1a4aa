' Runs column-level and row-level validation checks for the QC test results, location, well, well
' construction, downhole point, test batch and validated test results tables of this handler's
' partial class. Each Check..._v1 method has the DataColumnChangeEventArgs signature of a
' DataTable column-change handler. It lowers the changed column's name, picks the matching case
' and calls the shared ERR routines with the event or its row. The RowChanged methods have the
' DataRowChangeEventArgs signature and run checks on the whole row. Columns that belong together,
' such as a value and its unit, sit in the same case, so editing either one re-runs the same pair
' check.
Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region "CheckValue"

#Region "CheckValue TestResultsQC - v1 & v2"
    ''' <summary>
    ''' Handles a column edit on a QC result row. Every date case passes SampleToResultsQc to
    ''' ERR08_09_10, while the validated-results handler below passes Smp_TrsVal and only for
    ''' analysis_date.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' The case labels are lower case and the name is lowered first, so a column whose name
        ' differs only in case still matches. Any column not listed falls through with no check.
        Select Case e.Column.ColumnName.ToLower
            ' Editing any of these key columns, or analysis_date below, re-runs
            ' Error40UniquePkAcrossTestResultsAndTestResultsQc on the whole row, so the key is
            ' re-checked whichever part of it changes.
            Case "sys_sample_code", "lab_anl_method_name", "total_or_dissolved", "test_type", "column_number", "cas_rn"
                Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
            ' An analysis_date edit also runs ERR24 for prep_date and leachate_date. Those two
            ' columns are therefore re-checked when analysis_date changes, not only when they are
            ' edited themselves.
            Case "analysis_date"
                Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
                ERR08_09_10(e, e.Column.ColumnName, SampleToResultsQc)
                ' Each date case gives ERR31_DateTime the value read back from the row by the
                ' matching Get...Date helper, not the raw event value.
                ERR31_DateTime(e, GetAnalysisDate(e.Row))
                ERR24(e, "prep_date") ' 2.0 added
                ERR24(e, "leachate_date") ' 2.0 added
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, SampleToResultsQc)

                ERR31_DateTime(e, GetPrepDate(e.Row))
                ERR24(e, "prep_date") ' 2.0 added
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, SampleToResultsQc)
                ERR31_DateTime(e, GetLeachateDate(e.Row))
                ERR24(e, "leachate_date") ' 2.0 added
            ' result_value runs ERR22 and then the pair check against result_unit. result_unit
            ' runs only the pair check, and both use ERR06_checkValColOnly rather than ERR06.
            Case "result_value"
                ERR22(e) ' 2.0 added
                ERR06_checkValColOnly(e, "result_value", "result_unit")
            Case "result_unit"
                ERR06_checkValColOnly(e, "result_value", "result_unit")
            ' subsample_amount and final_volume each run ERR37 before their own value/unit pair
            ' check. Their unit columns run only the pair check.
            Case "subsample_amount"
                ERR37(e) 'derived from 1.0.3
                ERR06(e, "subsample_amount", "subsample_amount_unit")

            Case "subsample_amount_unit"
                ERR06(e, "subsample_amount", "subsample_amount_unit")
            Case "final_volume"
                ERR37(e) 'derived from 1.0.3
                ERR06(e, "final_volume", "final_volume_unit")
            Case "final_volume_unit"
                ERR06(e, "final_volume", "final_volume_unit")
            ' detect_flag and result_type_code both run ERR22 and ERR23. result_value runs only
            ' ERR22, and reporting_detection_limit runs only ERR23.
            Case "detect_flag" ' 2.0 added
                ERR22(e) ' 2.0 added
                ERR23(e) ' 2.0 added
            Case "reporting_detection_limit" ' 2.0 added
                ERR23(e)

                ' The three limit columns share detection_limit_unit. All four names therefore
                ' pass the same full array, so editing the unit re-checks every limit against it.
                ERR06_multiple(e, New String() {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")

            Case "result_type_code" ' 2.0 added
                ERR22(e) ' 2.0 added
                ERR23(e) ' 2.0 added
            Case "method_detection_limit", "detection_limit_unit", "quantitation_limit" ' 2.0 added
                ERR06_multiple(e, New String() {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")
            ' ERR30 also runs in TestResultsQC_RowChanged, so it fires on this cell edit and again
            ' on row change.
            Case "qc_original_conc" ' 2.0 added
                ERR30(e.Row)
            Case "qc_spike_recovery", "qc_dup_spike_recovery" ' 2.0 added
                ERR07(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor" ' 2.0 added
                ERR25(e)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the row checks in a fixed order: ERR28, ERR30 and ERR14, then MemorializeOriginalVals
    ''' into the memorialization_do_not_populate column, and the cross-table key check last.
    ''' </summary>
    Private Sub TestResultsQC_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ERR28(e.Row)

        ERR30(e.Row) ' 2.0 added
        ERR14(e)

        MemorializeOriginalVals(e.Row, "memorialization_do_not_populate")
        Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
    End Sub
#End Region
#Region "CheckValue Location - v1 & v2"
    ''' <summary>
    ''' Handles a column edit on a location row. Most cases call ERR01 before any pair or date
    ''' check.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            ' Every datum column runs ERR27. The value, unit and descriptive datum columns add the
            ' datum_value/datum_unit pair check, while datum_start_date adds the date check
            ' instead.
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e) ' only datum_start_date is required
                ERR06(e, "datum_value", "datum_unit")
            Case "datum_start_date"
                ERR27(e)
                ERR31_CheckColumn(e) 'changed from single column to both datums
            ' These descriptive columns run only ERR01.
            Case "coord_type_code", "coord_identifier", "source_scale", "subcontractor_name_code", _
                "horz_datum_code", "horz_collect_method_code", "elev_datum_code", "elev_collect_method_code", _
                "verification_code", "reference_point", "geometric_type_code", "rank"
                ERR01(e)
            Case "observation_date"
                ERR01(e)
                ERR31_CheckColumn(e)
            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR01(e)
                ERR06(e, "elev_accuracy_value", "elev_accuracy_unit")
            Case "horz_accuracy_value", "horz_accuracy_unit"
                ERR01(e)
                ERR06(e, "horz_accuracy_value", "horz_accuracy_unit")
            Case "surf_elev", "elev_unit"
                ERR01(e)
                ERR06(e, "surf_elev", "elev_unit")
            ' depthCols omits depth_unit because depth_unit is the shared unit argument. Because
            ' the case lists depth_unit, a unit edit re-checks all five depth values against it.
            Case "total_depth", "depth_unit", "depth_to_bedrock", "depth_to_top_of_screen", "depth_to_bottom_of_screen", "top_casing_elev"
                Dim depthCols = New String() {"total_depth", "depth_to_bedrock", "depth_to_top_of_screen", "depth_to_bottom_of_screen", "top_casing_elev"}
                ERR06_multiple(e, depthCols, "depth_unit")
            ' Either coordinate runs ERR01 and then ERR05.
            Case "x_coord", "y_coord" 'per discussion 1/2012
                ERR01(e)
                ERR05(e)
        End Select
    End Sub
#End Region
#Region "CheckValue Well - v1 & v2"
    ''' <summary>
    ''' The datum cases match CheckLocation_v1, so datum columns are checked the same way on both
    ''' tables.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e) ' only datum_start_date is required
                ERR06(e, "datum_value", "datum_unit")
            Case "datum_start_date"
                ERR27(e)
                ERR31_CheckColumn(e) 'changed from single column to both datums
            Case "installation_date", "construct_start_date", "construct_complete_date" 'standard checks
                ERR31_CheckColumn(e)
            ' depth_of_well and depth_unit run the row-level ERR52 and ERR54 on e.Row before their
            ' pair check.
            Case "depth_unit", "depth_of_well"
                ERR52(e.Row)
                ERR54(e.Row)
                ERR06(e, "depth_of_well", "depth_unit")
            Case "stickup_height", "stickup_unit" 'standard checks
                ERR06(e, "stickup_height", "stickup_unit")
            Case "sump_length", "sump_unit" 'standard checks
                ERR06(e, "sump_length", "sump_unit")
            Case "pump_capacity", "pump_unit" 'standard checks
                ERR06(e, "pump_capacity", "pump_unit")

        End Select
    End Sub
#End Region
#Region "CheckValue Well_constr - v1 & v2"
    ''' <summary>
    ''' Handles a column edit on a well construction row. Each value/unit group is listed so that
    ''' editing the unit re-checks every value that uses it.
    ''' </summary>
    Private Sub CheckWellConstruction_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            ' start_depth, end_depth and their shared depth_unit each run the required-column
            ' check, ERR32 and the two-value unit check. Changing any one of them re-evaluates the
            ' whole interval.
            Case "start_depth", "end_depth", "depth_unit"
                ErrorStartEndAndDepthAreRequired(e)
                ERR32(e)
                ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
            Case "inner_diameter", "outer_diameter", "diameter_unit"
                ERR06_multiple(e, New String() {"inner_diameter", "outer_diameter"}, "diameter_unit")
            Case "thickness", "thickness_unit"
                ERR06(e, "thickness", "thickness_unit")
            Case "slot_size", "slot_size_unit"
                ERR06(e, "slot_size", "slot_size_unit")
            Case "perf_length", "perf_length_unit"
                ERR06(e, "perf_length", "perf_length_unit")
        End Select
    End Sub
#End Region
#Region "CheckValue Downhole_pnt - v2"
    ''' <summary>
    ''' Only the param_value/param_unit pair is checked. Every other column passes through
    ''' unchanged.
    ''' </summary>
    Private Sub CheckDownholePoint_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "param_value", "param_unit"
                ERR06(e, "param_value", "param_unit")
        End Select
    End Sub
#End Region

#Region "CheckValue TestBatch - v1 & v2"
    ''' <summary>
    ''' Test batch rows get only row-level checks: ERR_OrphanRow first, then ERR14.
    ''' </summary>
    Private Sub CheckTestBatch_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ERR_OrphanRow(e)
        ERR14(e)
    End Sub
#End Region
#Region "CheckValue TestResults - v1 & v2"
    ''' <summary>
    ''' Mirrors CheckTestResultsQC_v1 for validated results, but without the cross-table key check.
    ''' prep_date and leachate_date here run only the date and ERR24 checks, with no ERR08_09_10.
    ''' </summary>
    Private Sub CheckTestResultsVal_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ERR08_09_10(e, "analysis_date", Smp_TrsVal)
                ERR31_DateTime(e, GetAnalysisDate(e.Row))
                ERR24(e, "prep_date") ' 2.0 added
                ERR24(e, "leachate_date") ' 2.0 added
            Case "prep_date"
                ERR31_DateTime(e, GetPrepDate(e.Row))
                ERR24(e, "prep_date") ' 2.0 added
            Case "leachate_date"
                ERR31_DateTime(e, GetLeachateDate(e.Row))
                ERR24(e, "leachate_date") ' 2.0 added
            Case "interpreted_qualifiers" 'Does not need a check value because has Val_Qual_List set to itself
                ERR55(e)
            Case "validator_qualifiers" 'Does not need a check value because has Val_Qual_List set to itself
                ERR55(e)
            Case "result_value"
                ERR22(e) ' 2.0 added
                ERR06_checkValColOnly(e, "result_value", "result_unit")
            Case "result_unit"
                ERR06_checkValColOnly(e, "result_value", "result_unit")
            Case "detect_flag" ' 2.0 added
                ERR22(e) ' 2.0 added
                ERR23(e) ' 2.0 added
            Case "reporting_detection_limit" ' 2.0 added
                ERR23(e)
                ' Shares the full three-limit array with the case below, so any of the four
                ' columns re-checks all limits against detection_limit_unit.
                ERR06_multiple(e, New String() {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")
            Case "method_detection_limit", "detection_limit_unit", "quantitation_limit"
                ERR06_multiple(e, New String() {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")
            Case "result_type_code" ' 2.0 added
                ERR22(e) ' 2.0 added
                ERR23(e) ' 2.0 added
        End Select
    End Sub

    ''' <summary>
    ''' TestResultsVal rows run only ERR14 at row level. The per-column checks above handle the rest.
    ''' </summary>
    Private Sub TestResultsVal_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ERR14(e)
    End Sub
#End Region

#End Region
End Class
