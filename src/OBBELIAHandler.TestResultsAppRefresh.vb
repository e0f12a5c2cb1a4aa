' When one result cell changes, this asks the EDP object to rerun its after-update handling on
' related cells in the same row, so those cells are processed again.
Imports EarthSoft.Common.EDP

Partial Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub TestResultsApp_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased, so column matching ignores case; any column not listed below does
        ' nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case Is = "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case Is = "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case Is = "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' This case refreshes the same two cells as result_type_code.
            Case Is = "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
        End Select
    End Sub


End Class
