' Supplies the callbacks an EDD format uses while moving EDD rows into target database tables. The
' Boolean Populate and Has functions decide from null checks on the EDD row whether a target row
' is created. The mapping functions compute a target value, and some also write other target
' columns or add lookup rows to sibling tables in the target DataSet. Grid callbacks keep paired
' cells refreshed and fill file details once a file is chosen, and PopulatePreSamplingEdd preloads
' EDD tables from planned samples for one task. GetTestID and GetAnalyticMethod keep per-instance
' caches, so what they return depends on earlier calls.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System.IO
Imports System.Text


Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region " Class Level Declarations "

    ''' <summary>
    ''' The fields that identify a test in dt_test.
    ''' </summary>
    Private Structure TestAlternateKey
        Dim sample_id As Integer
        Dim analytic_method As String
        Dim fraction As String
        Dim test_type As String
        Dim column_number As String
        ''' <summary>
        ''' GetTestID treats DateTime.MinValue here as "no analysis date" and leaves the date out of
        ''' its filter.
        ''' </summary>
        Dim analysis_date As Date
    End Structure

#End Region

#Region " Conditional Population Determiner Subs "

    ''' <summary>
    ''' Editing either param_value or param_unit re-raises AfterCellUpdate for both cells, so the
    ''' pair is always refreshed together. The column key is lowercased first, so the match ignores
    ''' case.
    ''' </summary>
    Private Sub SampleParameter_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "param_value", "param_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("param_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("param_unit"))
        End Select

    End Sub
    ''' <summary>
    ''' Cancelling the dialog leaves the cell and its related file fields unchanged. Otherwise the
    ''' cell keeps only the file name, while the full path goes to PopulatedFileFields so the file
    ''' can be inspected.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim opfd As New System.Windows.Forms.OpenFileDialog
        With opfd
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|" &
                "PDF Files (*.pdf)|*.pdf|" &
                "Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            If .ShowDialog = DialogResult.Cancel Then Exit Sub
        End With

        e.Cell.Value = IO.Path.GetFileName(opfd.FileName)
        PopulatedFileFields(e, opfd.FileName)

    End Sub
    ''' <summary>
    ''' Fills file_type, file_date and content in the same grid row as the chosen file, or sets all
    ''' three to DBNull when the path does not exist.
    ''' </summary>
    Public Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        Dim cells As Object = e.cell.row.cells
        If File.Exists(filename) Then
            Dim filecolumn As EarthSoft.EDP.EddColumn
            filecolumn = Files.Columns.Item("file_type")
            ' Without a lookup, the raw extension is stored with its leading dot, for example
            ' ".pdf".
            If filecolumn.Lookup Is Nothing Then
                cells.Item("file_type").value = Path.GetExtension(filename)
            Else
                Dim dataview As DataView
                dataview = filecolumn.Lookup
                Dim rows() As DataRowView
                ' FindRows searches on the lookup view's sort key, so a match is found only when
                ' that view is sorted on the extension value. With no match, the code falls back
                ' to the raw extension.
                rows = dataview.FindRows(Path.GetExtension(filename))
                If rows.Length > 0 Then
                    cells.Item("file_type").value = rows(0).Item("file_type")
                Else
                    cells.Item("file_type").value = Path.GetExtension(filename)
                End If
            End If
            cells.Item("file_date").value = File.GetCreationTime(filename)
            Try
                ' content holds Base64 of the UTF-16 bytes of "edp.file::" followed by the full
                ' path, which is a reference to the file rather than its data. An encoding failure
                ' leaves content unchanged.
                cells.item("content").value = Convert.ToBase64String(New Text.UnicodeEncoding().GetBytes("edp.file::" + filename))
            Catch ex As Exception

            Finally

            End Try
        Else
            cells.Item("file_type").value = DBNull.Value
            cells.Item("file_date").value = DBNull.Value
            cells.Item("content").value = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Ignores all of its arguments and returns the class's remap_code value.
    ''' </summary>
    Public Overrides Function RemapCode(ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As String
        Return remap_code
    End Function
    Private Function GetRemapCode() As String
        Dim results() As DataRow
        ' Matches rt_remap rows whose remark equals the selected facility code, with quotes
        ' doubled for the filter. When no row matches, the class's remap_code is returned instead.
        results = FormatDefinition.package.Tables("rt_remap").Select(String.Format("remark='{0}'", FormatDefinition.package.Connection.SelectedFacility.Code.Replace("'", "''")))
        If results.Length > 0 Then
            Return results(0)("remap_code").ToString()
        Else
            Return remap_code
        End If
    End Function
    Private _cachedTestId As Integer
    Private _alternateKey As TestAlternateKey
    ''' <summary>
    ''' Builds the alternate key for the EDD row and returns the test_id of the first dt_test row
    ''' that matches it, or -1 when none does. Field result rows use fixed test_type "INITIAL" and
    ''' column_number "NA". Other rows take every key part from their own columns.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer

        'Get Test Alternate Key Fields
        Dim test_key As TestAlternateKey
        test_key.sample_id = GetSampleId(eddRow, targetRow)
        Select Case eddRow.Table.TableName
            Case FieldResults.TableName
                test_key.analytic_method = eddRow("analytic_method").ToString()
                ' result_date must hold text that CDate can parse, because its ToString is
                ' converted directly.
                test_key.analysis_date = CDate(eddRow("result_date").ToString())
                test_key.fraction = eddRow("fraction").ToString()
                test_key.test_type = "INITIAL"
                test_key.column_number = "NA"

            Case Else
                test_key.analytic_method = eddRow("lab_anl_method_name").ToString()
                test_key.analysis_date = GetAnalysisDate(eddRow)
                ' A DBNull column gives an empty string through ToString, and the filter below
                ' then leaves out that condition.
                test_key.fraction = eddRow("total_or_dissolved").ToString()
                test_key.column_number = eddRow("column_number").ToString()
                test_key.test_type = eddRow("test_type").ToString()
        End Select

        ' Compares every field with the key from the previous call. Consecutive rows for the same
        ' test skip the DataView search, and a cached -1 is returned the same way.
        If _alternateKey.Equals(test_key) Then Return _cachedTestId

        _alternateKey = test_key

        Dim sql As New System.Text.StringBuilder(255)
        ' Example: sample 12 with method "8260B" and an empty fraction gives "sample_id = '12' AND
        ' analytic_method = '8260B'" plus only the date, column and type clauses whose values are
        ' present.
        sql.Append("sample_id = '" & test_key.sample_id & "' " & _
                   "AND analytic_method = '" & test_key.analytic_method.Replace("'", "''") & "' ")
        If Not test_key.analysis_date.Equals(DateTime.MinValue) Then
            ' The date is written as a #...# literal in a fixed invariant pattern, so the filter
            ' matches to the second.
            sql.Append(" AND analysis_date = #" & test_key.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
        End If
        If test_key.fraction.Length > 0 Then
            sql.Append(" AND fraction = '" & test_key.fraction.Replace("'", "''") & "' ")
        End If
        If test_key.column_number.Length > 0 Then
            sql.Append(" AND column_number = '" & test_key.column_number.Replace("'", "''") & "' ")
        End If
        If test_key.test_type.Length > 0 Then
            sql.Append(" AND test_type = '" & test_key.test_type.Replace("'", "''") & "' ")
        End If

        Dim dataView As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
        ' The filter is set on dt_test's shared DefaultView and stays in place after this call.
        dataView.RowFilter = sql.ToString()
        If dataView.Count > 0 Then
            _cachedTestId = CInt(dataView(0)("test_id"))
        Else
            _cachedTestId = -1
        End If

        Return _cachedTestId


    End Function

    Public Function Populate_dt_measure_datum(eddRow As DataRow) As Boolean
        ' A datum row is created only when datum_start_date has a value.
        If Not eddRow.IsNull("datum_start_date") Then Return True

        Return False

    End Function
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        ' True when at least one listed property column, or geologic_unit_code, is non-null. For
        ' example, a row with only k filled returns True, and a row with every column null returns
        ' False.
        Return Not (eddRow("geo_sample_code") Is DBNull.Value _
                   AndAlso eddRow("e") Is DBNull.Value _
               AndAlso eddRow("e_max") Is DBNull.Value _
               AndAlso eddRow("e_min") Is DBNull.Value _
               AndAlso eddRow("n") Is DBNull.Value _
               AndAlso eddRow("specific_gravity") Is DBNull.Value _
               AndAlso eddRow("w") Is DBNull.Value _
               AndAlso eddRow("opt_w") Is DBNull.Value _
               AndAlso eddRow("s") Is DBNull.Value _
               AndAlso eddRow("k") Is DBNull.Value _
               AndAlso eddRow("k_unit") Is DBNull.Value _
               AndAlso eddRow("unit_wt") Is DBNull.Value _
               AndAlso eddRow("sat_unit_wt") Is DBNull.Value _
               AndAlso eddRow("dry_unit_wt") Is DBNull.Value _
               AndAlso eddRow("dry_unit_wt_max") Is DBNull.Value _
               AndAlso eddRow("dry_unit_wt_min") Is DBNull.Value _
               AndAlso eddRow("density_unit") Is DBNull.Value _
               AndAlso eddRow("rel_density") Is DBNull.Value _
               AndAlso eddRow("rel_compaction") Is DBNull.Value _
               AndAlso eddRow("consistency") Is DBNull.Value _
               AndAlso eddRow("organic_carbon") Is DBNull.Value _
               AndAlso eddRow("organic_carbon_unit") Is DBNull.Value _
                   AndAlso eddRow("material_type") Is DBNull.Value) _
               OrElse
               Not (eddRow("geologic_unit_code") Is DBNull.Value)
    End Function
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        ' True when any Atterberg limit, geo_sample_code or activity is non-null.
        Return Not (eddRow("geo_sample_code") Is DBNull.Value _
                   AndAlso eddRow("liquid_limit") Is DBNull.Value _
               AndAlso eddRow("plastic_limit") Is DBNull.Value _
               AndAlso eddRow("shrinkage_limit") Is DBNull.Value _
               AndAlso eddRow("flow_index") Is DBNull.Value _
                   AndAlso eddRow("plasticity_index") Is DBNull.Value) _
               OrElse
               Not (eddRow("activity") Is DBNull.Value)
    End Function
    ''' <summary>
    ''' Returns liquid_limit, and also links the target row to its sample: through the connection's
    ''' current sample id when the target has sample_id, otherwise through geo_sample_code copied
    ''' into sys_sample_code.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        If targetRow.Table.Columns.Contains("sample_id") Then
            targetRow("sample_id") = Connection.CurrentId(EarthSoft.Common.Data.Connection.Ids.Sample)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow("sys_sample_code") = eddRow("geo_sample_code")
        End If

        Return eddRow("liquid_limit")

    End Function
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        With eddRow
            ' Both coordinate identifier and type are required. Without them, the function falls
            ' through to False whatever else is filled.
            If Not .IsNull("coord_identifier") AndAlso Not .IsNull("coord_type_code") Then
                ' With the identifier and type present, one non-null descriptive field or rank is
                ' enough to create the coordinate row.
                Return Not (.IsNull("observation_date") AndAlso .IsNull("x_coord") AndAlso .IsNull("y_coord") AndAlso .IsNull("surf_elev") AndAlso .IsNull("elev_unit") AndAlso .IsNull("source_scale") AndAlso .IsNull("subcontractor_name_code") AndAlso
               .IsNull("horz_accuracy_value") AndAlso .IsNull("horz_accuracy_unit") AndAlso .IsNull("horz_datum_code") AndAlso .IsNull("horz_collect_method_code") AndAlso .IsNull("elev_accuracy_value") AndAlso .IsNull("elev_accuracy_unit") AndAlso .IsNull("elev_datum_code") AndAlso
               .IsNull("elev_collect_method_code") AndAlso .IsNull("verification_code") AndAlso .IsNull("reference_point") AndAlso .IsNull("geometric_type_code")) OrElse
               Not .IsNull("rank")
            End If
        End With
        Return False
    End Function
    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        ' A well row is needed when either depth to bedrock or top of casing elevation is given.
        Return Not eddRow.IsNull("depth_to_bedrock") OrElse Not eddRow.IsNull("top_casing_elev")
    End Function
    Public Function HasSubfacilityCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_code")
    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function
    ''' <summary>
    ''' Adds a "Validator" company type row on first use, when the target DataSet has an
    ''' rt_company_type table, so rows mapped to it have a lookup entry. The values are positional:
    ''' code, description, status "A" and the target row's ebatch.
    ''' </summary>
    Public Function CompanyType_Validator(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As DataTable = targetRow.Table.DataSet.Tables("rt_company_type")

        If table IsNot Nothing Then
            If table.Select(" company_type = 'Validator' ").Length = 0 Then
                ' Added at most once, because the Select above finds the row on later calls.
                table.Rows.Add("Validator", "Validator", "A", targetRow("ebatch"))
            End If
        End If

        Return "Validator"

    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function
    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function
    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

#End Region

#Region " PreSamplingSdf "

    ''' <summary>
    ''' Fills EDD tables for a task from planned samples and tests, and returns a suggested name
    ''' such as "T1_Field.FAC.FormatName" for task T1 and facility code FAC. FieldOrLab is matched
    ''' ignoring case but placed in the name as passed. Any value other than field or lab fills
    ''' nothing but still returns a name.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
        ' This sample query is shared by the field and lab branches. Task codes have single quotes
        ' doubled, and the facility id comes from the connection.
        Dim sql As String = String.Format("select s.sys_sample_code, s.parent_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, s.sample_source, s.sample_date, " & _
                                          "s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" " & _
                                          "from dt_planned_sample s " &
                                          "where s.facility_id = {0} " & _
                                          "and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        Dim Tbl As EddTable

        Select Case FieldOrLab.ToLower
            Case "field"
                Tbl = DirectCast(Efd.Tables("FieldSample_v1"), EddTable)
                ' Every fill is wrapped in InitializeLoad and FinalizeLoad on the same EddTable,
                ' which frames the bulk load of that table.
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(sql))
                Tbl.FinalizeLoad()
                ' Field results come from planned tests whose method-analyte group type contains
                ' FIELD in any case. Each row is one sample and analyte pair, ordered by location
                ' and sample.
                sql = "select s.facility_id, s.task_code, s.sys_loc_code, s.parent_sample_code, " & _
                        "s.sys_sample_code, s.sample_date as result_date, " & _
                        "s.matrix_code as sample_matrix_code, mag.cas_rn, a.chemical_name, " & _
                        "s.sampling_company_code " & _
                        "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                        "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " & _
                        "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                        "inner join rt_mth_anl_group gr on pt.mth_anl_group_code = gr.method_analyte_group_code " & _
                        "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                        "where s.facility_id = {0} " & _
                        "and s.task_code = '{1}' " & _
                        "and upper(gr.group_type) like '%FIELD%'" & _
                        "order by s.sys_loc_code, s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                Tbl = DirectCast(Efd.Tables("FieldResults_v1"), EddTable)
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(sql))
                Tbl.FinalizeLoad()
                Tbl = DirectCast(Efd.Tables("Task_v1"), EddTable)
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                Tbl.FinalizeLoad()

                Tbl = DirectCast(Efd.Tables("Location_v1"), EddTable)
                Tbl.InitializeLoad()
                ' Only locations that have a dt_well row and a planned sample in this task are
                ' loaded. The facility's coordinate type and top of casing elevation are added to
                ' each location.
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, w.top_casing_elev " +
                        "from vw_location l inner join dt_well w on l.sys_loc_code = w.sys_loc_code " +
                        "inner join dt_facility f on l.facility_id = f.facility_id " +
                        "where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') " +
                        "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                Tbl.FinalizeLoad()

                Tbl = DirectCast(Efd.Tables("Well_v1"), EddTable)
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), w.top_casing_elev from dt_location l inner join dt_well w on w.sys_loc_code = l.sys_loc_code where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                Tbl.FinalizeLoad()

                Tbl = DirectCast(Efd.Tables("Lithology_v1"), EddTable)
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(String.Format("select * from dt_lithology where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                Tbl.FinalizeLoad()
            Case "lab"
                Tbl = DirectCast(Efd.Tables("LabSample_v1"), EddTable)

                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(sql))
                Tbl.FinalizeLoad()
                ' Lab rows report the planned sample date as analysis_date and a fixed
                ' analysis_location of 'LB'. The lab code and method come from the contract
                ' method, which is outer-joined and so may be null.
                sql = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, " & _
                      "s.sample_date as analysis_date, s.matrix_code as sample_matrix_code, 'LB' as analysis_location, spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code " & _
                      "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                      "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " & _
                      "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                      "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                      "where s.facility_id = {0} " & _
                      "and s.task_code = '{1}' " & _
                      "order by s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                Tbl = DirectCast(Efd.Tables("TestResults_v1"), EddTable)
                Tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, Tbl.TableName, New SafeSqlString(sql))
                Tbl.FinalizeLoad()

            Case Else
                'do not fill anything
        End Select

        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)
    End Function

#End Region

#Region "Manual Mapping Functions"

    ''' <summary>
    ''' Copies the EDD SIZE value to whichever of SIZE or EQUIP_SIZE the target table has, and sets
    ''' neither if it has neither. The return value is the remark, or an empty string when remark is
    ''' null.
    ''' </summary>
    Public Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow("SIZE") = eddRow("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow("EQUIP_SIZE") = eddRow("SIZE")
        End If

        If eddRow.IsNull("remark") Then Return String.Empty

        Return eddRow("remark")

    End Function
    ''' <summary>
    ''' Returns a Double when result_value parses, otherwise DBNull. For example, "1.5" gives 1.5,
    ''' while "" and "ND" give DBNull. Parsing uses the current culture.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        Dim result_value As String = eddRow("result_value").ToString()
        Dim tempDouble As Double
        If result_value <> "" AndAlso Double.TryParse(result_value, tempDouble) Then
            Return tempDouble
        Else
            Return DBNull.Value
        End If
    End Function

    Public Function Populate_lnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        ' Values are positional and must follow rt_analyte_detail's column order. A row is added
        ' only for a cas_rn not already present.
        Dim table As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        If table.Select(String.Format("cas_rn = '{0}'", eddRow("lnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            table.Rows.Add(eddRow("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        ' The cas_rn is returned whether or not a detail row was added.
        Return eddRow("lnapl_cas_rn")

    End Function
    ''' <summary>
    ''' Works like the LNAPL routine above, but on the dnapl_cas_rn column.
    ''' </summary>
    Public Function Populate_dnapl_analyte_detail(eddRow As DataRow, targetRow As DataRow) As String
        Dim table As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        If table.Select(String.Format("cas_rn = '{0}'", eddRow("dnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            table.Rows.Add(eddRow("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        Return eddRow("dnapl_cas_rn")

    End Function
    ''' <summary>
    ''' Unlike Populate_dt_static_props, this looks only at geologic_unit_code.
    ''' </summary>
    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("geologic_unit_code")

    End Function

    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function
    Public Function HasTaskCode2(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code_2")
    End Function
    Public Function HasTaskCodeAndTaskCode2(ByVal eddRow As DataRow) As Boolean
        ' True only when task_code is present and task_code_2 is null. A row with both codes
        ' returns False.
        Return (Not eddRow.IsNull("task_code")) AndAlso (eddRow.IsNull("task_code_2"))
    End Function
    Public Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function
    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function
    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_sdg")
    End Function
    ''' <summary>
    ''' Returns the analytic method configured in st_config for this format's schema id, or "FIELD
    ''' MEASURE" when the table or setting is missing. The Static local keeps the value for this
    ''' handler instance, and the fallback is non-empty, so the database is queried at most once.
    ''' </summary>
    Public Function GetAnalyticMethod(ByVal eddrow As DataRow) As String

        Static analytic_method As String = String.Empty

        If analytic_method.Length = 0 Then
            Dim sql As String
            ' The connection's type name picks the catalog: INFORMATION_SCHEMA.TABLES for
            ' SqlConnection, otherwise the user_tables view with the upper-case table name.
            If Connection.GetType().Name = "SqlConnection" Then
                sql = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                sql = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If
            If Connection.ExecuteScalar(sql) Is Nothing Then
                analytic_method = "FIELD MEASURE"
                Return analytic_method
            Else
                ' The config key, section, object type and value are all compared in lower case,
                ' so stored casing does not matter.
                sql = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", FormatDefinition.Schema.Id.Replace("'", "''").ToLower)
                Dim rtnValue As Object = Connection.ExecuteScalar(sql)
                If rtnValue IsNot Nothing AndAlso rtnValue.ToString.Length > 0 Then
                    analytic_method = rtnValue.ToString()
                Else
                    analytic_method = "FIELD MEASURE"
                End If
                Return analytic_method
            End If
        Else
            Return analytic_method
        End If

    End Function
    ''' <summary>
    ''' Drops seconds and fractions of a second, so 10:15:42.7 becomes 10:15:00 on the same day. A
    ''' null date stays DBNull.
    ''' </summary>
    Public Function GetFileDate(ByVal eddRow As DataRow) As Object

        If eddRow.IsNull("file_date") Then Return DBNull.Value

        Dim file_date As Date = CType(eddRow("file_date"), Date)
        Return New Date(file_date.Year, file_date.Month, file_date.Day, file_date.Hour, file_date.Minute, 0)

    End Function

    ''' <summary>
    ''' Ensures rt_matrix_class has a "LAB" row, with status "A" and the target row's ebatch, before
    ''' returning "LAB" as the mapped value. Nothing is added when the DataSet has no such table.
    ''' </summary>
    Public Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")

        If table IsNot Nothing Then
            If table.Select(" matrix_class = 'LAB' ").Length = 0 Then
                table.Rows.Add("LAB", "LAB", "A", targetRow("ebatch"))
            End If
        End If

        Return "LAB"

    End Function

#End Region

End Class
