Imports System.Data
Imports Xunit

Public Class ExportTests

    ''' <summary>The host's target tables, as its mapping builds them, with the columns these functions touch.</summary>
    Private Shared Function Targets() As DataSet
        ' Builds in-memory copies of the export target tables, with just the columns that the
        ' tested handler functions read or write.
        Dim data As New DataSet
        Dim test = data.Tables.Add("dt_test")
        test.Columns.Add("test_id", GetType(Integer)) : test.Columns.Add("sample_id", GetType(Integer)) : test.Columns.Add("analytic_method")
        test.Columns.Add("analysis_date", GetType(Date)) : test.Columns.Add("fraction") : test.Columns.Add("column_number") : test.Columns.Add("test_type")
        test.Columns.Add("ebatch")
        Dim sample = data.Tables.Add("dt_sample")
        sample.Columns.Add("sample_id", GetType(Integer)) : sample.Columns.Add("sys_sample_code")
        ' Both reference tables get generic columns, and their first column is renamed to its real
        ' key below.
        For Each name In {"rt_company_type", "rt_matrix_class"}
            Dim table = data.Tables.Add(name)
            For Each column In {"code", "description", "status_flag", "ebatch"}
                table.Columns.Add(column)
            Next
        Next
        data.Tables("rt_company_type").Columns(0).ColumnName = "company_type"
        data.Tables("rt_matrix_class").Columns(0).ColumnName = "matrix_class"
        Dim detail = data.Tables.Add("rt_analyte_detail")
        For Each column In {"cas_rn", "a", "b", "c", "status_flag"}
            detail.Columns.Add(column)
        Next
        Dim equipment = data.Tables.Add("dt_equipment")
        equipment.Columns.Add("EQUIP_SIZE") : equipment.Columns.Add("ebatch")
        ' Sample 7 is S-1. Tests 70 and 71 differ in method, analysis date and fraction, and both
        ' leave ebatch null.
        sample.Rows.Add(7, "S-1")
        test.Rows.Add(70, 7, "SW8260", #1/7/2024 9:00:00 AM#, "T", "NA", "INITIAL")
        test.Rows.Add(71, 7, "FIELD", #1/5/2024 10:30:00 AM#, "N", "NA", "INITIAL")
        Return data
    End Function

    Private Shared Function Target(data As DataSet, table As String) As DataRow
        Dim row = data.Tables(table).NewRow
        ' Sets ebatch to "42" wherever the table has that column, so tests can see the batch
        ' copied into the reference rows that a function adds.
        If row.Table.Columns.Contains("ebatch") Then row("ebatch") = "42"
        Return row
    End Function

    <Fact>
    Public Sub GetTestID_ByTheTestKey()
        Dim host As New Host
        Dim data = Targets()
        ' The lab result's sample, method, date, total_or_dissolved, column and test type all
        ' match test 70.
        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1", "lab_anl_method_name", "SW8260", "analysis_date", "2024-01-07 09:00", "total_or_dissolved", "T", "column_number", "NA", "test_type", "INITIAL")
        Assert.Equal(70, host.Handler.GetTestID(result, Target(data, "dt_test")))
        ' The field result is keyed by analytic_method, result_date and fraction, which match test
        ' 71.
        Dim field = host.Row("FieldResults_v1", "sys_sample_code", "S-1", "analytic_method", "FIELD", "result_date", "2024-01-05 10:30", "fraction", "N")
        Assert.Equal(71, host.Handler.GetTestID(field, Target(data, "dt_test")))
        ' Fraction D matches no test, so -1 is returned.
        Host.Edit(field, "fraction", "D")
        Assert.Equal(-1, host.Handler.GetTestID(field, Target(data, "dt_test")))
    End Sub

    <Fact>
    Public Sub LocationPredicates()
        Dim host As New Host
        Dim h = host.Handler
        Dim row = host.Row("Location_v1", "sys_loc_code", "MW-01")
        ' A location carrying only its code satisfies none of these predicates.
        Assert.False(h.Populate_dt_coordinate(row) OrElse h.Populate_dt_well(row) OrElse h.HasSubfacilityCode(row) OrElse h.Populate_rt_company(row) OrElse h.Populate_dt_well_segment(row) OrElse h.Populate_dt_measure_datum(row))
        Host.Edit(row, "coord_type_code", "LATLONG", "coord_identifier", "1", "x_coord", "1", "y_coord", "2", "top_casing_elev", "100", "subfacility_code", "A",
                  "subcontractor_name_code", "DRILLCO", "depth_to_top_of_screen", "5", "datum_start_date", "2024-01-01")
        Assert.True(h.Populate_dt_coordinate(row) AndAlso h.Populate_dt_well(row) AndAlso h.HasSubfacilityCode(row) AndAlso h.Populate_rt_company(row) AndAlso h.Populate_dt_well_segment(row) AndAlso h.Populate_dt_measure_datum(row))
        ' With x, y and subcontractor cleared, coord_type_code and coord_identifier alone do not
        ' make Populate_dt_coordinate true.
        Host.Edit(row, "x_coord", Nothing, "y_coord", Nothing, "subcontractor_name_code", Nothing)
        Assert.False(h.Populate_dt_coordinate(row))
        ' Adding rank alone makes it true again.
        Host.Edit(row, "rank", "1")
        Assert.True(h.Populate_dt_coordinate(row))
    End Sub

    <Fact>
    Public Sub GeoSamplePredicates()
        Dim host As New Host
        Dim h = host.Handler
        Dim row = host.Row("GeoSample_v1", "geo_sample_code", "G-1")
        ' geo_sample_code alone satisfies the static-props and atterberg predicates but not
        ' PopulateStaticProp.
        Assert.True(h.Populate_dt_static_props(row) AndAlso h.Populate_dt_atterberg(row))
        Assert.False(h.PopulateStaticProp(row))
        Host.Edit(row, "geo_sample_code", Nothing)
        Assert.False(h.Populate_dt_static_props(row) OrElse h.Populate_dt_atterberg(row))
        ' With the code cleared, geologic_unit_code and activity are enough to make all three
        ' predicates true.
        Host.Edit(row, "geologic_unit_code", "CLAY", "activity", "0.5")
        Assert.True(h.PopulateStaticProp(row) AndAlso h.Populate_dt_static_props(row) AndAlso h.Populate_dt_atterberg(row))
    End Sub

    <Fact>
    Public Sub SampleAndResultPredicates()
        Dim host As New Host
        Dim h = host.Handler
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1", "task_code", "T1")
        ' HasTaskCodeAndTaskCode2 is true while only task_code is set.
        Assert.True(h.HasTaskCode(sample) AndAlso h.HasTaskCodeAndTaskCode2(sample))
        Assert.False(h.HasTaskCode2(sample) OrElse h.HasChainOfCustody(sample) OrElse h.HasSampleDeliveryGroup(sample))
        Host.Edit(sample, "task_code_2", "T2", "chain_of_custody", "C1", "sample_delivery_group", "SDG1")
        Assert.True(h.HasTaskCode2(sample) AndAlso h.HasChainOfCustody(sample) AndAlso h.HasSampleDeliveryGroup(sample))
        ' Once task_code_2 is also set, it turns false.
        Assert.False(h.HasTaskCodeAndTaskCode2(sample))
        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1", "lab_sdg", "SDG1")
        Assert.True(h.HasLabSdg(result))
        Assert.False(h.Populate_lab_name_code(result))
        ' Populate_construct_contractor is false without a construct_contractor value and true
        ' with one.
        Assert.False(h.Populate_construct_contractor(host.Row("Well_v1", "sys_loc_code", "MW-01")))
        Assert.True(h.Populate_construct_contractor(host.Row("Well_v1", "sys_loc_code", "MW-02", "construct_contractor", "DRILLCO")))
    End Sub

    <Fact>
    Public Sub ReferenceRows_AddedOnce()
        Dim host As New Host
        Dim data = Targets()
        Dim row = host.Row("TestResultsVal_v1", "sys_sample_code", "S-1")
        ' Each function runs twice. The assertions after the loop show that the second call adds
        ' no duplicate reference rows.
        For i = 1 To 2
            Assert.Equal("Validator", host.Handler.CompanyType_Validator(row, Target(data, "dt_test")))
            Assert.Equal("LAB", host.Handler.MatrixClass_LAB(row, Target(data, "dt_test")))
            Assert.Equal("FIELD", host.Handler.MatrixClass_FIELD(row, Target(data, "dt_test")))
        Next
        ' The single rt_company_type row holds code and description "Validator", status "A", and
        ' the batch "42" from the target row.
        Assert.Equal({"Validator", "Validator", "A", "42"}, data.Tables("rt_company_type").Rows.Cast(Of DataRow).Single.ItemArray)
        ' One matrix-class row each, in call order: LAB, then FIELD.
        Assert.Equal({"LAB", "FIELD"}, data.Tables("rt_matrix_class").Rows.Cast(Of DataRow).Select(Function(r) r("matrix_class")))
    End Sub

    <Fact>
    Public Sub ValueFunctions()
        Dim host As New Host
        Dim data = Targets()
        Dim equipment = host.Row("Equipment_v1", "equipment_code", "P-1", "SIZE", "2 in")
        Dim equipmentRow = Target(data, "dt_equipment")
        ' The SIZE value is written to the target's EQUIP_SIZE column, and the return value is the
        ' remark, which is empty when no remark is set.
        Assert.Equal("", host.Handler.dt_equipment_size(equipment, equipmentRow))
        Assert.Equal("2 in", equipmentRow("EQUIP_SIZE"))
        Host.Edit(equipment, "remark", "spare")
        Assert.Equal("spare", host.Handler.dt_equipment_size(equipment, equipmentRow))

        Dim result = host.Row("BasicResults_v1", "sys_loc_code", "MW-01", "result_value", "12.5")
        ' A numeric result comes back as the number 12.5. A qualified value such as "<0.5" yields
        ' DBNull.
        Assert.Equal(12.5, host.Handler.GetResultValue(result, equipmentRow))
        Host.Edit(result, "result_value", "<0.5")
        Assert.Equal(DBNull.Value, host.Handler.GetResultValue(result, equipmentRow))

        Dim level = host.Row("WaterLevel_v1", "sys_loc_code", "MW-01", "lnapl_cas_rn", "LNAPL", "dnapl_cas_rn", "DNAPL")
        ' Each function returns its cas_rn. Calling the LNAPL function again adds no second row,
        ' so the rows appear in first-use order with status "R".
        Assert.Equal("LNAPL", host.Handler.Populate_lnapl_analyte_detail(level, equipmentRow))
        Assert.Equal("DNAPL", host.Handler.Populate_dnapl_analyte_detail(level, equipmentRow))
        Assert.Equal("LNAPL", host.Handler.Populate_lnapl_analyte_detail(level, equipmentRow))
        Assert.Equal({"LNAPL", "DNAPL"}, data.Tables("rt_analyte_detail").Rows.Cast(Of DataRow).Select(Function(r) r("cas_rn")))
        Assert.Equal("R", data.Tables("rt_analyte_detail").Rows(0)("status_flag"))

        Dim geo = host.Row("GeoSample_v1", "geo_sample_code", "G-1")
        Dim atterberg = New DataTable("dt_atterberg")
        atterberg.Columns.Add("sys_sample_code")
        Dim atterbergRow = atterberg.NewRow
        ' With no liquid_limit the result is DBNull, but the sample code is still written to the
        ' target.
        Assert.True(IsDBNull(host.Handler.GetLiquidLimit(geo, atterbergRow)))
        Assert.Equal("G-1", atterbergRow("sys_sample_code"))
    End Sub

    <Fact>
    Public Sub FileFunctions()
        Dim host As New Host
        Dim file = host.Row("Files_v1", "file_name", "a.pdf", "file_date", "2024-01-05 14:37:52", "content", "QUJD")
        ' The seconds are dropped: 14:37:52 becomes 2:37 PM.
        Assert.Equal(#1/5/2024 2:37:00 PM#, host.Handler.GetFileDate(file))
        Dim fileTable = New DataTable("dt_file")
        fileTable.Columns.Add("file_type")
        ' Without an external URL, the stored content is returned unchanged.
        Assert.Equal("QUJD", host.Handler.GetFileContent(file, fileTable.NewRow))
        Host.Edit(file, "external_url", "http://example.invalid/a.pdf")
        Dim row = fileTable.NewRow
        ' With an external URL set, the content becomes the Base64 of that URL's bytes in
        ' Encoding.Default, and file_type is set to ".uri".
        Assert.Equal(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes("http://example.invalid/a.pdf")), host.Handler.GetFileContent(file, row))
        Assert.Equal(".uri", row("file_type"))
    End Sub

    <Fact>
    Public Sub GetValue_BlanksFieldValuesForValidationOnly()
        Dim host As New Host
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_date", "2024-01-05", "sample_time", "10:30", "sampler", "Ann")
        host.Row("TestResults_v1", "sys_sample_code", "S-1")
        ' With an ordinary TestResults_v1 row present, values come back as stored. sample_date
        ' merges sample_time, giving 10:30 on that day.
        Assert.Equal("Ann", host.Handler.GetValue(sample, "sampler"))
        Assert.Equal(#1/5/2024 10:30:00 AM#, host.Handler.GetValue(sample, "sample_date"))
        ' A column name padded with spaces is still found.
        Assert.True(host.Handler.HasValue(sample, " sampler "))

        Dim validation As New Host
        Dim validated = validation.Row("LabSample_v1", "sys_sample_code", "S-1", "sampler", "Ann")
        validation.Row("TestResultsVal_v1", "sys_sample_code", "S-1")
        ' A TestResultsVal_v1 row makes field values read as DBNull.
        Assert.Equal(DBNull.Value, validation.Handler.GetValue(validated, "sampler"))
        validation.Efd.Tables("TestResultsVal_v1").Rows.Clear()
        ' The blanking persists after those rows are cleared, until ResetValidationFlag is called.
        Assert.Equal(DBNull.Value, validation.Handler.GetValue(validated, "sampler"))
        validation.Handler.ResetValidationFlag(validated)
        Assert.Equal("Ann", validation.Handler.GetValue(validated, "sampler"))
    End Sub

End Class
