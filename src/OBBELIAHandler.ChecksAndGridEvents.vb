' Validates the handler's rows as cells change and routes grid cell edits to per-table refresh
' routines. Each check adds or removes one numbered error pattern on a single column of the row.
' ERR52 and ERR54 pair depth_unit with depth_of_well. ERR53 defaults and requires
' dry_indicator_yn, and EDGE_ERR01 compares result values with action-level warning limits,
' converting units first when they differ. The ERR checks return early while IsLoading is set or
' the row is detached. Grid_AfterCellUpdate works out which table the edited row belongs to and
' calls that table's refresh routine, swallowing any exception.
#Region "Imports"
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports log4net
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
#End Region

Partial Public Class OBBELIAHandler
#Region "Variables"
    Inherits EddCustomHandler

    'tabs

#End Region

#Region "Errors and Checks"

    ''' <summary>
    ''' Puts Pattern52 on depth_unit when a unit is given but depth_of_well is null or empty, and
    ''' clears it otherwise. OrElse short-circuits, so IsNullOrEmpty never receives DBNull.
    ''' </summary>
    Private Sub ERR52(row As DataRow)
        If IsLoading Then Exit Sub
        If row.RowState = DataRowState.Detached Then Exit Sub
        If row.IsNull("depth_unit") = False AndAlso (row.IsNull("depth_of_well") OrElse String.IsNullOrEmpty(row("depth_of_well"))) Then
            AddError(row, row.Table.Columns("depth_unit"), EddErrors.Pattern52)
        Else
            RemoveError(row, row.Table.Columns("depth_unit"), EddErrors.Pattern52)
        End If
    End Sub

    ''' <summary>
    ''' Puts Pattern54 on the same depth_unit column when a depth is present but the unit is null or
    ''' empty. Depth is tested only for null, so an empty-string depth still counts as present here.
    ''' </summary>
    Private Sub ERR54(row As DataRow)
        If IsLoading Then Exit Sub
        If row.RowState = DataRowState.Detached Then Exit Sub
        If row.IsNull("depth_of_well") = False AndAlso (row.IsNull("depth_unit") OrElse String.IsNullOrEmpty(row("depth_unit"))) Then
            AddError(row, row.Table.Columns("depth_unit"), EddErrors.Pattern54)
        Else
            RemoveError(row, row.Table.Columns("depth_unit"), EddErrors.Pattern54)
        End If
    End Sub

    ''' <summary>
    ''' Runs the qualifier check only for rows that are attached and not being bulk-loaded.
    ''' </summary>
    Private Sub ERR55(e As DataColumnChangeEventArgs)
        If IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        VerifyQualifiers(e)
    End Sub


    ''' <summary>
    ''' Can only clear Pattern69. When resultChecker reports the row as invalid, any error already
    ''' on the cell stays as it is.
    ''' </summary>
    Private Sub VerifyQualifiers(e As DataColumnChangeEventArgs)
        Dim isValid As Boolean = resultChecker.VerifyQualifiers(e)
        If isValid Then
            'clear error
            Me.RemoveError(e.Row, e.Column, EddErrors.Pattern69)
        End If

    End Sub
    ''' <summary>
    ''' Treats DBNull and an empty string alike as having no value. IsNull is tested first so that
    ''' the string test never sees DBNull.
    ''' </summary>
    Private Function ColHasValue(row As DataRow, colName As String) As Boolean
        If row.IsNull(colName) Then Return False
        If String.IsNullOrEmpty(row(colName)) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Comment rows are skipped before anything is written to them.
    ''' </summary>
    Private Sub ERR53(row As DataRow)
        If IsLoading Then Exit Sub
        If row.RowState = DataRowState.Detached Then Exit Sub
        If FormatDefinition.IsCommentRow(row) Then Exit Sub

        'If no value for this cell, set to N when a water level depth is given
        If Not ColHasValue(row, "dry_indicator_yn") Then
            ' Example: with water_level_depth 12.3 and a blank indicator, the indicator becomes
            ' "N", and the test below then clears Pattern53.
            If ColHasValue(row, "water_level_depth") Then
                row("dry_indicator_yn") = "N"
            End If
        End If

        ' Tests the cell again after the default may have filled it. The error remains only when
        ' there is no indicator and no depth.
        If Not ColHasValue(row, "dry_indicator_yn") Then
            AddError(row, row.Table.Columns("dry_indicator_yn"), EddErrors.Pattern53)
        Else
            RemoveError(row, row.Table.Columns("dry_indicator_yn"), EddErrors.Pattern53)
        End If
    End Sub

    ''' <summary>
    ''' Flags Pattern13 on result_value when a numeric result, converted to the action level's unit
    ''' if needed, falls outside the warning limits. Runs only when IsEdge is set.
    ''' </summary>
    Private Sub EDGE_ERR01(e As DataColumnChangeEventArgs)
        If Not IsEdge Then Exit Sub

        Dim row As DataRow = e.Row
        Dim resultVal As Double
        Dim paramCode, resultUnit, locationCode As String
        Dim isLocation As Boolean
        Dim actionLevelCode, analyticMethod, filter As String
        Dim dRows() As DataRow

        ' The guard requires both lookup tables, a non-empty action-level parameter table and
        ' actionLevelsList, non-null cas_rn, result_value, result_unit and sample_matrix_code, and
        ' a numeric result. If any of these fails, Pattern13 is cleared. TryParse also fills
        ' resultVal for the comparisons below.
        Try
            'ActionLevel table may not exist, just remove the check
            If Not (FormatDefinition.package.Tables.Contains("dt_action_level_parameter") AndAlso FormatDefinition.package.Tables.Contains("rt_unit_conversion_factor") AndAlso FormatDefinition.package.Tables("dt_action_level_parameter").Rows.Count <> 0 AndAlso actionLevelsList.Count <> 0 AndAlso row.IsNull("cas_rn") = False AndAlso row.IsNull("result_value") = False AndAlso row.IsNull("result_unit") = False AndAlso row.IsNull("sample_matrix_code") = False) OrElse Not Double.TryParse(row("result_value").ToString(), resultVal) Then
                ' Value is not a double datatype
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                Exit Sub
            End If

            paramCode = row("cas_rn").ToString().Trim()
            resultUnit = row("result_unit").ToString().Trim()
            ' sys_loc_code is not part of the guard. A DBNull there turns into an empty string
            ' through ToString.
            locationCode = row("sys_loc_code").ToString().Trim()
            isLocation = False

            ' Only the first list entry decides whether action levels are looked up by location
            ' for the whole list.
            If Not actionLevelsList(0).Location Is Nothing AndAlso actionLevelsList(0).Location.Trim() <> String.Empty Then isLocation = True

            actionLevelCode = String.Empty

            ' Location matching ignores case and takes the first match. A blank location code
            ' leaves no action level, so the check passes.
            If isLocation Then
                If Not locationCode = String.Empty Then
                    For Each item As ActionLevel In actionLevelsList
                        If item.Location.ToUpper = locationCode.ToUpper Then
                            actionLevelCode = item.Name
                            Exit For
                        End If
                    Next
                End If
            Else
                actionLevelCode = actionLevelsList(0).Name
            End If

            If actionLevelCode = String.Empty Then
                'Action level does not exist
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                Exit Sub
            End If

            ' Single quotes are doubled so the values stay literal inside the DataTable.Select
            ' filter expression. "FIELD MEASURE" is used when no method is configured.
            If Edge_AnalyticMethod.Length > 0 Then
                analyticMethod = Edge_AnalyticMethod.Replace("'", "''")
            Else
                analyticMethod = "FIELD MEASURE"
            End If

            ' Only parameters that have a non-empty unit and at least one warning bound qualify.
            filter = $"param_code='{paramCode.Replace("'", "''")}' and action_level_code='{actionLevelCode.Replace("'", "''")}' and (warning_level is not null or warning_level_min is not null) and unit is not null and LEN(unit) > 0 and analytic_method='{analyticMethod}' and fraction='N' and matrix='{row("sample_matrix_code").ToString.Replace("'", "''")}'"
            dRows = FormatDefinition.package.Tables("dt_action_level_parameter").Select(filter)

            If dRows.Length > 0 Then
                ' When several parameter rows match, only the first one is used.
                Dim dRow As DataRow = dRows(0)
                Dim conversionFactor As Double

                ' Units are compared without regard to case. Example: a result of 2.5 with a
                ' conversion factor of 1000 becomes 2500 before the limits are checked.
                If resultUnit.ToLower <> dRow("unit").ToString.ToLower Then
                    'Compare result unit to unit of that param
                    filter = $"reported_unit='{resultUnit.Replace("'", "''")}' and target_unit='{dRow("unit").ToString.Replace("'", "''")}'"
                    dRows = FormatDefinition.package.Tables("rt_unit_conversion_factor").Select(filter)
                    ' When no conversion row exists, the result is treated as passing rather than
                    ' compared in mismatched units.
                    If dRows.Length <= 0 Then
                        'No unit conversion
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                        Exit Sub
                    End If
                    'Unit Conversion
                    conversionFactor = Double.Parse(dRows(0)("conversion_factor").ToString())
                    resultVal = resultVal * conversionFactor
                End If

                ' With both bounds the range is inclusive. Example: with a minimum of 6.5 and a
                ' maximum of 8.5, a value of 7 clears the error, while 9 falls through to
                ' AddError.
                If Not dRow.IsNull("warning_level") AndAlso Not dRow.IsNull("warning_level_min") Then
                    Dim warningLevel, warningLevelMin As Double

                    warningLevel = Double.Parse(dRow("warning_level").ToString())
                    warningLevelMin = Double.Parse(dRow("warning_level_min").ToString())

                    If resultVal <= warningLevel AndAlso resultVal >= warningLevelMin Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                        Exit Sub
                    End If
                ElseIf Not dRow.IsNull("warning_level") Then
                    ' With only an upper bound, values at or below it pass.
                    Dim warningLevel As Double

                    warningLevel = Double.Parse(dRow("warning_level").ToString())

                    If resultVal <= warningLevel Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                        Exit Sub
                    End If
                ElseIf Not dRow.IsNull("warning_level_min") Then
                    ' With only a lower bound, values at or above it pass.
                    Dim warningLevelMin As Double

                    warningLevelMin = Double.Parse(dRow("warning_level_min").ToString())

                    If resultVal >= warningLevelMin Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                        Exit Sub
                    End If
                Else
                    ' The filter already requires at least one bound, and this branch clears
                    ' rather than flags.
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
                    Exit Sub
                End If

                'Else error
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
            Else
                ' When no action-level parameter matches, the result passes.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
            End If

        Catch ex As Exception
            ' Any failure in the lookups or parsing clears Pattern13, so an exception never leaves
            ' the error behind.
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern13)
        End Try

        row = Nothing
    End Sub

    Private Sub EDGE_ERR05(e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If IsEdge Then
            ' Pattern66 is cleared on every Edge call, whatever the row holds.
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern66)

            ' A present result always passes. A blank result passes only with a quantitation
            ' limit and either qualifier "<" with detect_flag "N" (a non-detect) or qualifier ">"
            ' with detect_flag "Y"; otherwise Pattern15 is added.
            If Not row.IsNull("result_value") OrElse (row.IsNull("result_value") AndAlso Not row.IsNull("quantitation_limit") AndAlso row("qualifier").ToString.ToUpper = "<" AndAlso row("detect_flag").ToString.ToUpper = "N") Then
                ' qualifier and detect_flag are compared in upper case. A null qualifier becomes
                ' an empty string and fails both blank-result cases.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern15)
            ElseIf Not row.IsNull("result_value") OrElse (row.IsNull("result_value") AndAlso Not row.IsNull("quantitation_limit") AndAlso row("qualifier").ToString.ToUpper = ">" AndAlso row("detect_flag").ToString.ToUpper = "Y") Then
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern15)
            Else
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Pattern15)
            End If
        End If

        row = Nothing
    End Sub

#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Returns True when the text of the row's first column starts with any configured indicator.
    ''' Example: with indicator "#", a first cell of "#note" returns True.
    ''' </summary>
    Private Function IsCommentRow(row As DataRow) As Boolean
        For Each symbol As String In FormatDefinition.CommentIndicator
            If row(0).ToString.StartsWith(symbol) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "Grid Events"
    ''' <summary>
    ''' e is late-bound, so cell and row members are resolved at run time. The edited row's
    ''' DataRowView gives the table name used for dispatch. Tables that match no case are ignored,
    ''' and any exception, including a failed cast, is swallowed.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        Try
            Dim tableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName

            Select Case tableName
                Case Me.Facility.TableName
                    Facility_Refresh(sender, e, edp)
                Case FieldResults.TableName
                    FieldResults_Refresh(sender, e, edp)
                Case FieldSample.TableName
                    FieldSample_Refresh(sender, e, edp)
                Case GeoSample.TableName
                    GeoSample_Refresh(sender, e, edp)
                Case LabSample.TableName
                    LabSample_Refresh(sender, e, edp)
                Case Location.TableName
                    Location_Refresh(sender, e, edp)
                Case TestResults.TableName
                    TestResults_Refresh(sender, e, edp)
                Case TestResultsQC.TableName
                    TestResultsQC_Refresh(sender, e, edp)
                Case TestResultsVal.TableName
                    TestResultsVal_Refresh(sender, e, edp)
                Case TestResultsQCVal.TableName
                    TestResultsQCVal_Refresh(sender, e, edp)
                Case TestResultsApp.TableName
                    TestResultsApp_Refresh(sender, e, edp)
                Case TestResultsQCApp.TableName
                    TestResultsQCApp_Refresh(sender, e, edp)
                Case Well.TableName
                    Well_Refresh(sender, e, edp)
                Case WellConstruction.TableName
                    WellConstruction_Refresh(sender, e, edp)
                Case WaterLevel.TableName
                    WaterLevel_Refresh(sender, e, edp)
                Case LocationParameter.TableName
                    LocationParameter_Refresh(sender, e, edp)
                Case SampleParameter.TableName
                    SampleParameter_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Facility_Refresh(sender As Object, e As Object, edp As Object)
        ' Column keys are compared in lower case. Editing facility_name passes the row's
        ' facility_code cell to edp.AfterCellUpdate, so the same after-update processing runs for
        ' that cell.
        If e.Cell.Column.Key.ToLower = "facility_name" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("facility_code"))
        End If
    End Sub

    Private Sub GeoSample_Refresh(sender As Object, e As Object, edp As Object)
        If e.Cell.Column.Key.ToLower = "sample_date" Then
        End If
    End Sub
#End Region

End Class
