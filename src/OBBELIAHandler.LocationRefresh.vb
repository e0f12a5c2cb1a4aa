Imports EarthSoft.EDP
Imports EarthSoft.Common.Logging
Imports EarthSoft.Common.Extensions.List

Imports EarthSoft.Common.Extensions.DataTable

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region "Event Handlers"
    ''' <summary>
    ''' Parameters are typed Object, so every member access here is late-bound and a misspelled
    ''' member fails only when the event fires.
    ''' </summary>
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' Keys are lowercased before matching, so each Case label must be written in lower case or
        ' it never matches; columns not listed trigger no refresh.
        Select Case e.Cell.Column.Key.ToLower

            'LOAD_DATUM TABLE
            Case "datum_value", "datum_unit"
                ' Both cells of the value/unit pair are re-checked, including the one just edited,
                ' so they are validated together before the start date.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

            Case "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

                'LOAD ELEVATION_ACCURACY
            Case "elev_accuracy_value", "elev_accuracy_unit"
                ' Coordinate type and identifier are refreshed first, then the changed pair
                ' itself; the elevation, horizontal accuracy and coordinate cases follow the same
                ' order.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                'May need to change this to coord_identifier depending on how we need to handle coordinate integration 
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_unit"))

                'LOAD HOR_ACCURACY
            Case "horz_accuracy_value", "horz_accuracy_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                'May need to change this to coord_identifier depending on how we need to handle coordinate integration 
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_unit"))

                'LOAD LOCATION

            Case "observation_date", "source_scale", "subcontractor_name_code", "horz_datum_code", "horz_collect_method_code", "elev_datum_code", "elev_collect_method_code", "verification_code", "reference_point", "geometric_type_code", "rank"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                'May need to change this to coord_identifier depending on how we need to handle coordinate integration
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))

            Case "surf_elev", "elev_unit"
                'Load_ELEVATION
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                'May need to change this to coord_identifier depending on how we need to handle coordinate integration 
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("surf_elev"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_unit"))

            Case "total_depth", "depth_to_bedrock", "depth_to_top_of_screen", "depth_to_bottom_of_screen", "top_casing_elev"
                ' Any depth value refreshes the shared unit, and the unit case below refreshes
                ' every depth value; a new depth column needs adding to both lists.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            Case "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_bedrock"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_bottom_of_screen"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("top_casing_elev"))

                'LOAD COORDINATES
            Case "x_coord", "y_coord"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                'May need to change this to coord_identifier depending on how we need to handle coordinate integration 
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("x_coord"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("y_coord"))

        End Select


    End Sub

#End Region


End Class
