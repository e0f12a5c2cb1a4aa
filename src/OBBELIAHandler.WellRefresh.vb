Imports EarthSoft.EDP
Imports System
Imports System.Drawing
Imports System.Net.Http
Imports System.Windows.Forms
Imports WinForm = System.Windows.Forms
Imports Newtonsoft.Json
Imports EarthSoft.Common
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinTree
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinStatusBar
Imports Infragistics.Win.UltraWinTabControl
Imports Infragistics.Win.UltraWinEditors
Imports EarthSoft.EDP.Classes
Imports EarthSoft.EDP.EDPSDK
Imports log4net

Partial Public Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Private Methods"

    ''' <summary>
    ''' Parameters are typed As Object, so e.Cell and edp.AfterCellUpdate are resolved only at run
    ''' time. A wrong member name fails only when the handler runs. Columns not matched by any
    ''' branch below trigger no refresh at all.
    ''' </summary>
    Private Sub Well_Refresh(sender As Object, e As Object, edp As Object)
        'Called after CellUpdate to fire an event for refreshing the row after editing.
        'If the datum_value cell is edited set the refresh column to datum_value so the datum_unit cell gets refreshed
        'If the datum_unit is edited set the refresh column to datum_unit so the datum_value cell gets refreshed
        'If none are the target edit, then set the refresh column to datum_start_date as a default. 
        'This is used mostly for logging edits to the audit table.
        Dim strColName = e.Cell.Column.Key.ToLower
        ' The key is lowercased before comparing, so a column key in any case matches these
        ' lowercase names.
        If strColName = "datum_value" OrElse strColName = "datum_unit" Then
            ' Both cells of the pair are refreshed, including the one just edited, so either edit
            ' re-runs the update for its partner.
            edp.AfterCellUpdate(
                    sender,
                    e.Cell.Row.Cells.Item(
                    "datum_value"))
            edp.AfterCellUpdate(
                    sender,
                    e.Cell.Row.Cells.Item(
                    "datum_unit"))
            edp.AfterCellUpdate(
                    sender,
                    e.Cell.Row.Cells.Item(
                    "datum_start_date"))

        ElseIf strColName = "step_or_linear" OrElse strColName = "datum_collection_method_code" OrElse strColName = "datum_desc" Then
            ' These datum fields have no partner cell, so only datum_start_date is refreshed for
            ' them.
            edp.AfterCellUpdate(
                    sender,
                    e.Cell.Row.Cells.Item(
                    "datum_start_date"))

        ElseIf strColName = "depth_unit" OrElse strColName = "depth_of_well" Then
            ' Here the unit is refreshed before the value, unlike the other pairs.
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "depth_unit"))
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "depth_of_well"))

        ElseIf strColName = "stickup_height" OrElse strColName = "stickup_unit" Then
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "stickup_height"))
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "stickup_unit"))

        ElseIf strColName = "sump_length" OrElse strColName = "sump_unit" Then
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "sump_length"))
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "sump_unit"))

        ElseIf strColName = "pump_capacity" OrElse strColName = "pump_unit" Then
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "pump_capacity"))
            edp.AfterCellUpdate(
                     sender,
                     e.Cell.Row.Cells.Item(
                    "pump_unit"))

        End If
    End Sub

#End Region

End Class
