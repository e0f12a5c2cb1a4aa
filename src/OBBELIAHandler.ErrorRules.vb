' Column-change and row-change handlers route each edited column or changed row to error-rule
' routines, which add or remove EddErrors codes on the row or on single columns. Each Check*_v1
' handler lowercases the changed column name, so matching ignores case, and then calls the rules
' tied to that column. The *_RowChanged handlers run row-level rules such as ERR65, ERR14, ERR30
' and ERR53. Each ERR routine defined below returns at once while IsLoading is set or when the row
' is Detached, so they act only on edits to attached rows. ReplaceStandardErrors swaps selected
' standard codes for custom codes handed out by GetCustomError. GetCustomError keeps its mapping
' in standardErrorDict and standardErrorMessagesDict, so a code always converts the same way.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System.Windows.Forms

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler


    ''' <summary>
    ''' An edit to a value column or its unit column runs the same pair check, so the pair is
    ''' checked again whichever side changed.
    ''' </summary>
    Private Sub CheckTestResultsApp_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            ' result_value runs ERR22 first and then the value-only ERR06 variant, which flags
            ' only a missing unit.
            Case "result_value"
                'ERR22
                Call ERR22(e)

                'ERR06
                Call ERR06_checkValColOnly(e, "result_value", "result_unit")

            Case "result_unit"
                'ERR06
                Call ERR06_checkValColOnly(e, "result_value", "result_unit")

            Case "detect_flag"
                'ERR22
                Call ERR22(e)

                'ERR23
                Call ERR23(e)

            ' reporting_detection_limit also runs ERR23. The three limit columns then share one
            ' unit column, so all three are passed to the grouped check.
            Case "reporting_detection_limit"
                Call ERR23(e)
                'ERR06:
                Call ERR06_multiple(e, {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")

            ' Any of the three limits, or their shared unit, checks the whole group again. A group
            ' check started by any one of these columns always sees every limit column.
            Case "method_detection_limit", "detection_limit_unit", "quantitation_limit"
                'ERR06:
                Call ERR06_multiple(e, {"method_detection_limit", "reporting_detection_limit", "quantitation_limit"}, "detection_limit_unit")

            Case "result_type_code"
                'ERR22:
                Call ERR22(e)
                'ERR23
                Call ERR23(e)
        End Select
    End Sub

    ''' <summary>
    ''' Each date first gets ERR31_DateTime with its own getter, then ERR24 compares it to
    ''' analysis_date.
    ''' </summary>
    Private Sub CheckTestResultsQCVal_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            ' Both prep_date and leachate_date are compared against analysis_date, so a new
            ' analysis_date makes ERR24 check both of them.
            Case "analysis_date"
                'ERR31: DateTime
                Call ERR31_DateTime(e, Me.GetAnalysisDate(e.Row))
                'ERR24
                Call ERR24(e, "prep_date")
                Call ERR24(e, "leachate_date")

            Case "prep_date"
                'ERR31: DateTime
                Call ERR31_DateTime(e, Me.GetPrepDate(e.Row))
                'ERR24
                Call ERR24(e, "prep_date")

            Case "leachate_date"
                'ERR31: DateTime
                Call ERR31_DateTime(e, Me.GetLeachateDate(e.Row))
                'ERR24
                Call ERR24(e, "leachate_date")
        End Select
    End Sub

    ''' <summary>
    ''' Date columns in the tables below go to ERR31_CheckColumn. Only analysis_date uses the
    ''' DateTime variant, with the getter that reads that row's date.
    ''' </summary>
    Private Sub CheckTask_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "start_date", "end_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)
        End Select
    End Sub

    Private Sub CheckTestBatch_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "analysis_date"
                'ERR31: DateTime
                Call ERR31_DateTime(e, Me.GetAnalysisDate(e.Row))
            Case "validation_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)
        End Select
    End Sub

    Private Sub CheckTestBatchVal_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "analysis_date"
                'ERR31: DateTime
                Call ERR31_DateTime(e, Me.GetAnalysisDate(e.Row))
            Case "validation_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)

        End Select
    End Sub

    Private Sub CheckLocationParameter_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "measurement_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)
            ' Either side of the parameter value/unit pair runs the full ERR06 check: a value with
            ' no unit is flagged, and so is a unit with no value.
            Case "parameter_value", "parameter_unit"
                'ERR06
                Call ERR06(e, "parameter_value", "parameter_unit")
        End Select
    End Sub

    Private Sub CheckDrillActivity_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "drill_start_date", "drill_end_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)
        End Select
    End Sub

    Private Sub CheckExtractionInjectionWells_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "start_measure_date", "end_measure_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)

        End Select
    End Sub

    Private Sub CheckEquipment_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "install_date", "last_service_date", "next_service_date", "purchase_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)

        End Select
    End Sub

    Private Sub CheckBasicResults_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "result_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)
        End Select
    End Sub

    Private Sub CheckSampleParameter_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            Case "measurement_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)

            ' The sample-parameter table uses param_value/param_unit column names with the same
            ' two-sided ERR06 check.
            Case "param_value", "param_unit"
                'ERR06
                Call ERR06(e, "param_value", "param_unit")

        End Select
    End Sub

    Private Sub CheckFiles_v1(sender As Object, e As DataColumnChangeEventArgs)
        Dim colName As String = e.Column.ColumnName.ToLower()
        Select Case colName
            ' external_url goes to ERR_InvalidExternalUrl. file_date goes to the shared date
            ' check.
            Case "external_url"
                'ERR_56
                Call ERR_InvalidExternalUrl(e)
            Case "file_date"
                'ERR31: Check
                Call ERR31_CheckColumn(e)

        End Select
    End Sub

#Region " Error Rules "
    ''' <summary>
    ''' Runs ERR30 on the row itself before the matrix check ERR14.
    ''' </summary>
    Private Sub TestResultsQCVal_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ERR30(e.Row)
        ERR14(e)
    End Sub

    Private Sub CheckTestBatchVal_RowChanged(sender As Object, e As DataRowChangeEventArgs)

        ' Both exits come before ERR65 and ERR14, so detached rows and comment rows skip every
        ' rule in this handler.
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        If FormatDefinition.IsCommentRow(e.Row) Then Exit Sub

        ' criteria is passed as a DataTable.Select filter to both results tables, so it has to be
        ' a valid filter expression built from this row.
        Dim criteria As String = TestCriteria(e.Row)

        ' ERR65 means a batch row has no matching result in either results table. One match in
        ' either table clears it, and so does an empty analysis_date ("##"), as in ERR28.
        If criteria.IndexOf("##") >= 0 OrElse TestResultsVal.Select(criteria).Length > 0 OrElse TestResultsQCVal.Select(criteria).Length > 0 Then
            'ERR65 
            Me.RemoveError(e.Row, EddErrors.ERR65)
        Else
            'ERR65 
            Me.AddError(e.Row, EddErrors.ERR65)
        End If
        ' ERR14 runs whichever way ERR65 was decided.
        ERR14(e)
    End Sub

    Private Sub TestResultsApp_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        'ERR14: Parameters outside of Matrix
        ERR14(e)
    End Sub

    Private Sub TestResultsQCApp_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        'ERR14: Parameters outside of Matrix
        ERR14(e)
    End Sub

    Private Sub CheckTestBatchApp_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        'ERR14: Parameters outside of Matrix
        ERR14(e)
    End Sub

    ''' <summary>
    ''' Only ERR53 applies to water level rows. It gets the row, not the event.
    ''' </summary>
    Private Sub WaterLevel_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        'ERR53: WaterLevel
        ERR53(e.Row)
    End Sub


    ''' <summary>
    ''' Returns the custom code already mapped for stdError. If there is none, it takes the next
    ''' number from a counter, casts it to EddErrors and records both the mapping and the standard
    ''' message. Example: the first new code maps to 136 and the next to 137. Asking again for the
    ''' first code returns 136 from the dictionary and does not move the counter.
    ''' </summary>
    Private Function GetCustomError(ByVal stdError As EddErrors) As EddErrors
        If standardErrorDict.ContainsKey(stdError) Then
            'standard data manager error
            Return standardErrorDict(stdError)
        Else
            'custom error - add the message to the standard error messages dictionary
            Dim message As String = Me.Err.Message(stdError)
            ' A Static local is set up once, so the counter keeps rising across calls and never
            ' hands out the same number twice.
            Static _customErrorIndex As Integer = 136
            Dim customError As EddErrors = CType(_customErrorIndex, EddErrors)
            _customErrorIndex += 1
            ' ContainsKey is checked above, so Add is reached only for a standard code that has no
            ' mapping yet.
            standardErrorDict.Add(stdError, customError)
            standardErrorMessagesDict.Add(customError, message)
            Return customError
        End If
    End Function

    ''' <summary>
    ''' For each listed standard code, the row error and then every column error is parsed into
    ''' Me.Err. Where the code is present it is swapped for its custom code and the text is written
    ''' back. Error text that holds none of the codes is left as it was.
    ''' </summary>
    Private Sub ReplaceStandardErrors(ByVal dr As DataRow)
        Dim standardErrors As EddErrors() = New EddErrors() {EddErrors.ERR67, EddErrors.ERR64, EddErrors.ERR72, EddErrors.ERR68, EddErrors.ERR74, EddErrors.ERR75, EddErrors.ERR76, EddErrors.ERR65, _
                                                                         EddErrors.ERR70, EddErrors.ERR71, EddErrors.ERR73, EddErrors.ERR66, EddErrors.ERR82, EddErrors.ERR81, EddErrors.ERR80, EddErrors.ERR83, EddErrors.ERR69}
        For Each stdError As EddErrors In standardErrors
            ' The parse is repeated on each pass because an earlier pass may already have
            ' rewritten RowError.
            Me.Err.Parse(dr.RowError)
            If Me.Err.Check(stdError) Then
                Me.Err.Remove(stdError)
                Dim customError As EddErrors = GetCustomError(stdError)
                Me.Err.Add(customError)
                dr.RowError = Me.Err.ToString
            End If

            ' Column errors are checked separately from the row error, because a code can sit on
            ' one column without being on the row.
            For Each dc As DataColumn In dr.Table.Columns
                Me.Err.Parse(dr.GetColumnError(dc))
                If Me.Err.Check(stdError) Then
                    Me.Err.Remove(stdError)
                    Dim customError As EddErrors = GetCustomError(stdError)
                    Me.Err.Add(customError)
                    dr.SetColumnError(dc, Me.Err.ToString)
                End If
            Next
        Next

    End Sub

    'ERR01	Location: MinLatLon or Coord Type and Coord ID

#Region " Custom Error 01 : Location - MinLatLon or Coord Type and Coord ID "
    ''' <summary>
    ''' ERR66 applies to the coordinate identity columns only when the location carries any of the
    ''' listed attributes, or a rank. Example: x_coord filled and coord_identifier null puts ERR66
    ''' on coord_identifier. A row with none of those attributes and no rank clears ERR66 from both
    ''' columns.
    ''' </summary>
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        Dim r As DataRow = e.Row
        If Not (r.IsNull("observation_date") AndAlso _
           r.IsNull("x_coord") AndAlso _
           r.IsNull("y_coord") AndAlso _
           r.IsNull("surf_elev") AndAlso _
           r.IsNull("elev_unit") AndAlso _
           r.IsNull("source_scale") AndAlso _
           r.IsNull("subcontractor_name_code") AndAlso _
           r.IsNull("horz_accuracy_value") AndAlso _
           r.IsNull("horz_accuracy_unit") AndAlso _
           r.IsNull("horz_datum_code") AndAlso _
           r.IsNull("horz_collect_method_code") AndAlso _
           r.IsNull("elev_accuracy_value") AndAlso _
           r.IsNull("elev_accuracy_unit") AndAlso _
           r.IsNull("elev_datum_code") AndAlso _
           r.IsNull("elev_collect_method_code") AndAlso _
           r.IsNull("verification_code") AndAlso _
           r.IsNull("reference_point") AndAlso _
           r.IsNull("geometric_type_code")) OrElse _
           Not r.IsNull("rank") Then
            ' Each column is flagged or cleared on its own, so filling one of the two leaves the
            ' error on the other.
            If r.IsNull("coord_type_code") Then
                Me.AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR66)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR66)
            End If
            If r.IsNull("coord_identifier") Then
                Me.AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR66)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR66)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR66)
            Me.RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR66)
        End If

        r = Nothing
    End Sub
#End Region

    'ERR04	Sample Record: Missing sys_sample_code

#Region " Custom Error 04 : Sample Record - Missing sys_sample_code "

    ''' <summary>
    ''' Builds sys_sample_code from sys_loc_code and sample_date when the sample code is missing.
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs" /> instance containing the event data.</param>
    Private Sub ERR04(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub 'To bypass this code during the Load data event
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' Builds the code as sys_loc_code, an underscore, then the parsed sample_date as
        ' four-digit year, month, day, 24-hour hour and minute, all zero-padded.
        Dim r As DataRow = e.Row
        Dim Sample_Date As Date

        If Me.IsLoading AndAlso Me.IsEdge Then Exit Sub

        ' First case: the code is empty and both sources are present and parse. An unparseable
        ' sample_date leaves the code empty.
        If r.Item("sys_sample_code").ToString.Length = 0 AndAlso r.Item("sys_loc_code").ToString.Length > 0 AndAlso r.Item("sample_date").ToString.Length > 0 _
           AndAlso Date.TryParse(r.Item("sample_date").ToString, Sample_Date) Then
            r.Item("sys_sample_code") = String.Format("{0}_{1}", r.Item("sys_loc_code"), Sample_Date.ToString("yyyyMMddHHmm"))
        ElseIf Me.IsEdge AndAlso Not r.IsNull("sys_sample_code") AndAlso Not r.IsNull("sys_loc_code") AndAlso Not r.IsNull("sample_date") _
               AndAlso FormatDefinition.Tables.Contains("SampleSPM_v1") AndAlso FormatDefinition.Tables("SampleSPM_v1").Select(String.Format("sys_sample_code='{0}'", r.Item("sys_sample_code").ToString.Replace("'", "''"))).Length = 0 _
               AndAlso Date.TryParse(r.Item("sample_date").ToString, Sample_Date) Then
            ' Second case, only when IsEdge: an existing code with no matching row in SampleSPM_v1
            ' is replaced by the generated code. Apostrophes are doubled so the code is safe to
            ' use inside the Select filter.
            r.Item("sys_sample_code") = String.Format("{0}_{1}", r.Item("sys_loc_code"), Sample_Date.ToString("yyyyMMddHHmm"))
        End If
        r = Nothing
    End Sub

#End Region

    'ERR05	Location:  X/Y Coord Pair

#Region " Custom Error 05 : Location -  X/Y Coord Pair "
    ''' <summary>
    ''' This error is fired when only one of x_coord and y_coord is given.
    ''' </summary>
    ''' <param name="e">The <see cref="DataColumnChangeEventArgs" /> instance containing the event data.</param>
    Private Sub ERR05(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub 'To bypass this code during the Load data event
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' Coordinates must come as a pair. The missing half is flagged, and having both or neither
        ' clears both columns.
        Dim r As DataRow = e.Row
        If Not r.IsNull("x_coord") AndAlso r.IsNull("y_coord") Then
            Me.AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)
        ElseIf r.IsNull("x_coord") AndAlso Not r.IsNull("y_coord") Then
            Me.AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)
            Me.RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)
        End If
        r = Nothing
    End Sub

#End Region

    'ERR06	Check square rules enforcement for columns with unit columns blank

#Region " Custom Error 06			Check square rules enforcement for columns with unit columns blank "
    ''' <summary>
    ''' Check square rules enforcement for columns with unit columns blank  
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="valueColumn"></param>
    ''' <param name="unitColumn"></param>
    ''' <remarks></remarks>
    Private Sub ERR06(ByVal e As DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        ' A unit with no value flags the value column, a value with no unit flags the unit column,
        ' and a full or empty pair clears both.
        If Not Me.ColHasValue(e.Row, valueColumn) AndAlso Me.ColHasValue(e.Row, unitColumn) Then
            Me.AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR66)
        ElseIf Me.ColHasValue(e.Row, valueColumn) AndAlso Not Me.ColHasValue(e.Row, unitColumn) Then
            Me.AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
            Me.RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR66)
        End If
    End Sub
#End Region

#Region " Custom Error 06			Check square rules enforcement for columns with unit columns blank, for apps with only 2 columns for two error checks value and unit "
    ''' <summary>
    ''' This is a special version of the ERR06 for apps that have only value and unit columns 
    ''' Check square rules enforcement for columns with unit columns blank  
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="valueColumn"></param>
    ''' <param name="unitColumn"></param>
    ''' <remarks></remarks>
    Private Sub ERR06_checkValColOnly(ByVal e As DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        ' Only a value with no unit is an error here. A unit with no value is accepted, and any
        ' ERR66 left on the value column is cleared.
        If Me.ColHasValue(e.Row, valueColumn) AndAlso Not Me.ColHasValue(e.Row, unitColumn) Then
            Me.AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
            Me.RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR66)
        End If
    End Sub
#End Region

#Region " Custom Error 06			Check square rules enforcement for columns with unit columns blank, for apps with one unit name and multiple value columns "
    ''' <summary>
    ''' This is a special version of the ERR06 for apps that have multiple value columns and one or no unit columns.  
    ''' Check square rules enforcement for columns with unit columns blank  
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="valueColumns"></param>
    ''' <param name="unitColumn"></param>
    ''' <remarks></remarks>
    Private Sub ERR06_multiple(ByVal e As DataColumnChangeEventArgs, ByVal valueColumns As String(), ByVal unitColumn As String)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' valueColumns must hold at least one name, because element 0 is the default column to
        ' flag.
        Dim hasValue As Boolean = False
        Dim lastValueColumn As String = valueColumns(0)


        ' Every ERR66 in the group is cleared first, so an error left by an earlier edit to
        ' another column of the group goes away before the check runs again.
        Me.RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
        For Each v In valueColumns
            Me.RemoveError(e.Row, e.Row.Table.Columns(v), EddErrors.ERR66)
        Next


        ' The loop stops at the first filled column, so hasValue means any limit is filled.
        For Each v In valueColumns
            If Me.ColHasValue(e.Row, v) Then
                hasValue = True
                lastValueColumn = v
                Exit For
            End If
        Next

        Dim unitHasValue As Boolean = Me.ColHasValue(e.Row, unitColumn)
        If Not hasValue AndAlso unitHasValue Then
            ' With no value filled, lastValueColumn is still valueColumns(0). Example: all three
            ' limits empty and detection_limit_unit filled puts ERR66 on method_detection_limit.
            Me.AddError(e.Row, e.Row.Table.Columns(lastValueColumn), EddErrors.ERR66)
        ElseIf hasValue AndAlso Not unitHasValue Then
            Me.AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
        End If


    End Sub
#End Region

    'ERR07
    'LabSample Error
#Region " ERR07 LabSample Error "
    Private Sub ERR07(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub 'To bypass this code during the Load data event
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        Dim result As Double
        Dim r = e.Row
        ' A negative number in the edited column is flagged ERR18 unless the row's sys_sample_code
        ' matches a LabSample row of type MS or MSD. Nulls, non-numeric text and values of zero or
        ' more clear it.
        If Not r.IsNull(e.Column) AndAlso Not r.IsNull("sys_sample_code") AndAlso _
                   Double.TryParse(r(e.Column).ToString, result) AndAlso result < 0 AndAlso _
                  Me.LabSample.Select(String.Format("sys_sample_code='{0}' and (sample_type_code='MS' or sample_type_code='MSD')", r("sys_sample_code").ToString.Replace("'", "''"))).Length = 0 Then
            Me.AddError(e.Row, e.Column, EddErrors.ERR18)
        Else
            Me.RemoveError(e.Row, e.Column, EddErrors.ERR18)
        End If
        r = Nothing
    End Sub
#End Region

    'ERR08
    'AnalysisDate Error
    'ERR09
    'PrepDate Error: ERR31
    'ERR10
    'ReceiveDate Error

#Region "Custom Error 24"

    Private Sub ERR24(ByVal e As DataColumnChangeEventArgs, ByVal dateField As String)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        Dim analysisDate As Object = e.Row("analysis_date")
        Dim providedDate As Object = e.Row(dateField)

        ' ERR26 goes on dateField only when both dates are present and dateField is later than
        ' analysis_date. An equal date or a null clears it.
        If Not e.Row.IsNull("analysis_date") AndAlso Not e.Row.IsNull(dateField) AndAlso providedDate > analysisDate Then
            Me.AddError(e.Row, e.Row.Table.Columns(dateField), EddErrors.ERR26)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns(dateField), EddErrors.ERR26)
        End If
    End Sub

#End Region

#Region "Custom Error 08,09,10"
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EarthSoft.EDP.EddRelation)

        If Me.IsLoading Then Exit Sub 'To bypass this code during the Load data event
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' With no LabSample rows there is no parent to compare against, so the existing error
        ' state is left as it is.
        If Me.LabSample.Rows.Count <= 0 Then
            'We don't have the parent LabSample table in the EDD to correctly check ERR08, so skip this and wait until we get a chance to check it at the EDD level during validation or export
            Exit Sub
        End If

        Dim r As DataRow = e.Row

        Try
            'Find the matching LabSample Row
            If Me.sampleRow Is Nothing OrElse Me.sampleRow.RowState = DataRowState.Detached OrElse Me.sampleRow.RowState = DataRowState.Deleted OrElse Not Me.sampleRow.Item("sys_sample_code").ToString.Equals(r.Item("sys_sample_code")) Then
                Me.sampleRow = relation.GetParentRow(e.Row)
                If Me.sampleRow Is Nothing Then
                    'We don't have the parent LabSample row in the EDD to correctly check ERR08, so skip this and wait until we get a chance to check it at the EDD level during validation or export
                    Exit Sub
                End If
            End If


            Dim logDate As Object = e.Row.Item(date_field)
            Dim selectedSampleDate As Object = Me.sampleRow.Item("sample_date")
            ' A date before the parent sample_date puts ERR09 on date_field. A null on either
            ' side, or an equal or later date, clears it.
            If Not IsDBNull(logDate) AndAlso Not IsDBNull(selectedSampleDate) AndAlso CDate(logDate) < CDate(selectedSampleDate) Then
                Me.AddError(e.Row, r.Table.Columns(date_field), EddErrors.ERR09)
            Else
                Me.RemoveError(e.Row, r.Table.Columns(date_field), EddErrors.ERR09)
            End If
        Catch ex As Exception
            'We don't have the parent LabSample row in the EDD to correctly check ERR08, so skip this and wait until we get a chance to check it at the EDD level during validation or export
        End Try
        r = Nothing
    End Sub
#End Region


    'ERR11	Facility Code Name Database Check  
#Region " Custom Error 11 Facility Code Name Database Check "
    Private Sub ERR11(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub 'To bypass this code during the Load data event
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        Dim r = e.Row
        ' Fills facility_code only when a name is given, the code is empty and dt_facility is
        ' loaded. The first matching name wins, and no match leaves the code as DBNull.
        If Not r.IsNull("facility_name") AndAlso r.IsNull("facility_code") AndAlso Me.FormatDefinition.package.Tables.Contains("dt_facility") Then
            Dim facilityrows As DataRow() = Me.FormatDefinition.package.Tables("dt_facility").Select(String.Format("facility_name='{0}'", r("facility_name").ToString.Replace("'", "''")))
            If facilityrows.Length > 0 Then
                r("facility_code") = facilityrows(0)("facility_code").ToString
            Else
                r("facility_code") = DBNull.Value
            End If
        End If
        r = Nothing
    End Sub
#End Region

    'ERR12
    'Facility Code Database Check 
#Region " Custom Error 12 Facility Code Database Check"

    Private Sub ERR12(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        Dim dr = e.Row

        ' With a connection, the edited value is compared case-insensitively with the selected
        ' facility's field of the same meaning. A column outside the seven cases leaves hasError
        ' False, so the second switch clears its errors.
        If Me.FormatDefinition.package.Connection IsNot Nothing AndAlso Not dr.IsNull(e.Column) Then
            Dim hasError As Boolean = False
            Select Case e.Column.ColumnName.ToLower
                Case "facility_code"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.Code.ToLower Then
                        hasError = True
                    End If
                Case "facility_name"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.Name.ToLower Then
                        hasError = True
                    End If
                Case "address_1"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.Address1.ToLower Then
                        hasError = True
                    End If
                Case "address_2"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.Address2.ToLower Then
                        hasError = True
                    End If
                Case "city"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.City.ToLower Then
                        hasError = True
                    End If
                Case "state"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.State.ToLower Then
                        hasError = True
                    End If
                Case "county"
                    If dr(e.Column).ToString.ToLower <> Me.FormatDefinition.package.Connection.SelectedFacility.County.ToLower Then
                        hasError = True
                    End If
            End Select

            'error
            Select Case e.Column.ColumnName.ToLower
                ' Address lines and city use ERR49. facility_code, facility_name, state and county
                ' use ERR16.
                Case "address_1", "address_2", "city"
                    If hasError Then
                        Me.AddError(e.Row, e.Column, EddErrors.ERR49)
                    Else
                        Me.RemoveError(e.Row, e.Column, EddErrors.ERR49)
                    End If
                Case Else
                    If hasError Then
                        Me.AddError(e.Row, e.Column, EddErrors.ERR16)
                    Else
                        Me.RemoveError(e.Row, e.Column, EddErrors.ERR16)
                    End If
            End Select
        ElseIf Me.FormatDefinition.package.Connection Is Nothing AndAlso Not dr.IsNull(e.Column) AndAlso Not dr.IsNull("facility_code") Then

            ' Without a connection, the facility is looked up in dt_facility by this row's
            ' facility_code. The edited column is then compared with the column of the same name
            ' there.
            Dim facilityrows As DataRow() = Me.FormatDefinition.package.Tables("dt_facility").Select(String.Format("facility_code='{0}'", dr("facility_code").ToString.Replace("'", "''")))

            If facilityrows.Length > 0 Then
                If dr(e.Column.ColumnName).ToString.ToLower <> facilityrows(0)(e.Column.ColumnName).ToString.ToLower Then
                    Select Case e.Column.ColumnName.ToLower
                        Case "address_1", "address_2", "city"
                            Me.AddError(e.Row, e.Column, EddErrors.ERR49)
                        Case Else
                            Me.AddError(e.Row, e.Column, EddErrors.ERR16)
                    End Select
                Else
                    Me.RemoveError(e.Row, e.Column, EddErrors.ERR49)
                    Me.RemoveError(e.Row, e.Column, EddErrors.ERR16)
                End If

            Else
                ' When no facility matches, only the facility_code column is flagged. The other
                ' columns are cleared, because there is nothing to compare them with.
                If e.Column.ColumnName = "facility_code" Then
                    Me.AddError(e.Row, e.Column, EddErrors.ERR16)
                Else
                    Me.RemoveError(e.Row, e.Column, EddErrors.ERR49)
                    Me.RemoveError(e.Row, e.Column, EddErrors.ERR16)
                End If

            End If
        Else 'Everything else
            ' A null edited value, or a connected case missing facility_code, clears both codes
            ' from the column.
            Me.RemoveError(e.Row, e.Column, EddErrors.ERR49)
            Me.RemoveError(e.Row, e.Column, EddErrors.ERR16)
        End If

        dr = Nothing
    End Sub

#End Region

    'ERR13
    'Sample Code check for field
#Region "Custom Error 13: Sample Code"

    Private Sub ERR13(ByVal e As DataColumnChangeEventArgs)
        If Me.IsLoading Then Exit Sub
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        Dim dr = e.Row
        Dim sample_date As Date

        'Get the parent from Sample Table
        If (dr.IsNull("sys_sample_code") OrElse dr.IsNull("sample_date")) OrElse Not dr("sample_source").ToString.ToUpper = "FIELD" _
            OrElse Not Date.TryParse(dr("sample_date").ToString, sample_date) Then
            Me.RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR19)
            dr = Nothing
            Exit Sub
        End If
        Dim sys_sample_code As String = dr("sys_sample_code").ToString
        ' Passes when the code holds the year as four or two digits, plus the month and day as
        ' unpadded numbers. These are plain substring tests, so each part may be found anywhere in
        ' the code, including digits that also belong to another part.
        If (sys_sample_code.Contains(sample_date.ToString("yyyy")) OrElse sys_sample_code.Contains(sample_date.ToString("yy"))) AndAlso _
            sys_sample_code.Contains(sample_date.Month.ToString) AndAlso sys_sample_code.Contains(sample_date.Day.ToString) Then
            Me.RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR19)
        Else
            Me.AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR19)
        End If
    End Sub

#End Region


#End Region

End Class
