Imports System.Data
Imports EarthSoft.EDP
Imports Xunit

Public Class DatabaseTests

    ''' <summary>
    ''' Creates an active facility and an inactive one (status "I"). Only the active facility's code
    ''' should appear among the facility rows that the handler loads into the package.
    ''' </summary>
    <Fact>
    Public Sub AddDataHandlers_LoadsActiveFacilitiesAndRemapCode()
        Dim active As String = Nothing, inactive As String = Nothing
        Dim id = NewFacility(active)
        NewFacility(inactive, "I")
        ' The rt_remap row carries the active facility's code in its remark. The host connected to
        ' that facility should therefore remap to REMAPPED.
        Scalar("insert into rt_remap (remap_code, remark) values ('REMAPPED', @p0)", active)
        Dim host As New Host(connection:=Connect(id))
        Dim codes = host.Efd.package.Tables("dt_facility").Rows.Cast(Of DataRow).Select(Function(r) r("facility_code").ToString).ToList
        Assert.Contains(active, codes)
        Assert.DoesNotContain(inactive, codes)
        Assert.Equal("REMAPPED", host.Handler.RemapCode("x", Nothing, "y", Nothing))
        ' A host built without a connection should fall back to OBBELIA.
        Assert.Equal("OBBELIA", New Host().Handler.RemapCode("x", Nothing, "y", Nothing))
    End Sub

    <Fact>
    Public Sub ERR12_ComparesWithTheSelectedFacility()
        Dim code As String = Nothing
        Dim host As New Host(connection:=Connect(NewFacility(code)))
        Dim row = host.Row("Facility_v1", "facility_code", code)
        ' A name and a city that differ from the database facility should raise ERR16 and ERR49 on
        ' their own cells.
        Host.Edit(row, "facility_name", "Other", "city", "Shelbyville")
        Assert.Contains(EddErrors.ERR16, Host.Codes(row, "facility_name"))
        Assert.Contains(EddErrors.ERR49, Host.Codes(row, "city"))
        ' These values differ from the stored 'Plant <code>' and 'Springfield' only in case, and
        ' they should clear both errors.
        Host.Edit(row, "facility_name", "plant " & code, "city", "SPRINGFIELD")
        Assert.Empty(Host.Codes(row, "facility_name"))
        Assert.Empty(Host.Codes(row, "city"))
    End Sub

    <Fact>
    Public Sub ERR19_LocationInPackageOrDatabase()
        Dim code As String = Nothing
        Dim id = NewFacility(code)
        Scalar("insert into dt_location (facility_id, sys_loc_code) values (@p0, 'DB-LOC')", id)
        Dim host As New Host(connection:=Connect(id))
        ' EDD-LOC exists only in the package and DB-LOC only in the database. Both count as known
        ' locations.
        host.Row("Location_v1", "sys_loc_code", "EDD-LOC")
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1")
        For Each location In {"DB-LOC", "EDD-LOC", "NOWHERE"}
            Host.Edit(sample, "sys_loc_code", location)
            ' The expected value is a Boolean, so ERR24 must appear for NOWHERE and be absent for
            ' the other two locations.
            Assert.Equal(location = "NOWHERE", Host.Codes(sample, "sys_loc_code").Contains(EddErrors.ERR24))
        Next
    End Sub

    <Fact>
    Public Sub ERR18_SampleAgainstDtSample()
        Dim code As String = Nothing
        Dim id = NewFacility(code)
        ' "on conflict do nothing" lets repeated runs reuse reference codes that are already
        ' present.
        Scalar("insert into rt_sample_type (sample_type_code, sample_type_class) values ('N', 'ES'), ('LQ1', 'LQ') on conflict do nothing")
        Scalar("insert into dt_sample (facility_id, sys_sample_code, sample_type_code, sample_date, sys_loc_code) values (@p0, 'S-DB', 'N', '2024-01-05 10:00', 'MW-01')", id)
        Dim host As New Host(connection:=Connect(id))
        ' S-NEW has no dt_sample row, so ERR50 is expected on its sample code.
        Dim missing = host.Row("FieldSample_v1", "sys_sample_code", "S-NEW", "sample_type_code", "N", "sample_date", "2024-01-05 10:00")
        Host.Edit(missing, "sys_loc_code", "MW-01")
        Assert.Contains(EddErrors.ERR50, Host.Codes(missing, "sys_sample_code"))
        ' S-DB exists, but its date here is 2024-02-05 against the stored 2024-01-05. ERR51 should
        ' land on sample_date and not on the matching sys_loc_code.
        Dim moved = host.Row("FieldSample_v1", "sys_sample_code", "S-DB", "sample_type_code", "N", "sample_date", "2024-02-05 10:00")
        Host.Edit(moved, "sys_loc_code", "MW-01")
        Assert.Contains(EddErrors.ERR51, Host.Codes(moved, "sample_date"))
        Assert.Empty(Host.Codes(moved, "sys_loc_code").Where(Function(c) c = EddErrors.ERR51))
        ' Sample type LQ1 belongs to class LQ. This sample is absent from the database, yet it
        ' should not get ERR50.
        Dim lq = host.Row("FieldSample_v1", "sys_sample_code", "S-LQ", "sample_type_code", "LQ1", "sample_date", "2024-01-05 10:00")
        Host.Edit(lq, "sys_loc_code", "MW-01")
        Assert.DoesNotContain(EddErrors.ERR50, Host.Codes(lq, "sys_sample_code"))
    End Sub

    <Fact>
    Public Sub PopulatePreSamplingEdd_FieldAndLab()
        Dim code As String = Nothing
        ' The location is suffixed with the facility code so that each run creates its own
        ' location rows.
        Dim id = NewFacility(code), location As String = "MW-" & code
        Scalar("insert into dt_location (facility_id, sys_loc_code) values (@p0, @p1)", id, location)
        Scalar("insert into dt_well (facility_id, sys_loc_code, top_casing_elev) values (@p0, @p1, '101.5')", id, location)
        Scalar("insert into dt_task (facility_id, task_code) values (@p0, 'T1')", id)
        Scalar("insert into dt_lithology (facility_id, sys_loc_code, start_depth) values (@p0, @p1, '0')", id, location)
        Dim sampleId = Scalar("insert into dt_planned_sample (facility_id, task_code, sys_sample_code, sample_type_code, sample_date, sys_loc_code) values (@p0, 'T1', 'MW-01-P', 'N', '2024-01-05 10:00', @p1) returning sample_id", id, location)
        ' Takes one more than the largest existing contract_method_id, so each run inserts a new
        ' method id.
        Dim group As String = "G" & code, method As Integer = CInt(Scalar("select coalesce(max(contract_method_id), 0) + 1 from dt_sample_plan_contract_method"))
        Scalar("insert into dt_sample_plan_contract_method (contract_method_id, analytic_method, contractor_code) values (@p0, 'SW8260', 'LAB1')", method)
        Scalar("insert into rt_mth_anl_group (method_analyte_group_code, group_type) values (@p0, 'FIELD'), (@p0 || 'L', 'LAB')", group)
        Scalar("insert into rt_analyte (cas_rn, chemical_name) values ('PH', 'pH'), ('71-43-2', 'Benzene') on conflict do nothing")
        Scalar("insert into rt_mth_anl_group_member (method_analyte_group_code, cas_rn) values (@p0, 'PH'), (@p0 || 'L', '71-43-2')", group)
        Scalar("insert into dt_planned_test (facility_id, sample_id, contract_method_id, mth_anl_group_code) values (@p0, @p1, @p2, @p3), (@p0, @p1, @p2, @p3 || 'L')", id, sampleId, method, group)

        Dim field As New Host(connection:=Connect(id))
        ' Field mode should return "T1_field.<facility code>.OBBELIA" and fill one row in each of
        ' the six sections. Its only field result should be PH, so the LAB group's analyte is left
        ' out.
        Assert.Equal(String.Format("T1_field.{0}.OBBELIA", code), field.Handler.PopulatePreSamplingEdd(field.Efd, field.Efd.package, "T1", "field"))
        For Each section In {"FieldSample_v1", "FieldResults_v1", "Task_v1", "Location_v1", "Well_v1", "Lithology_v1"}
            Assert.Single(field.Efd.Tables(section).Rows)
        Next
        Assert.Equal("PH", field.Efd.Tables("FieldResults_v1").Rows(0)("cas_rn"))

        ' A second host gives lab mode empty EDD tables to fill.
        Dim lab As New Host(connection:=Connect(id))
        lab.Handler.PopulatePreSamplingEdd(lab.Efd, lab.Efd.package, "T1", "lab")
        Assert.Equal("MW-01-P", lab.Efd.Tables("LabSample_v1").Rows(0)("sys_sample_code"))
        ' Two TestResults rows are expected, matching the two planned tests, and the first carries
        ' the contract method SW8260.
        Assert.Equal(2, lab.Efd.Tables("TestResults_v1").Rows.Count)
        Assert.Equal("SW8260", lab.Efd.Tables("TestResults_v1").Rows(0)("lab_anl_method_name"))
    End Sub

    <Fact>
    Public Sub GetAnalyticMethod_FromStConfig()
        Dim code As String = Nothing
        Dim host As New Host(connection:=Connect(NewFacility(code)))
        ' Clears any OBBELIA config row so the default "FIELD MEASURE" is returned.
        Scalar("delete from st_config where config_key = 'OBBELIA'")
        Assert.Equal("FIELD MEASURE", host.Handler.GetAnalyticMethod(Nothing))
        Scalar("insert into st_config values ('EarthSoft.EDP.Formats', 'OBBELIA', 'column', 'analytic_method', 'FIELD METER')")
        ' The configured value is checked on a host created after the insert.
        Assert.Equal("FIELD METER", New Host(connection:=Connect(NewFacility(code))).Handler.GetAnalyticMethod(Nothing))
        ' Removes the row again so that other tests still see the default.
        Scalar("delete from st_config where config_key = 'OBBELIA'")
    End Sub

    <Fact>
    Public Sub GetLiquidLimit_WritesTheCurrentSampleId()
        Dim code As String = Nothing
        Dim id = NewFacility(code)
        Dim sampleId = CInt(Scalar("insert into dt_sample (facility_id, sys_sample_code) values (@p0, 'G-1') returning sample_id", id))
        Dim host As New Host(connection:=Connect(id))
        ' The host is connected to the facility whose dt_sample row has code G-1, the same code as
        ' geo_sample_code.
        Dim geo = host.Row("GeoSample_v1", "geo_sample_code", "G-1", "liquid_limit", "41")
        Dim target As New DataTable("dt_atterberg")
        target.Columns.Add("sample_id", GetType(Integer))
        Dim row = target.NewRow
        ' When the target table has a sample_id column, the handler writes the matching database
        ' sample_id into it and returns liquid_limit.
        Assert.Equal("41", host.Handler.GetLiquidLimit(geo, row))
        Assert.Equal(sampleId, row("sample_id"))
        ' When the target has only sys_sample_code, the sample code itself is written instead.
        Dim byCode As New DataTable("dt_atterberg")
        byCode.Columns.Add("sys_sample_code")
        row = byCode.NewRow
        host.Handler.GetLiquidLimit(geo, row)
        Assert.Equal("G-1", row("sys_sample_code"))
    End Sub

End Class
