' Routes an edit in a field-result, field-sample or lab-sample grid row to re-validation of the
' cells in that row that depend on the edited column. Each handler lowercases the edited column's
' key, picks a case from it, and passes the dependent cells one at a time to edp.AfterCellUpdate
' with the same sender. All parameters are Object, so the cell, row and AfterCellUpdate members
' are bound at run time. A column with no case does nothing.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Infragistics.Shared
Imports System.Security.AccessControl
Imports Microsoft.Identity.Client
Imports System.Security.Cryptography.X509Certificates

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler



    ''' <summary>
    ''' Editing one of the listed field-result columns re-validates the cells in the same row that
    ''' depend on it. Any other column triggers nothing.
    ''' </summary>
    Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim columnKey As Object
        ' Lowercasing makes the match case-insensitive, so a key of "CAS_RN" still selects the
        ' first case.
        columnKey = e.Cell.Column.Key.ToLower

        Select Case columnKey
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "sys_loc_code", "result_unit", "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "detect_flag", "qualifier", "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            ' The limit and its unit are re-validated together whichever of the two was edited, so
            ' each is checked against the other's current value.
            Case "reporting_detection_limit", "detection_limit_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

        End Select


    End Sub
    Private Sub FieldSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim columnKey As Object
        columnKey = e.Cell.Column.Key.ToLower
        Select Case columnKey
            ' A new sample type re-validates the location and the parent sample code, but not the
            ' type cell itself.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            ' Editing any one depth column re-checks all three, the edited cell included; for
            ' example, changing end_depth re-validates start_depth, end_depth and depth_unit.
            Case "start_depth", "end_depth", "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select

    End Sub
    Private Sub LabSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim columnKey As Object
        columnKey = e.Cell.Column.Key.ToLower
        Select Case columnKey
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            ' Date and time re-validate each other, so a change to either one re-checks the pair.
            ' Only a date edit also re-checks sys_sample_code.
            Case "sample_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_time"))
            Case "sample_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
            Case "sample_source"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "start_depth", "end_depth", "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select

    End Sub
End Class
