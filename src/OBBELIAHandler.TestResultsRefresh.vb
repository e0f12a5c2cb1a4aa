Imports EarthSoft.EDP

Partial Public Class OBBELIAHandler

    Inherits EddCustomHandler

#Region "TestResults Events"

    ''' <summary>
    ''' Arguments are typed Object, so e.Cell and edp.AfterCellUpdate are bound late and a missing
    ''' member fails only at run time.
    ''' </summary>
    Private Sub TestResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' Keys are lowercased so the checks below match only against lowercase literals.
        Dim col = e.Cell.Column.Key.ToLower

        'Logic for when Simple Parameter is changed
        'Resets Analyte, CAS, and Test Type to default values
        If col = "sys_sample_code" OrElse col = "lab_anl_method_name" OrElse col = "total_or_dissolved" OrElse col = "test_type" OrElse col = "column_number" OrElse col = "cas_rn" Then

            ' Any of these identifying columns re-runs the sys_sample_code check, which
            ' revalidates the rest of them.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code")) ' reset others and reset fraction

        ElseIf (col = "result_value") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit")) ' make equal

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag")) ' reset qc_code and detect_flag

        ElseIf (col = "result_unit") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value")) ' map_eql to epa if changed. make equal

        ElseIf (col = "result_type_code") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag")) ' reset detect_flag


        ElseIf (col = "reporting_detection_limit") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag")) ' reset detect_flag
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit")) 'reset detection_limit_unit

        ElseIf (col = "analysis_location") Then
            ' A change of analysis location re-checks all five lab-related columns on the same
            ' row.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code")) ' reset lab_name_code
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level")) ' reset qc_level to blank

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id")) ' reset lab_sample_id to blank

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code")) ' reset lab_matrix_code for lab sample warning

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor")) ' reset dilution_factor for lab sample warning

        ElseIf (col = "analysis_date") Then
            ' Editing the analysis date re-checks the sample date so the two dates are compared
            ' again.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date")) ' make equal with sample date
        ElseIf (col = "leachate_date") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
        ElseIf (col = "prep_date") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))

        ElseIf (col = "method_detection_limit" OrElse col = "quantitation_limit") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

        ElseIf (col = "detection_limit_unit") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))

        ElseIf (col = "subsample_amount" OrElse col = "subsample_amount_unit") Then
            ' Both columns of the pair are re-checked, including the one just edited, so each
            ' check sees the other's new value.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))

        ElseIf (col = "final_volume" OrElse col = "final_volume_unit") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))

        End If


    End Sub

#End Region

End Class
