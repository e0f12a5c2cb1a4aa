' Re-runs edp's AfterCellUpdate on a grid row's start_depth, end_depth and depth_unit cells when
' any one of them changes, and likewise on inner_diameter, outer_diameter and diameter_unit.
Imports EarthSoft.EDP
Imports Infragistics.Win
Imports log4net

Partial Public Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Tab"
    Private Sub WellConstruction_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        'Call the grid EventHandler functions.
        Dim columnKey As Object = e.Cell.Column.Key.ToLower

        ' The key is lowercased first, so "Start_Depth" also matches; a change in any other column
        ' calls nothing.
        If columnKey = "start_depth" OrElse columnKey = "end_depth" OrElse columnKey = "depth_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

        ElseIf columnKey = "inner_diameter" OrElse columnKey = "outer_diameter" OrElse columnKey = "diameter_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("inner_diameter"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("outer_diameter"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("diameter_unit"))
            Exit Sub
        End If

    End Sub

#End Region

End Class
