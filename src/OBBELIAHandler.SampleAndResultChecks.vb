' Routes data-table column and row change events for lab samples, field samples, field results,
' water levels and test results to validation routines. Each column handler lowercases the changed
' column's name and runs only the checks tied to that column, so a column not listed triggers
' nothing. Unit checks are grouped: a measurement column and its unit column call the same routine
' with the same column names, so the pair is re-checked whichever side is edited. Row handlers run
' checks over the whole row after a change. The test-results row handler also stores a one-time
' text snapshot of key result fields in a dedicated column.
Partial Public Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Column-change handler for lab samples; matching on the lowercased name means "Sample_Date"
    ''' and "sample_date" reach the same branch.
    ''' </summary>
    Private Sub CheckLabSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim colNameLo = e.Column.ColumnName.ToLower
        Select Case colNameLo
            Case "sample_type_code"
                Me.ERR21(e)
            Case "parent_sample_code"
                Me.ERR21(e)
            Case "sample_date"
                Me.ERR13(e)
                ' Both sample_date and sample_time pass the same value from GetSampleDate, so
                ' editing either part re-checks the same date.
                Me.ERR31_DateTime(e, MyBase.GetSampleDate(e.Row))
            Case "sample_time"
                Me.ERR31_DateTime(e, MyBase.GetSampleDate(e.Row))
            Case "sample_source"
                Me.ERR13(e)
            Case "sys_loc_code"
                Me.ERR19(e)
            Case "sys_sample_code"
                Me.ERR13(e)
            ' Both dates share one column-level check and neither takes part in the depth or unit
            ' grouping below.
            Case "sent_to_lab_date", "sample_receipt_date"
                Me.ERR31_CheckColumn(e)
            Case "start_depth", "end_depth"
                Me.ERR32(e)
                Me.ERR34(e)
                ' An edit to start_depth, end_depth or depth_unit passes both depth columns and
                ' depth_unit, so changing only the unit still re-checks both depths against it.
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
            Case "depth_unit"
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
        End Select
    End Sub
    ''' <summary>
    ''' Runs after a lab sample row as a whole changes, adding ERR20 to the row check it shares with
    ''' field samples.
    ''' </summary>
    Private Sub LabSample_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Me.ERR20(e.Row)
        Me.Error22FieldSampleAndLabSampleCannotBothBePopulated(e)
    End Sub


    ''' <summary>
    ''' Same dispatch pattern as lab samples, but sample_date and sys_loc_code carry extra checks
    ''' here, and sample_time has no branch.
    ''' </summary>
    Private Sub CheckFieldSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim colNameLo = e.Column.ColumnName.ToLower
        Select Case colNameLo
            Case "parent_sample_code"
                Me.ERR21(e)
            Case "sample_date"
                Me.ERR04(e)
                Me.ERR31_CheckColumn(e)
                Me.ERR13(e)
            Case "sample_source"
                Me.ERR13(e)
            Case "sys_sample_code"
                Me.ERR13(e)
                Me.ERR21(e)
            Case "sample_type_code"
                Me.ERR21(e)
            Case "sys_loc_code"
                Me.ERR04(e)
                Me.ERR19(e)
                Me.ERR18(e)
            Case "sent_to_lab_date", "sample_receipt_date"
                Me.ERR31_CheckColumn(e)
            Case "start_depth", "end_depth"
                Me.ERR32(e)
                Me.ERR34(e)
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
            Case "depth_unit"
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
        End Select
    End Sub
    ''' <summary>
    ''' Field sample rows run only the row check shared with lab samples; ERR20 is not called here.
    ''' </summary>
    Private Sub FieldSample_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Me.Error22FieldSampleAndLabSampleCannotBothBePopulated(e)
    End Sub
    ''' <summary>
    ''' Column-change handler for field results; result_value runs three checks, while cas_rn and
    ''' the location and matrix columns run only EDGE_ERR01.
    ''' </summary>
    Private Sub CheckFieldResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim colNameLo = e.Column.ColumnName.ToLower
        Select Case colNameLo
            Case "cas_rn"
                Me.EDGE_ERR01(e)
            Case "detect_flag", "qualifier", "quantitation_limit"
                Me.EDGE_ERR05(e)
            Case "result_value"
                Me.EDGE_ERR01(e)
                Me.EDGE_ERR05(e)
                ' The value and unit column names are passed explicitly, so the same routine
                ' serves the detection-limit pair further down.
                Me.ERR06(e, "result_value", "result_unit")
            Case "result_unit"
                Me.EDGE_ERR01(e)
                Me.ERR06(e, "result_value", "result_unit")
            Case "sys_loc_code", "sample_matrix_code"
                Me.EDGE_ERR01(e)
            Case "result_date"
                Me.ERR31_CheckColumn(e)
                Me.ERR15(e)
            Case "start_depth", "end_depth"
                Me.ERR32(e)
                Me.ERR34(e)
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
            Case "depth_unit"
                Me.ERR06_multiple(e, New String() {"start_depth", "end_depth"}, "depth_unit")
            Case "sys_sample_code"
                Me.ERR15(e)
            Case "reporting_detection_limit", "detection_limit_unit"
                Me.ERR06(e, "reporting_detection_limit", "detection_limit_unit")
        End Select
    End Sub
    ''' <summary>
    ''' The array is rebuilt on every call; all seven measurement columns share depth_unit, so
    ''' editing any one of them, or the unit, re-runs the unit check over all seven.
    ''' </summary>
    Private Sub CheckWaterLevel_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim numberColumns As String() = New String() {"water_level_depth", "water_level_elev", "corrected_depth", "corrected_elev", "measured_depth_of_well", "lnapl_depth", "dnapl_depth"}

        Dim colNameLo = e.Column.ColumnName.ToLower
        Select Case colNameLo
            Case "water_level_depth"
                ' ERR53 gets the whole row and is also called when dry_indicator_yn changes, so
                ' either edit re-checks both values together.
                Me.ERR53(e.Row)
                Me.ERR06_multiple(e, numberColumns, "depth_unit")
            Case "water_level_elev", "corrected_depth", "corrected_elev", "measured_depth_of_well", "lnapl_depth", "dnapl_depth", "depth_unit"
                Me.ERR06_multiple(e, numberColumns, "depth_unit")
            Case "dry_indicator_yn"
                Me.ERR53(e.Row)
            Case "measurement_date"
                Me.ERR31_CheckColumn(e)
        End Select
    End Sub
    ''' <summary>
    ''' Column-change handler for test results; any edit to one of the listed key columns re-runs
    ''' the uniqueness check on the whole row.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim colNameLo = e.Column.ColumnName.ToLower
        Select Case colNameLo
            Case "sys_sample_code", "lab_anl_method_name", "total_or_dissolved", "test_type", "column_number", "cas_rn"
                Me.Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
            Case "analysis_date"
                Me.Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
                ' Besides its own checks, an analysis_date edit re-runs ERR24 for prep_date and
                ' leachate_date, the same calls made when those columns change, so the comparison
                ' is repeated whichever date is edited.
                Me.ERR08_09_10(e, "analysis_date", SampleTestRelation)
                Me.ERR31_DateTime(e, MyBase.GetAnalysisDate(e.Row))
                Me.ERR24(e, "prep_date")
                Me.ERR24(e, "leachate_date")
            Case "prep_date"
                Me.ERR08_09_10(e, "prep_date", SampleTestRelation)
                Me.ERR31_DateTime(e, MyBase.GetPrepDate(e.Row))
                Me.ERR24(e, "prep_date")
            Case "leachate_date"
                Me.ERR08_09_10(e, "leachate_date", SampleTestRelation)
                Me.ERR31_DateTime(e, MyBase.GetLeachateDate(e.Row))
                Me.ERR24(e, "leachate_date")
            Case "result_value"
                Me.ERR22(e)
                Me.ERR06_checkValColOnly(e, "result_value", "result_unit")
            Case "result_unit"
                Me.ERR06_checkValColOnly(e, "result_value", "result_unit")
            Case "detect_flag"
                Me.ERR22(e)
                Me.ERR23(e)
            Case "reporting_detection_limit", "method_detection_limit", "quantitation_limit", "detection_limit_unit"
                ' Three limit columns share detection_limit_unit; ERR23 runs only for
                ' reporting_detection_limit, so editing method_detection_limit, say, runs just the
                ' unit check.
                Dim cols As String() = New String() {"reporting_detection_limit", "method_detection_limit", "quantitation_limit"}
                Me.ERR06_multiple(e, cols, "detection_limit_unit")
                If e.Column.ColumnName.ToLower = "reporting_detection_limit" Then Me.ERR23(e)
            Case "result_type_code"
                Me.ERR22(e)
                Me.ERR23(e)
            ' These six columns are all handled by a single check, ERR25.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                Me.ERR25(e)
            Case "subsample_amount"
                Me.ERR37(e)
                Me.ERR06(e, "subsample_amount", "subsample_amount_unit")
            Case "subsample_amount_unit"
                Me.ERR06(e, "subsample_amount", "subsample_amount_unit")
            Case "final_volume"
                Me.ERR37(e)
                Me.ERR06(e, "final_volume", "final_volume_unit")
            Case "final_volume_unit"
                Me.ERR06(e, "final_volume", "final_volume_unit")
        End Select
    End Sub

    ''' <summary>
    ''' Checks run in this order after each committed change; because the snapshot write raises
    ''' RowChanged again, all four calls run a second time on that re-entry.
    ''' </summary>
    Private Sub TestResults_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Me.ERR28(e.Row)
        Me.ERR14(e)
        ' Runs on every row change, but the snapshot is written only the first time, so it keeps
        ' the values the row was first committed with.
        Me.MemorializeOriginalVals(e.Row, "memorialization_do_not_populate")
        Me.Error40UniquePkAcrossTestResultsAndTestResultsQc(e.Row)
    End Sub
    ''' <summary>
    ''' Builds a pipe-separated label:value text from seven result columns, e.g.
    ''' Chem:X|Detect:Y|Result:5|Unit:mg/l|MDL:1|RDL:2|QL:3; each named column must exist in the
    ''' row, or the DataRow indexer throws.
    ''' </summary>
    Private Sub MemorializeOriginalVals(ByVal row As DataRow, ByVal col As String)
        Dim memorializedValue As String = String.Format("Chem:{0}|Detect:{1}|Result:{2}|Unit:{3}|MDL:{4}|RDL:{5}|QL:{6}",
                row("chemical_name"),
                row("detect_flag"),
                row("result_value"),
                row("result_unit"),
                row("method_detection_limit"),
                row("reporting_detection_limit"),
                row("quantitation_limit"))
        ' Write only when the stored text is null, so later edits keep the original values.
        ' Setting a column outside an edit raises RowChanged again, so this handler re-enters
        ' once, finds the text set, and stops there.
        If row.IsNull(col) Then row(col) = memorializedValue
    End Sub

End Class
