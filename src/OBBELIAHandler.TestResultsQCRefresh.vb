' Keeps related cells of a test-results QC grid row in step: when one cell is edited, the
' after-update handling is re-run on the cells that depend on it in the same row. The handler
' picks the cells from the edited column's key and passes each one, with the original sender, to
' the supplied object's AfterCellUpdate. e and edp are typed Object, so Cell, Row and
' AfterCellUpdate are resolved at run time.
Imports OBBELIA.Constants
Imports OBBELIA.Enums
Imports OBBELIA.ImportFileDefinitions
Imports System.Data.OleDb

Partial Public Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Private Handlers"

#Region "Test_Results_QC"

    ''' <summary>
    ''' e must expose Cell.Column.Key and Cell.Row.Cells. Dependent cells are refreshed one at a
    ''' time, in the order written.
    ''' </summary>
    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased so the comparisons below match whatever case the grid uses for
        ' column keys.
        Dim col As Object = e.Cell.Column.Key.ToLower

        ' Only the first matching case runs. There is no Case Else, so edits to unlisted columns
        ' refresh nothing.
        Select Case True

            Case col = "sys_sample_code",
            col = "lab_anl_method_name",
            col = "total_or_dissolved",
            col = "test_type",
            col = "column_number",
            col = "cas_rn"

                ' Any of these six columns routes to the single sys_sample_code cell, so one
                ' refresh there covers all of them.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))

            Case col = "result_value"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))

            Case col = "result_unit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))

            Case col = "result_type_code"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case col = "reporting_detection_limit"

                ' The unit is refreshed before detect_flag.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case col = "analysis_location"

                ' One edit here fans out to five lab-related cells.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

            Case col = "analysis_date"

                ' The date cases chain downward: leachate to prep, prep to analysis, analysis to
                ' sample date.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_date"))

            Case col = "leachate_date"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))

            Case col = "prep_date"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))

            Case col = "result_error_delta"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_original_conc"))

            Case col = "method_detection_limit", col = "quantitation_limit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

            Case col = "detection_limit_unit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))

            Case col = "subsample_amount", col = "subsample_amount_unit"

                ' Both cells of the pair are refreshed, including the one just edited.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))

            Case col = "final_volume", col = "final_volume_unit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))

        End Select

    End Sub

#End Region


#End Region

End Class
