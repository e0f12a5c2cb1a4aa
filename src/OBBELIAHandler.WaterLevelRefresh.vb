' Re-runs edp.AfterCellUpdate on related cells of the same grid row after an inline edit, so that
' cells that depend on one another are processed together. Each routine reads the edited cell from
' e, matches its lowercased column key and passes the sibling cells to edp.AfterCellUpdate by
' column key. Arguments are typed Object, so these calls are late-bound.
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.Common
Imports EarthSoft.EDP.GIS
Imports System.Windows.Forms.DataVisualization.Charting
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Drawing

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region "Inline-Edit Refresh Functions"

    ''' <summary>
    ''' Depth and dry indicator trigger each other plus the unit. The other depth and elevation
    ''' columns trigger only the unit. A unit change triggers every depth and elevation column but
    ''' not the dry indicator.
    ''' </summary>
    Private Sub WaterLevel_Refresh(sender As Object, e As Object, edp As Object)
        Dim columnKey = e.Cell.Column.Key.ToLower

        If columnKey = "water_level_depth" OrElse columnKey = "dry_indicator_yn" Then
            ' The edited cell is itself passed again, so editing water_level_depth makes three
            ' calls, one of them on that same cell.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dry_indicator_yn"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        ElseIf columnKey = "water_level_elev" OrElse columnKey = "corrected_depth" OrElse columnKey = "corrected_elev" _
            OrElse columnKey = "measured_depth_of_well" OrElse columnKey = "lnapl_depth" OrElse columnKey = "dnapl_depth" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        ElseIf columnKey = "depth_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("corrected_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("corrected_elev"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("measured_depth_of_well"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lnapl_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dnapl_depth"))
        End If
    End Sub

    ''' <summary>
    ''' Value and unit trigger each other, and edits to any other column cause no calls.
    ''' </summary>
    Private Sub LocationParameter_Refresh(sender As Object, e As Object, edp As Object)
        Dim columnKey = e.Cell.Column.Key.ToLower
        If columnKey = "parameter_value" OrElse columnKey = "parameter_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parameter_value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parameter_unit"))
        End If
    End Sub

#End Region

End Class
