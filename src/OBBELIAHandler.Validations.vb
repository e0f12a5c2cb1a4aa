Option Explicit On

Imports System.Text
Imports System.Collections.Specialized
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports EarthSoft.Common.Utilities
Imports EarthSoft.EDP.ddt

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region " Member Variables "

    ''' <summary>
    ''' Each placeholder is filled by position from a row's ItemArray in TestCriteria, so a row's
    ''' first six columns must be, in order, sys_sample_code, lab_anl_method_name, analysis_date,
    ''' total_or_dissolved, column_number and test_type. Wrapping column_number in ISNULL lets a
    ''' null column_number in the searched table match a row whose own column_number formats as
    ''' empty text.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = #{2}# AND total_or_dissolved = '{3}' AND ISNULL(column_number, '') = '{4}' AND test_type = '{5}'"

    ''' <summary>
    ''' TEST_CRITERIA for a row: quotes doubled in its text values, and analysis_date written as the
    ''' invariant date that a filter's #...# literal reads. An empty analysis_date stays "##".
    ''' </summary>
    Private Function TestCriteria(ByVal row As DataRow) As String
        ' ItemArray returns a new array, so the escaping and date rewriting below change only this
        ' copy and never the row's stored values.
        Dim values As Object() = row.ItemArray
        For i As Integer = 0 To values.Length - 1
            ' A single quote would close the filter's string literal early, so each one is
            ' doubled: a value of A'1 becomes A''1, which the filter reads back as A'1.
            If TypeOf values(i) Is String Then values(i) = CStr(values(i)).Replace("'", "''")
        Next
        ' Index 2 must be analysis_date because it feeds the {2} placeholder inside #...#; the
        ' value is rewritten into the invariant form that the filter's date literal parses,
        ' whatever the current culture.
        values(2) = FilterDate(values(2))
        ' String.Format ignores items past index 5, so extra columns do no harm; a row with fewer
        ' than six columns throws a FormatException here.
        Return String.Format(TEST_CRITERIA, values)
    End Function

    ''' <summary>
    ''' Date.TryParse reads the text in the current culture, and a parsed value is written back in
    ''' invariant form. Text that does not parse, including DBNull's empty text, is returned
    ''' unchanged, so a null date leaves "##" in the criteria for callers to test.
    ''' </summary>
    Private Function FilterDate(ByVal value As Object) As String
        Dim parsed As Date
        If Date.TryParse(value.ToString, parsed) Then Return parsed.ToString(Globalization.CultureInfo.InvariantCulture)
        Return value.ToString
    End Function

#End Region

#Region "Validations"

#Region "Sample"

#Region "ERR-15 Sample code date is inconsistent with the result date. (standard check)"
    ''' <summary>
    ''' This error occurs when sampleCode string does not match the date of sample.
    ''' 
    ''' This error is non-modal.
    ''' </summary>
    Private Sub ERR15(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        ' EQEDD, check at the beginning of event handler
        If IsLoading Then Exit Sub

        ' Runs on a column change and checks that sys_sample_code carries the year, month and day
        ' of result_date; the outcome is recorded against the sys_sample_code column.
        With e.Row

            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If

            Dim sampleDate As Date
            ' The check runs only when both values are present and result_date parses as a date in
            ' the current culture.
            If Not .IsNull("sys_sample_code") AndAlso Not .IsNull("result_date") AndAlso Date.TryParse(.Item("result_date").ToString, sampleDate) Then
                Dim sampleCode As String = .Item("sys_sample_code").ToString
                ' Every test is a plain substring search: the year may appear as four or two
                ' digits, and month and day as unpadded numbers anywhere in the code. In month 7,
                ' day 1, for example, any 7 and any 1 in the code pass, even when they belong to
                ' other parts of it.
                If (sampleCode.Contains(sampleDate.ToString("yyyy")) OrElse sampleCode.Contains(sampleDate.ToString("yy"))) _
                    AndAlso sampleCode.Contains(sampleDate.Month.ToString) AndAlso sampleCode.Contains(sampleDate.Day.ToString) Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR23)
                Else
                    AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR23)
                End If
            Else
                ' A missing code, a missing date or an unparseable date clears the error instead
                ' of raising it.
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR23)
            End If

        End With
    End Sub
#End Region

#Region "Orphan row: the record must have a matching result record."
    ''' <summary>
    ''' Row-change handler that raises ERR65 when the row has no row with the same six key values in
    ''' TestResults or TestResultsQC.
    ''' </summary>
    Private Sub ERR_OrphanRow(ByVal e As System.Data.DataRowChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' Comment rows are never matched against results, so they are skipped and keep whatever
        ' error state they already had.
        If e.Row.RowState = DataRowState.Detached OrElse IsCommentRow(e.Row) Then Exit Sub

        ' The criteria are built from this row's first six columns, so the row's table must share
        ' TEST_CRITERIA's column order.
        Dim criteria As String = TestCriteria(e.Row)

        ' An empty analysis_date ("##") is not matched, as in ERR28.
        If criteria.IndexOf("##") >= 0 OrElse TestResults.Select(criteria).Length > 0 OrElse TestResultsQC.Select(criteria).Length > 0 Then
            ' A row with an empty analysis_date cannot be compared by date, so it is treated as
            ' matched and not reported.
            RemoveError(e.Row, EddErrors.ERR65)
        Else
            AddError(e.Row, EddErrors.ERR65)
        End If
    End Sub
#End Region

#Region "[ERR-19] The value in 'sys_loc_code' does not exist in the current package nor in the data base. (standard checking)"
    ''' <summary>
    ''' This error (Location doesn't exist) occurs when a value in 'sys_loc_code' does not exist in the current package nor in the data base
    ''' 
    ''' This error is non-modal.
    ''' </summary>
    Private Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.

        ' EQEDD, check at the beginning of event handler
        If IsLoading Then Exit Sub

        ' Checks that a non-empty sys_loc_code exists, first among the package's Location rows and
        ' then in the database, and caches each database answer.
        With e.Row
            ' EQEDD, also don't run for detached records
            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If
            Dim sysLocCode As String

            ' With no database connection, or with an empty or null code, the column's error is
            ' cleared.
            If Connection IsNot Nothing AndAlso Not .IsNull("sys_loc_code") AndAlso .Item("sys_loc_code").ToString.Length > 0 Then
                sysLocCode = .Item("sys_loc_code").ToString

                'First try the package
                If Location.Rows.Count > 0 Then
                    ' Find searches the Location table by its primary key. An exact hit in the
                    ' package settles the check without touching the database or the cache.
                    If Location.Rows.Find(sysLocCode) IsNot Nothing Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR24)
                        Exit Sub
                    End If

                End If


                ' _dbLocations holds one true or false answer per code already queried, so each
                ' distinct code costs at most one database query.
                If _dbLocations.ContainsKey(sysLocCode) Then
                    If _dbLocations.Item(sysLocCode) Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR24)
                    Else
                        AddError(e.Row, e.Column, EddErrors.ERR24)
                    End If
                Else

                    ' The code is put into a SQL string literal, so its quotes are doubled;
                    ' facility_id limits the lookup to the connection's facility.
                    Dim sql As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, sysLocCode.Replace("'", "''"))

                    Dim result As Object = Connection.ExecuteScalar(sql)

                    ' The count comes back as an Object; a null result or a count of zero counts
                    ' as not found.
                    If result IsNot Nothing AndAlso CInt(result) > 0 Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR24)
                        ' The Add calls are reached only after ContainsKey returned false, so the
                        ' same key is never added twice.
                        _dbLocations.Add(sysLocCode, True)
                    Else
                        AddError(e.Row, e.Column, EddErrors.ERR24)
                        _dbLocations.Add(sysLocCode, False)
                    End If
                End If
            Else
                ' Reached when there is no connection or no usable code.
                RemoveError(e.Row, e.Column, EddErrors.ERR24)
            End If
        End With
    End Sub
#End Region

#Region "[ERR-20] If only the sample table is populated, the EDD reader can be used to validate collection of the environmental samples and QA/QC samples."
    ''' <summary>
    ''' Requires each non-comment sample row to have at least one child result row, through any of
    ''' the six sample-to-result relations, once the package holds any result rows at all.
    ''' </summary>
    Private Sub ERR20(ByVal row As DataRow)

        ' Do not run during initial loading of the package.
        ' EQEDD, check at beginning of event handler
        If IsLoading Then Exit Sub

        ' EQEDD, also don't run for detached records
        If (row.RowState = DataRowState.Detached) Then
            Exit Sub
        End If

        ' Get the result row count
        Dim resultCount = TestResults.Rows.Count + TestResultsQC.Rows.Count + TestResultsVal.Rows.Count + TestResultsQCVal.Rows.Count + TestResultsApp.Rows.Count + TestResultsQCApp.Rows.Count

        ' Determine if we have an error or not.
        If IsCommentRow(row) OrElse resultCount = 0 Then
            ' With no result rows in any of the six result tables there is nothing to relate, so
            ' every sample passes, as do comment rows.
            RemoveError(row, EddErrors.ERR04)
        Else
            ' One child row in any one relation is enough to clear ERR04.
            If SampleTestRelation.GetChildRows(row).Length > 0 OrElse SampleToResultsQc.GetChildRows(row).Length > 0 OrElse Smp_TrsVal.GetChildRows(row).Length > 0 OrElse Smp_TrsQCVal.GetChildRows(row).Length > 0 OrElse Smp_TrsApp.GetChildRows(row).Length > 0 OrElse Smp_TrsQCApp.GetChildRows(row).Length > 0 Then
                RemoveError(row, EddErrors.ERR04)
            Else
                AddError(row, EddErrors.ERR04)
            End If
        End If
    End Sub
#End Region

#Region "[ERR-21] Only one of the result table groups may be populated with record(s)."
    ''' <summary>
    ''' Raises ERR21 when non-comment rows exist in more than one of the three result groups: the
    ''' plain tables, the Val tables and the App tables, each group including its batch table.
    ''' </summary>
    Private Sub ERR14(ByVal e As System.Data.DataRowChangeEventArgs)
        '-- Do not run during initial loading of the package.

        ' EQEDD, check at the beginning of event handler
        If IsLoading Then Exit Sub

        With e.Row
            ' EQEDD, also don't run for detached records
            If e.Row.RowState = DataRowState.Detached Then
                Exit Sub
            End If

            ' Each group adds at most 1, however many of its tables hold data. Rows in TestResults
            ' and TestBatchVal, for example, give a count of 2 and raise the error.
            Dim resultCount As Integer = 0
            ' Determine if TestResults is populated
            If HasDataRows(TestResults) OrElse HasDataRows(TestResultsQC) OrElse HasDataRows(TestBatch) Then resultCount += 1 ' This Is the field sample result table.
            ' Determine if TestResultsVal Is populated
            If HasDataRows(TestResultsVal) OrElse HasDataRows(TestResultsQCVal) OrElse HasDataRows(TestBatchVal) Then resultCount += 1
            ' Determine if TestResultsApp Is populated
            If HasDataRows(TestResultsApp) OrElse HasDataRows(TestResultsQCApp) OrElse HasDataRows(TestBatchApp) Then resultCount += 1

            ' Determine if we have an error Or Not.
            If Not FormatDefinition.IsCommentRow(e.Row) AndAlso Not (resultCount < 2) Then
                ' The error is set or cleared only on the row whose change fired the handler;
                ' other rows keep their previous state until they are rechecked.
                AddError(e.Row, EddErrors.ERR21)
            Else
                RemoveError(e.Row, EddErrors.ERR21)
            End If
        End With
    End Sub
#End Region

#End Region

#Region " Field Sample Validations "

#Region "[ERR 22] Field Sample and Lab Sample cannot both be populated."

    ''' <summary>
    ''' Raises ERR22 on the changed row when both FieldSample and LabSample hold non-comment rows.
    ''' </summary>
    Private Sub Error22FieldSampleAndLabSampleCannotBothBePopulated(ByVal e As DataRowChangeEventArgs)

        If IsLoading Then Exit Sub

        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        If Not FormatDefinition.IsCommentRow(e.Row) AndAlso HasDataRows(FieldSample) AndAlso HasDataRows(LabSample) Then
            AddError(e.Row, EddErrors.ERR22)
        Else
            RemoveError(e.Row, EddErrors.ERR22)
        End If

    End Sub

    ''' <summary>
    ''' Stops at the first non-comment row. An empty table, or one holding only comment rows, gives
    ''' False.
    ''' </summary>
    Private Function HasDataRows(ByVal table As DataTable) As Boolean
        For Each row As DataRow In table.Rows
            If Not FormatDefinition.IsCommentRow(row) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#End Region

#Region "Sample Validations"

#Region "[ERR-18] Sample type code must be valid [codeset check]."
    ''' <summary> 
    ''' This error occurs when sampleTypeCode is Not found within the codeset.
    ''' 
    ''' This error is non-modal.
    ''' </summary>
    Friend Sub ERR18(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.

        ' EQEDD, check at the beginning of event handler
        If IsLoading Then Exit Sub

        ' Checks a sample against dt_sample in the database unless its sample type is unknown or
        ' of class LQ: the code must exist (ERR50), and the dates and location must agree (ERR51).
        With e.Row
            ' EQEDD, also don't run for detached records
            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If

            Dim sampleDate As Date
            ' Without a connection nothing can be compared, so all three errors are cleared.
            If Not Connection Is Nothing Then
                ' We are verifying that sample_type_code is not null, that sys_sample_code is not null, that sample_date is not null and is a date.
                If Not .IsNull("sample_type_code") AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull("sample_date") _
                        AndAlso Date.TryParse(.Item("sample_date").ToString, sampleDate) Then
                    ' rt_sample_type is read from the package's own DataSet, not from the
                    ' database.
                    Dim ds As DataSet = FormatDefinition.package
                    Dim typeCode As String = .Item("sample_type_code").ToString
                    ' The type code is quoted for the Select filter literal; only the first
                    ' matching row is used below.
                    Dim rows() As DataRow = ds.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}'", typeCode.Replace("'", "''")))

                    ' EQEDD - don't perform the dt_sample query for LQ samples
                    If (rows.Length = 0 OrElse rows(0)("sample_type_class").ToString.ToUpper = "LQ") Then
                        ' An unknown type code and the LQ class both skip the database comparison
                        ' and clear all three errors.
                        RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        Exit Sub
                    End If

                    Dim sampleCode As String = .Item("sys_sample_code").ToString
                    ' _dbSamples caches rows already read from dt_sample. Rows.Find looks up by
                    ' that table's primary key, so repeated edits of one sample code query the
                    ' database only once.
                    Dim row As DataRow = _dbSamples.Rows.Find(sampleCode)

                    ' The sample date matches when its calendar day equals the cached one; time of
                    ' day is ignored. The location matches when the row has no sys_loc_code or its
                    ' uppercased value equals the cached one.
                    If row IsNot Nothing Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                        'validate the sample date
                        If row("sample_date") IsNot DBNull.Value AndAlso sampleDate.Date.CompareTo(CType(row("sample_date").ToString(), Date).Date) = 0 Then
                            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        End If

                        'validate the sys_loc_code
                        If .IsNull("sys_loc_code") OrElse .Item("sys_loc_code").ToString.ToUpper = row("sys_loc_code").ToString Then
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        End If

                    Else
                        'Select the sample date and loc_code
                        Dim strSQL = String.Format("select sys_sample_code, sample_date, sys_loc_code from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, sampleCode.Replace("'", "''"))
                        ' The sample code is quoted for the SQL literal, and facility_id limits
                        ' the query to the connection's facility.
                        Dim dsSample As New DataSet()
                        Connection.Fill(dsSample, "dt_sample", New SafeSqlString(strSQL))
                        If dsSample.Tables("dt_sample").Rows.Count > 0 Then
                            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                            Dim sample_date As Object = dsSample.Tables("dt_sample").Rows(0).Item("sample_date")
                            Dim sys_loc_code As String = dsSample.Tables("dt_sample").Rows(0).Item("sys_loc_code").ToString().ToUpper()
                            ' The values are added in the cached table's column order: sample
                            ' code, the raw sample_date (which may be DBNull) and the uppercased
                            ' location, which the cache-hit branch compares against.
                            _dbSamples.Rows.Add(sampleCode, sample_date, sys_loc_code)

                            'validate the sample date
                            If sample_date IsNot DBNull.Value AndAlso sampleDate.Date.CompareTo(CType(sample_date, Date).Date) = 0 Then
                                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                            Else
                                AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                            End If

                            'validate the sys_loc_code
                            If .IsNull("sys_loc_code") OrElse .Item("sys_loc_code").ToString.ToUpper = sys_loc_code Then
                                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                            Else
                                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                            End If
                        Else
                            ' The sample is not in the database, so there is no date or location
                            ' to compare; ERR50 is raised and the other two errors are cleared.
                            AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        End If
                    End If
                Else
                    ' A missing type, sample code or sample date, or a sample date that does not
                    ' parse, clears all three errors.
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
            End If
        End With
    End Sub

#End Region

#Region "Parent sample code is required for the configured sample types."

    ''' <summary>
    ''' Raises ERR10 on parent_sample_code when it is null and the uppercased sample_type_code is in
    ''' sampleTypeCode_for_ERR21. A filled parent, a null type or a type not in that list clears the
    ''' error.
    ''' </summary>
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        With e.Row
            ' .Item returns Object, so ToUpper here is resolved at run time.
            If .Item("parent_sample_code") Is DBNull.Value AndAlso .Item("sample_type_code") IsNot DBNull.Value _
                AndAlso sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper()) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            End If
        End With
    End Sub

#End Region

#Region "A detected TRG or TIC result requires a result value."

    ''' <summary>
    ''' Raises ERR06 on detect_flag when a result flagged Y has a missing or empty result_value and
    ''' its result_type_code is TRG or TIC.
    ''' </summary>
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        Dim resultTypeCode As String = String.Empty

        With e.Row
            ' detect_flag is compared in upper case, so y and Y both count as detected.
            Dim isDetected As Boolean = Not .IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(.Item("detect_flag")) = "Y"
            ' A null value and empty text both count as missing.
            Dim resultValueMissing As Boolean = .IsNull("result_value") OrElse String.IsNullOrEmpty(CStr(.Item("result_value")))

            If Not .IsNull("result_type_code") Then
                resultTypeCode = EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code"))
            End If

            ' All three conditions must hold. A detected result of any other type code, or of no
            ' type code, clears the error.
            If isDetected AndAlso resultValueMissing AndAlso (resultTypeCode = "TRG" OrElse resultTypeCode = "TIC") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            End If
        End With
    End Sub

#End Region

#Region "A non-detected TRG, TIC or SC result requires a reporting detection limit."

    ''' <summary>
    ''' Mirror of ERR22 for non-detects: raises ERR05 on detect_flag when a result flagged N has no
    ''' reporting_detection_limit and is of type TRG, TIC or SC.
    ''' </summary>
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        Dim resultTypeCode As String = String.Empty

        With e.Row
            ' detect_flag is compared in upper case, so n and N both count as not detected.
            Dim isNotDetected As Boolean = Not .IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(.Item("detect_flag")) = "N"
            ' A null value and empty text both count as a missing detection limit.
            Dim detectionLimitMissing As Boolean = .IsNull("reporting_detection_limit") OrElse String.IsNullOrEmpty(CStr(.Item("reporting_detection_limit")))

            If Not .IsNull("result_type_code") Then
                resultTypeCode = EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code"))
            End If

            If isNotDetected AndAlso detectionLimitMissing AndAlso (resultTypeCode = "TRG" OrElse resultTypeCode = "TIC" Or resultTypeCode = "SC") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
            End If
        End With
    End Sub

#End Region

#Region "Lab and field analyses require the lab fields to be populated."

    ''' <summary>
    ''' For analysis_location LB or FL, each of the five lab fields gets its own ERR11 when null, so
    ''' one row can carry up to five of them.
    ''' </summary>
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        ' The comparison is exact and case-sensitive. A null location reads as empty text and
        ' takes the Else branch, which clears all five.
        If e.Row("analysis_location").ToString().Equals("LB") OrElse e.Row("analysis_location").ToString().Equals("FL") Then
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            End If

            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            End If
        Else
            ' For other locations the lab fields are optional, so any ERR11 left from an earlier
            ' location value is cleared.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
        End If
    End Sub

#End Region

#Region "If any datum field is populated then datum_start_date is required."

    ''' <summary>
    ''' Raises ERR66 on datum_start_date when it is null while any of the five other datum fields
    ''' holds a value.
    ''' </summary>
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        With e.Row
            ' Only DBNull counts as empty here, so an empty string in a datum field still requires
            ' a start date.
            If (.Item("datum_value") IsNot DBNull.Value OrElse .Item("datum_unit") IsNot DBNull.Value OrElse .Item("step_or_linear") IsNot DBNull.Value _
                OrElse .Item("datum_collection_method_code") IsNot DBNull.Value OrElse .Item("datum_desc") IsNot DBNull.Value) _
                AndAlso .Item("datum_start_date") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)
            End If
        End With
    End Sub

#End Region

#Region "The result must have a matching test batch record."

    ''' <summary>
    ''' Raises ERR17 when a result row has no TestBatch row with the same six key values.
    ''' </summary>
    Private Sub ERR28(ByVal row As DataRow)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        ' The criteria are built from the row's first six columns, in TEST_CRITERIA's order.
        Dim criteria As String = TestCriteria(row)

        ' An empty analysis_date, a comment row or an empty TestBatch clears the error: with no
        ' batches in the package, there is nothing to match.
        If criteria.IndexOf("##") >= 0 OrElse IsCommentRow(row) OrElse TestBatch.Rows.Count = 0 Then
            RemoveError(row, EddErrors.ERR17)
        ElseIf TestBatch.Select(criteria).Length > 0 Then
            RemoveError(row, EddErrors.ERR17)
        Else
            AddError(row, EddErrors.ERR17)
        End If
    End Sub

#End Region

#Region "[ERR-40] The primary key must be unique across the test result and test result QC tables."

    ''' <summary>
    ''' Raises ERR40 when the other table of the TestResults / TestResultsQC pair holds a row with
    ''' the same key values plus the same cas_rn.
    ''' </summary>
    Private Sub Error40UniquePkAcrossTestResultsAndTestResultsQc(ByVal row As DataRow)
        '-- Do not run during initial loading of the package.
        If IsLoading OrElse row.RowState = DataRowState.Detached OrElse IsCommentRow(row) Then
            Exit Sub
        End If

        ' Duplicates inside the row's own table are not searched for here; only the other table of
        ' the pair is.
        Dim duplicateRow As DataRow = Nothing
        Dim criteria As New StringBuilder("")
        ' Each text value is taken as a string with its quotes doubled for the filter literal; a
        ' null value formats as empty text.
        Dim quoted = Function(column As String) row(column).ToString.Replace("'", "''")
        criteria.Append(String.Format("sys_sample_code = '{0}' AND lab_anl_method_name = '{1}'", quoted("sys_sample_code"), quoted("lab_anl_method_name")))
        ' Unlike TestCriteria, a null analysis_date is matched with IS NULL, so rows without dates
        ' are still compared.
        criteria.Append(If(row.IsNull("analysis_date"), " AND analysis_date IS NULL", String.Format(" AND analysis_date = #{0}#", FilterDate(row("analysis_date")))))
        criteria.Append(String.Format(" AND total_or_dissolved = '{0}' AND ISNULL(column_number, '') = '{1}'", quoted("total_or_dissolved"), quoted("column_number")))
        criteria.Append(String.Format(" AND test_type = '{0}' AND cas_rn = '{1}'", quoted("test_type"), quoted("cas_rn")))

        ' A TestResults row is looked up in TestResultsQC; a row from any other table is looked up
        ' in TestResults.
        If row.Table.TableName = TestResults.TableName Then
            duplicateRow = TestResultsQC.Select(criteria.ToString()).FirstOrDefault()
        Else
            duplicateRow = TestResults.Select(criteria.ToString()).FirstOrDefault()
        End If

        ' Both rows of a duplicate pair are marked. On a later clean check, only this row is
        ' cleared; the other keeps ERR40 until it is checked itself.
        If Not IsNothing(duplicateRow) Then
            AddError(row, EddErrors.ERR40)
            AddError(duplicateRow, EddErrors.ERR40)
        Else
            RemoveError(row, EddErrors.ERR40)
        End If
    End Sub

#End Region

#Region "[ERR-30] If result_error_delta is null Then qc_original_conc cannot be a negative value."

    ''' <summary>
    ''' Raises ERR30 on qc_original_conc when result_error_delta is null or empty and
    ''' qc_original_conc parses to a negative number.
    ''' </summary>
    Private Sub ERR30(ByVal row As DataRow)
        '-- Do not run during initial loading of the package.
        ' EQEDD, check at beginning of event handler
        If IsLoading Then Exit Sub

        With row
            ' EQEDD, also don't run for detached records
            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If

            Dim qcOriginalConc As Double

            ' qc_original_conc "-0.5" with an empty delta raises the error; "5", text that is not
            ' a number, or any filled delta clears it.
            If (.IsNull("result_error_delta") OrElse .Item("result_error_delta") = "") AndAlso _
                (Not .IsNull("qc_original_conc") AndAlso Double.TryParse(.Item("qc_original_conc"), qcOriginalConc)) AndAlso qcOriginalConc < 0 Then
                AddError(row, .Table.Columns("qc_original_conc"), EddErrors.ERR30)
            Else
                RemoveError(row, .Table.Columns("qc_original_conc"), EddErrors.ERR30)
            End If
        End With
    End Sub

#End Region

#Region " [ERR-25] Please enter external_url in correct format."

    ''' <summary>
    ''' Runs on every change of external_url, loading included, and makes a synchronous HTTP
    ''' request, so the edit waits for the server's reply.
    ''' </summary>
    Friend Sub ERR_InvalidExternalUrl(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' A null URL is allowed and clears the error.
        If e.Row.IsNull("external_url") Then
            RemoveError(e.Row, e.Column, EddErrors.ERR25)
            Exit Sub
        End If

        Dim url As String = e.Row.Item("external_url").ToString()

        'Per EQuIS8 team, we replace the leading 'proxy.' with empty to verify the URL
        If url.ToLower().StartsWith("proxy.") Then
            ' Six characters are the length of "proxy.", which is matched without regard to case;
            ' the rest of the text must still form an absolute URI.
            url = url.Substring(6)
        End If

        Dim isValid As Boolean = False
        Try
            Dim uriResult As Uri = Nothing
            ' Relative or malformed text fails here, and no request is sent.
            isValid = Uri.TryCreate(url, UriKind.Absolute, uriResult)
            If isValid Then 'Second condition
                ' A HEAD request fetches only the status, not the page body.
                Dim req As Net.WebRequest = Net.WebRequest.Create(uriResult)
                req.Method = "HEAD"

                ' Only status 200 counts as valid. An error status makes GetResponse throw, and a
                ' scheme that does not return an HttpWebResponse makes the cast throw; both end in
                ' the Catch.
                Dim res As Net.HttpWebResponse = CType(req.GetResponse, Net.HttpWebResponse)
                isValid = res.StatusCode = Net.HttpStatusCode.OK
                res.Close()
            End If
        Catch ex As Exception
            ' Any failure, such as a network error, timeout, cast error or error status, marks the
            ' URL invalid.
            isValid = False
        End Try

        If isValid Then
            RemoveError(e.Row, e.Column, EddErrors.ERR25)
        Else
            AddError(e.Row, e.Column, EddErrors.ERR25)
        End If
    End Sub

#End Region

#Region "[ERR-31] Date values must not contain seconds or milliseconds."

    ''' <summary>
    ''' Checks whichever date column changed: values that parse as dates are passed to
    ''' ERR31_DateTime, and anything else clears the error.
    ''' </summary>
    Private Sub ERR31_CheckColumn(ByVal e As DataColumnChangeEventArgs)
        If IsLoading Then Exit Sub

        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        With e.Row
            Dim column As String = e.Column.ColumnName.ToLower()
            ' Clearing here does not exit. An empty value then fails TryParse below and is cleared
            ' once more.
            If .IsNull(column) OrElse e.Row(column) = "" Then
                RemoveError(e.Row, .Table.Columns(column), EddErrors.ERR31)
            End If
            Dim value As Object = .Item(column)
            Dim resultDate As Date
            ' Parsing uses the current culture, so only text that it reads as a date is checked
            ' for seconds.
            If Date.TryParse(value.ToString, resultDate) Then
                ERR31_DateTime(e, resultDate)
            Else
                RemoveError(e.Row, .Table.Columns(column), EddErrors.ERR31)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR31 on the changed column when the parsed value has a nonzero second or
    ''' millisecond: 10:30:15 is flagged, while 10:30:00.000 is cleared.
    ''' </summary>
    Private Sub ERR31_DateTime(ByVal e As DataColumnChangeEventArgs, ByVal val As DateTime)
        '-- Do not run during initial loading of the package.

        If IsLoading Then Exit Sub

        With e.Row

            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If

            Dim column As String = e.Column.ColumnName.ToLower()

            If val.Second <> 0 OrElse val.Millisecond <> 0 Then
                AddError(e.Row, .Table.Columns(column), EddErrors.ERR31)
            Else
                RemoveError(e.Row, .Table.Columns(column), EddErrors.ERR31)
            End If
        End With
    End Sub

#End Region

#Region "[ERR-32] Start Depth must be less than or equal to End Depth."

    ''' <summary>
    ''' Raises ERR32 on both depth columns when start_depth is greater than end_depth; equal depths
    ''' pass.
    ''' </summary>
    Private Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)

        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        With e.Row
            Dim startDepth As Decimal
            Dim endDepth As Decimal
            ' Both values must parse as Decimal: start 5 and end 3 raise the error on both
            ' columns, start 3 and end 3 clear it, and text that is not a number clears it.
            If (Not .IsNull("start_depth")) AndAlso (Not .IsNull("end_depth")) AndAlso Decimal.TryParse(.Item("start_depth"), startDepth) _
                AndAlso Decimal.TryParse(.Item("end_depth"), endDepth) AndAlso startDepth.CompareTo(endDepth) > 0 Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR32)
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR32)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR32)
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR32)
            End If
        End With
    End Sub

#End Region

#Region "[ERR-33] If any of the fields Start Depth, End Depth and Depth Unit are populated, then all of the fields must be populated."

    ''' <summary>
    ''' Once any of start_depth, end_depth or depth_unit holds a value, each of the three that is
    ''' missing gets its own ERR33.
    ''' </summary>
    Private Sub ErrorStartEndAndDepthAreRequired(ByVal e As DataColumnChangeEventArgs)
        If IsLoading Then
            Exit Sub
        End If

        With e.Row
            If .RowState = DataRowState.Detached Then
                Exit Sub
            End If

            ' The fields are required only when at least one of them is populated.
            Dim anyPopulated As Boolean = ColHasValue(e.Row, "start_depth") OrElse ColHasValue(e.Row, "end_depth") OrElse ColHasValue(e.Row, "depth_unit")

            ' Null, Nothing and empty text all count as missing. If only depth_unit is filled,
            ' start_depth and end_depth are both flagged.
            If anyPopulated AndAlso ((.IsNull("start_depth") OrElse .Item("start_depth") = Nothing) OrElse String.IsNullOrEmpty(.Item("start_depth"))) Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR33)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR33)
            End If

            If anyPopulated AndAlso ((.IsNull("end_depth") OrElse .Item("end_depth") = Nothing) OrElse String.IsNullOrEmpty(.Item("end_depth"))) Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR33)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR33)
            End If

            ' When none of the three has a value, the Else branches clear all three errors.
            If anyPopulated AndAlso ((.IsNull("depth_unit") OrElse .Item("depth_unit") = Nothing) OrElse String.IsNullOrEmpty(.Item("depth_unit"))) Then
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR33)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR33)
            End If
        End With
    End Sub

#End Region

#Region "[ERR-34] If start_depth is populated then end_depth is required."

    ''' <summary>
    ''' Pairs the depths: a missing start with a present end raises ERR35 on start_depth, and a
    ''' present start with a missing end raises ERR34 on end_depth.
    ''' </summary>
    Private Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        With e.Row
            ' Comparing an Object to Nothing treats empty text as equal, so an empty string counts
            ' as missing along with DBNull.
            Dim startDepthMissing As Boolean = (.IsNull("start_depth")) OrElse (.Item("start_depth") = Nothing)
            Dim endDepthMissing As Boolean = (.IsNull("end_depth")) OrElse (.Item("end_depth") = Nothing)

            ' Only one of the two errors can apply at a time, so each branch that raises one also
            ' clears the other.
            If startDepthMissing AndAlso Not endDepthMissing Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR35)
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR34)
            ElseIf Not startDepthMissing AndAlso endDepthMissing Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR34)
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR35)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR34)
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR35)
            End If
        End With
    End Sub

#End Region

#Region "[ERR-37] The values in the following field must be greater than or equal to 0."

    ''' <summary>
    ''' Raises ERR37 on the changed column when its value parses as a negative number: "-1" is
    ''' flagged, "0" passes.
    ''' </summary>
    Private Sub ERR37(ByVal e As DataColumnChangeEventArgs)
        '--Do not run during initial loading of the package.
        If IsLoading OrElse e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        With e.Row
            Dim errValue As Double

            ' Comment rows, nulls and text that is not a number clear the error and are never
            ' flagged.
            If Not IsCommentRow(e.Row) AndAlso Not .IsNull(e.Column) AndAlso Double.TryParse(.Item(e.Column).ToString, errValue) AndAlso errValue < 0 Then
                AddError(e.Row, e.Column, EddErrors.ERR37)
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR37)
            End If
        End With
    End Sub

#End Region

#End Region

#End Region
End Class
