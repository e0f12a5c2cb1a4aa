Imports System.Data
Imports System.Net
Imports EarthSoft.EDP
Imports Xunit

''' <summary>
''' Each test creates a new Host and adds rows to it as section, column and value pairs. It then
''' edits those rows and asserts which EddErrors codes Host.Codes reports.
''' </summary>
Public Class CheckTests

    ''' <summary>
    ''' Asserts that the code is present by default, and that it is absent when expected is False.
    ''' Tests pass Nothing as the column for codes that they look for on the row rather than on one
    ''' named column.
    ''' </summary>
    Private Shared Sub Has(row As DataRow, column As String, code As EddErrors, Optional expected As Boolean = True)
        Assert.Equal(expected, Host.Codes(row, column).Contains(code))
    End Sub

    <Fact>
    Public Sub ValueAndUnitPairs()
        Dim host As New Host
        ' The row starts with only a sample code and a CAS number. Each Edit then fills one side
        ' of a value and unit pair, and ERR66 is expected on the other side until that side is
        ' filled too.
        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1", "cas_rn", "71-43-2")
        Host.Edit(result, "result_value", "5")
        Has(result, "result_unit", EddErrors.ERR66)
        Host.Edit(result, "result_unit", "ug/l")
        Has(result, "result_unit", EddErrors.ERR66, False)
        Host.Edit(result, "subsample_amount_unit", "g")
        Has(result, "subsample_amount", EddErrors.ERR66)
        Host.Edit(result, "method_detection_limit", "0.5")
        Has(result, "detection_limit_unit", EddErrors.ERR66)
        Host.Edit(result, "detection_limit_unit", "ug/l")
        Has(result, "detection_limit_unit", EddErrors.ERR66, False)
        ' TestResultsVal_v1 and TestResultsApp_v1 get the same check, with quantitation_limit as
        ' the value paired to detection_limit_unit.
        For Each section In {"TestResultsVal_v1", "TestResultsApp_v1"}
            Dim validated = host.Row(section, "sys_sample_code", "S-1")
            Host.Edit(validated, "quantitation_limit", "0.5")
            Has(validated, "detection_limit_unit", EddErrors.ERR66)
            Host.Edit(validated, "detection_limit_unit", "ug/l")
            Has(validated, "detection_limit_unit", EddErrors.ERR66, False)
        Next

        Dim level = host.Row("WaterLevel_v1", "sys_loc_code", "MW-01")
        Host.Edit(level, "corrected_depth", "12.5")
        Has(level, "depth_unit", EddErrors.ERR66)
        ' Edit takes several column and value pairs in one call. Clearing corrected_depth while
        ' filling depth_unit clears ERR66 on the unit but raises it on water_level_depth, so a
        ' unit with no depth is flagged as well.
        Host.Edit(level, "corrected_depth", Nothing, "depth_unit", "ft")
        Has(level, "depth_unit", EddErrors.ERR66, False)
        Has(level, "water_level_depth", EddErrors.ERR66)
    End Sub

    <Fact>
    Public Sub Depths()
        Dim host As New Host
        Dim sample = host.Row("FieldSample_v1", "sys_sample_code", "S-1")
        ' A start of 10 above an end of 5 gives ERR32 on both columns. The later edits leave one
        ' end of the range empty. A start with no end gives ERR34 on end_depth. An end with no
        ' start gives ERR35 on start_depth, and ERR34 goes away.
        Host.Edit(sample, "start_depth", "10", "end_depth", "5", "depth_unit", "ft")
        Has(sample, "start_depth", EddErrors.ERR32)
        Has(sample, "end_depth", EddErrors.ERR32)
        Host.Edit(sample, "end_depth", Nothing)
        Has(sample, "end_depth", EddErrors.ERR34)
        Host.Edit(sample, "start_depth", Nothing, "end_depth", "5")
        Has(sample, "start_depth", EddErrors.ERR35)
        Has(sample, "end_depth", EddErrors.ERR34, False)

        ' Here a half-filled range gives ERR33 on the columns still empty. Once all three are
        ' filled, a start of 2 above an end of 1 gives ERR32. Clearing all three removes ERR33, so
        ' an empty range is accepted.
        Dim construction = host.Row("WellConstruction_v1", "sys_loc_code", "MW-01")
        Host.Edit(construction, "start_depth", "2")
        Has(construction, "end_depth", EddErrors.ERR33)
        Has(construction, "depth_unit", EddErrors.ERR33)
        Host.Edit(construction, "end_depth", "1", "depth_unit", "ft")
        Has(construction, "depth_unit", EddErrors.ERR33, False)
        Has(construction, "start_depth", EddErrors.ERR32)
        Host.Edit(construction, "start_depth", Nothing, "end_depth", Nothing, "depth_unit", Nothing)
        Has(construction, "start_depth", EddErrors.ERR33, False)
    End Sub

    <Fact>
    Public Sub Dates()
        Dim host As New Host
        Dim field = host.Row("FieldSample_v1", "sys_sample_code", "S-1")
        ' A time with seconds is expected to give ERR31, and the same time cut to minutes is not.
        ' The lab sample's sample_time gets the same check.
        Host.Edit(field, "sent_to_lab_date", "2024-01-05 10:30:15")
        Has(field, "sent_to_lab_date", EddErrors.ERR31)
        Host.Edit(field, "sent_to_lab_date", "2024-01-05 10:30")
        Has(field, "sent_to_lab_date", EddErrors.ERR31, False)

        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_date", "2024-01-05")
        Host.Edit(sample, "sample_time", "10:30:15")
        Has(sample, "sample_time", EddErrors.ERR31)

        ' Each result section is checked against the lab sample S-1 created above. An analysis
        ' date a day before its sample_date gives ERR09. An empty analysis date gives none, and
        ' neither does a later one. A prep_date an hour after the analysis date gives ERR26.
        For Each section In {"TestResults_v1", "TestResultsVal_v1"}
            Dim result = host.Row(section, "sys_sample_code", "S-1", "analysis_date", "2024-01-07 09:00")
            Host.Edit(result, "analysis_date", "2024-01-04 09:00")
            Has(result, "analysis_date", EddErrors.ERR09)
            Host.Edit(result, "analysis_date", Nothing)
            Has(result, "analysis_date", EddErrors.ERR09, False)
            Host.Edit(result, "analysis_date", "2024-01-06 09:00", "prep_date", "2024-01-06 10:00")
            Has(result, "analysis_date", EddErrors.ERR09, False)
            Has(result, "prep_date", EddErrors.ERR26)
        Next
    End Sub

    <Fact>
    Public Sub SampleCodes()
        Dim host As New Host
        ' Moving the sample date a day later raises ERR19 on sys_sample_code, and the test expects
        ' ERR19 to have warning status (ErrIgnored). Renaming the sample so that its code ends in
        ' the new date's digits clears ERR19.
        Dim sample = host.Row("FieldSample_v1", "sys_sample_code", "MW-01-A", "sample_source", "FIELD", "sample_date", "2024-03-05 10:30")
        Host.Edit(sample, "sample_date", "2024-03-06 10:30")
        Has(sample, "sys_sample_code", EddErrors.ERR19)
        Assert.Equal(EddError.ErrorStatus.ErrIgnored, host.Handler.Err.GetStatus(EddErrors.ERR19))
        Host.Edit(sample, "sys_sample_code", "MW-01-20240306")
        Has(sample, "sys_sample_code", EddErrors.ERR19, False)

        ' A field result under the sample's former code is expected to raise ERR23 on
        ' sys_sample_code.
        Dim result = host.Row("FieldResults_v1", "sys_sample_code", "MW-01-A", "cas_rn", "PH")
        Host.Edit(result, "result_date", "2024-03-05 11:00")
        Has(result, "sys_sample_code", EddErrors.ERR23)

        ' A field sample created with only a location gets its sys_sample_code built once
        ' sample_date is set. The code is the location code, an underscore, then the date's year,
        ' month, day, hour and minute digits with no separators.
        Dim generated = host.Row("FieldSample_v1", "sys_loc_code", "MW-02")
        Host.Edit(generated, "sample_date", "2024-03-05 14:30")
        Assert.Equal("MW-02_202403051430", generated("sys_sample_code"))
    End Sub

    ''' <summary>
    ''' Reference data handed to the Host constructor: a single dt_facility record for the facility
    ''' rules to compare with.
    ''' </summary>
    Private Const Facility As String = "<dt_facility><facility_code>F1</facility_code><facility_name>Plant</facility_name><address_1>1 Road</address_1><city>Springfield</city><state>IL</state></dt_facility>"

    <Fact>
    Public Sub FacilityWithoutDatabase()
        Dim host As New Host(Facility)
        Dim row = host.Row("Facility_v1", "city", "Springfield")
        ' Setting facility_name to the record's name is expected to fill facility_code from that
        ' record.
        Host.Edit(row, "facility_name", "Plant")
        Assert.Equal("F1", row("facility_code"))
        ' A state and a city that differ from the record's give ERR16 and ERR49. The state is then
        ' compared without regard to letter case, since a lower-case state clears ERR16. A
        ' facility_name or facility_code that matches no record gives ERR16.
        Host.Edit(row, "state", "IN", "city", "Shelbyville")
        Has(row, "state", EddErrors.ERR16)
        Has(row, "city", EddErrors.ERR49)
        Host.Edit(row, "state", "il", "facility_name", "Other")
        Has(row, "state", EddErrors.ERR16, False)
        Has(row, "facility_name", EddErrors.ERR16)
        Host.Edit(row, "facility_code", "NOPE")
        Has(row, "facility_code", EddErrors.ERR16)
    End Sub

    <Fact>
    Public Sub Location()
        Dim host As New Host
        Dim row = host.Row("Location_v1", "sys_loc_code", "MW-01")
        ' An x_coord alone is expected to flag ERR66 on coord_type_code, coord_identifier and
        ' y_coord. After the coordinates are filled and then cleared again, a rank alone still
        ' needs coord_identifier, and datum_desc needs datum_start_date.
        Host.Edit(row, "x_coord", "100")
        Has(row, "coord_type_code", EddErrors.ERR66)
        Has(row, "coord_identifier", EddErrors.ERR66)
        Has(row, "y_coord", EddErrors.ERR66)
        Host.Edit(row, "y_coord", "200", "coord_type_code", "LATLONG", "coord_identifier", "1")
        Has(row, "y_coord", EddErrors.ERR66, False)
        Has(row, "coord_type_code", EddErrors.ERR66, False)
        Host.Edit(row, "x_coord", Nothing, "y_coord", Nothing, "coord_identifier", Nothing)
        Host.Edit(row, "rank", "1")
        Has(row, "coord_identifier", EddErrors.ERR66)
        Host.Edit(row, "datum_desc", "datum")
        Has(row, "datum_start_date", EddErrors.ERR66)
        Host.Edit(row, "datum_start_date", "2024-01-01")
        Has(row, "datum_start_date", EddErrors.ERR66, False)
    End Sub

    <Fact>
    Public Sub LabRules()
        Dim host As New Host
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1")
        ' Each of these sample types is expected to need parent_sample_code (ERR10), while type N
        ' is not. The sample has no parent through the whole loop.
        For Each type In {"BD", "FD", "FR", "FS", "LR", "MS", "SD", "MSD"}
            Host.Edit(sample, "sample_type_code", type)
            Has(sample, "parent_sample_code", EddErrors.ERR10)
        Next
        Host.Edit(sample, "sample_type_code", "N")
        Has(sample, "parent_sample_code", EddErrors.ERR10, False)

        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1")
        ' Detect flag Y with result type TIC gives ERR06. Flag N with type SC clears ERR06 but
        ' raises ERR05 until reporting_detection_limit is filled.
        Host.Edit(result, "detect_flag", "Y", "result_type_code", "TIC")
        Has(result, "detect_flag", EddErrors.ERR06)
        Host.Edit(result, "detect_flag", "N", "result_type_code", "SC")
        Has(result, "detect_flag", EddErrors.ERR06, False)
        Has(result, "detect_flag", EddErrors.ERR05)
        Host.Edit(result, "reporting_detection_limit", "1")
        Has(result, "detect_flag", EddErrors.ERR05, False)
        ' With analysis_location FL, lab_name_code carries no ERR11 but dilution_factor does. FI
        ' removes ERR11 from dilution_factor. A negative final_volume gives ERR37.
        Host.Edit(result, "analysis_location", "FL", "lab_name_code", "LAB1")
        Has(result, "lab_name_code", EddErrors.ERR11, False)
        Has(result, "dilution_factor", EddErrors.ERR11)
        Host.Edit(result, "analysis_location", "FI")
        Has(result, "dilution_factor", EddErrors.ERR11, False)
        Host.Edit(result, "final_volume", "-1")
        Has(result, "final_volume", EddErrors.ERR37)

        Dim qc = host.Row("TestResultsQC_v1", "sys_sample_code", "S-1")
        ' A negative spike recovery gives ERR18 while lab sample S-1 has type N. After the lab
        ' sample is given type MS and a parent, the QC row's next negative recovery is accepted.
        ' The negative original concentration then gets ERR30, which result_error_delta clears. So
        ' the QC row's checks depend on the LabSample_v1 row of the same code.
        Host.Edit(qc, "qc_spike_recovery", "-5")
        Has(qc, "qc_spike_recovery", EddErrors.ERR18)
        Host.Edit(sample, "sample_type_code", "MS", "parent_sample_code", "S-0")
        Host.Edit(qc, "qc_spike_recovery", "-6", "qc_original_conc", "-1")
        Has(qc, "qc_spike_recovery", EddErrors.ERR18, False)
        Has(qc, "qc_original_conc", EddErrors.ERR30)
        Host.Edit(qc, "result_error_delta", "0.1")
        Has(qc, "qc_original_conc", EddErrors.ERR30, False)
    End Sub

    <Fact>
    Public Sub AcrossSections()
        Dim host As New Host
        ' Key columns that the result and QC rows share. The sample code S'1 holds an apostrophe,
        ' and the batch later has to match on it.
        Dim key = {"sys_sample_code", "S'1", "lab_anl_method_name", "SW8260", "analysis_date", "2024-01-07 09:00", "total_or_dissolved", "T", "column_number", "NA", "test_type", "INITIAL", "cas_rn", "71-43-2"}
        Dim result = host.Row("TestResults_v1", key.Concat({"result_value", "5", "result_unit", "ug/l", "chemical_name", "Benzene", "detect_flag", "Y"}).ToArray)
        ' The batch starts with sample code S-2, so at first its key differs from the result's.
        Dim batch = host.Row("TestBatch_v1", "sys_sample_code", "S-2", "lab_anl_method_name", "SW8260", "analysis_date", "2024-01-07 09:00", "total_or_dissolved", "T", "column_number", "NA", "test_type", "INITIAL")
        Host.Edit(result, "result_value", "6")
        ' With no batch of the same key, the result edit gives ERR17. The memorialization column
        ' then lists the chemical, the detect flag, the unit and empty MDL, RDL and QL. It shows
        ' result 5, the value the row was created with, not the 6 just entered.
        Has(result, Nothing, EddErrors.ERR17)
        Assert.Equal("Chem:Benzene|Detect:Y|Result:5|Unit:ug/l|MDL:|RDL:|QL:", result("memorialization_do_not_populate"))
        Host.Edit(batch, "validation_date", "2024-01-08")
        Has(batch, Nothing, EddErrors.ERR65)
        ' Giving the batch the result's code, apostrophe included, clears ERR65 on the batch. The
        ' result is checked for ERR17 only after it is itself edited again.
        Host.Edit(batch, "sys_sample_code", "S'1")
        Has(batch, Nothing, EddErrors.ERR65, False)
        Host.Edit(result, "result_value", "7")
        Has(result, Nothing, EddErrors.ERR17, False)

        ' A QC row with the same key and the same result value, 7, gives ERR40 on both rows. ERR40
        ' stays on the result after both analysis dates are cleared.
        Dim qc = host.Row("TestResultsQC_v1", key)
        Host.Edit(qc, "result_value", "7")
        Has(qc, Nothing, EddErrors.ERR40)
        Has(result, Nothing, EddErrors.ERR40)
        Host.Edit(qc, "analysis_date", Nothing)
        Host.Edit(result, "analysis_date", Nothing)
        Has(result, Nothing, EddErrors.ERR40)
        ' Moving the batch back to S-2 and clearing its analysis date leaves it without ERR65.
        Host.Edit(batch, "sys_sample_code", "S-2")
        Host.Edit(batch, "analysis_date", Nothing)
        Has(batch, Nothing, EddErrors.ERR65, False)

        ' A validation batch whose sample code no other row uses is expected to carry both ERR65
        ' and ERR21.
        Dim validationBatch = host.Row("TestBatchVal_v1", "sys_sample_code", "S-3", "analysis_date", "2024-01-07 09:00")
        Host.Edit(validationBatch, "validation_date", "2024-01-08")
        Has(validationBatch, Nothing, EddErrors.ERR65)
        Has(validationBatch, Nothing, EddErrors.ERR21)

        ' A field sample S-9 exists but none named S-1, so editing lab sample S-1 gives ERR22.
        ' Open_RunsNoRuleWhileLoading builds the same two rows without an edit and expects no
        ' ERR22.
        host.Row("FieldSample_v1", "sys_sample_code", "S-9")
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1")
        Host.Edit(sample, "sample_name", "one")
        Has(sample, Nothing, EddErrors.ERR22)
    End Sub

    <Fact>
    Public Sub AcrossSections_UsersCultureAndEmptyColumnNumber()
        ' Under en-GB the analysis date in the key is read day first. The key also leaves out
        ' column_number. The batch built from the same key is expected to match the result, so no
        ' ERR17.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim host As New Host
            Dim key = {"sys_sample_code", "S-1", "lab_anl_method_name", "SW8260", "analysis_date", "07/01/2024 09:00", "total_or_dissolved", "T", "test_type", "INITIAL"}
            Dim result = host.Row("TestResults_v1", key)
            host.Row("TestBatch_v1", key)
            Host.Edit(result, "result_value", "5")
            Has(result, Nothing, EddErrors.ERR17, False)
        Finally
            ' Restored in Finally so that later tests on this thread run under the culture they
            ' started with.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub WaterLevelAndWell()
        Dim host As New Host
        Dim level = host.Row("WaterLevel_v1", "sys_loc_code", "MW-01")
        ' A measurement date with no depth gives Pattern53 on dry_indicator_yn. Entering a depth
        ' and a unit fills dry_indicator_yn with N and clears Pattern53.
        Host.Edit(level, "measurement_date", "2024-01-01 08:00")
        Has(level, "dry_indicator_yn", EddErrors.Pattern53)
        Host.Edit(level, "water_level_depth", "4.2", "depth_unit", "ft")
        Assert.Equal("N", level("dry_indicator_yn"))
        Has(level, "dry_indicator_yn", EddErrors.Pattern53, False)

        Dim well = host.Row("Well_v1", "sys_loc_code", "MW-01")
        ' A well with depth_unit but no depth gives Pattern52. A depth with no unit replaces
        ' Pattern52 with Pattern54 on depth_unit.
        Host.Edit(well, "depth_unit", "ft")
        Has(well, "depth_unit", EddErrors.Pattern52)
        Host.Edit(well, "depth_unit", Nothing, "depth_of_well", "30")
        Has(well, "depth_unit", EddErrors.Pattern52, False)
        Has(well, "depth_unit", EddErrors.Pattern54)
    End Sub

    <Fact>
    Public Sub Qualifiers()
        ' Reference qualifiers J and U. A comma-separated list passes when each entry is one of
        ' them, so the X in the second list gives ERR69.
        Dim host As New Host("<rt_qualifier><qualifier>J</qualifier></rt_qualifier><rt_qualifier><qualifier>U</qualifier></rt_qualifier>")
        Dim result = host.Row("TestResultsVal_v1", "sys_sample_code", "S-1")
        Host.Edit(result, "interpreted_qualifiers", "J,U")
        Has(result, "interpreted_qualifiers", EddErrors.ERR69, False)
        Host.Edit(result, "interpreted_qualifiers", "J,X")
        Has(result, "interpreted_qualifiers", EddErrors.ERR69)
    End Sub

    <Fact>
    Public Sub ExternalUrl()
        Dim host As New Host
        Dim file = host.Row("Files_v1", "file_name", "a.pdf")
        ' A string that is not a URL gives ERR25. A URL on the local listener that answers 200
        ' gives none.
        Host.Edit(file, "external_url", "not a url")
        Has(file, "external_url", EddErrors.ERR25)
        ' Random.Next excludes its upper bound, so the port lies from 20000 to 29999.
        Dim port As Integer = New Random().Next(20000, 30000)
        Using listener As New HttpListener
            listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
            listener.Start()
            ' BeginGetContext is called once, so the listener answers one request, the one the
            ' edit below makes.
            listener.BeginGetContext(Sub(ar)
                                         Dim context = listener.EndGetContext(ar)
                                         context.Response.StatusCode = 200
                                         context.Response.Close()
                                     End Sub, Nothing)
            Host.Edit(file, "external_url", String.Format("http://127.0.0.1:{0}/a.pdf", port))
            Has(file, "external_url", EddErrors.ERR25, False)
        End Using
        ' Once Using has disposed the listener, nothing in the test serves the port, so this URL
        ' is expected to give ERR25.
        Host.Edit(file, "external_url", String.Format("http://127.0.0.1:{0}/gone.pdf", port))
        Has(file, "external_url", EddErrors.ERR25)
    End Sub

    <Fact>
    Public Sub ErrSetter_MarksWarnings()
        Dim host As New Host
        ' A fresh EddError with only ERR54 set to ignored is assigned. Afterwards the ten listed
        ' codes read ErrIgnored while ERR16 stays ErrError, so the Err setter itself is expected
        ' to mark that set as warnings.
        Dim errors As New EddError
        errors.SetStatus(EddErrors.ERR54, EddError.ErrorStatus.ErrIgnored)
        host.Handler.Err = errors
        For Each code In {EddErrors.ERR13, EddErrors.ERR14, EddErrors.ERR19, EddErrors.ERR23, EddErrors.ERR49, EddErrors.ERR50, EddErrors.ERR51, EddErrors.ERR52, EddErrors.ERR53, EddErrors.ERR54}
            Assert.Equal(EddError.ErrorStatus.ErrIgnored, host.Handler.Err.GetStatus(code))
        Next
        Assert.Equal(EddError.ErrorStatus.ErrError, host.Handler.Err.GetStatus(EddErrors.ERR16))
    End Sub

    <Fact>
    Public Sub Open_RunsNoRuleWhileLoading()
        ' The rows are only created here, with no Edit. The same field and lab samples that give
        ' ERR22 in AcrossSections after an edit are expected to show no ERR22.
        Dim host As New Host
        host.Row("FieldSample_v1", "sys_sample_code", "S-9")
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1")
        Has(sample, Nothing, EddErrors.ERR22, False)
    End Sub

End Class
