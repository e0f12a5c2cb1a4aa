Imports System.Data
Imports EarthSoft.EDP
Imports Xunit

''' <summary>Runs the handler in an app domain named as the host names it (EDGE, Enterprise) and checks what changes.</summary>
Public Class HostNameTests
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Runs inside the new domain. It looks up the named public shared scenario by reflection and
    ''' calls it with no instance. It returns Nothing on success and the inner exception's full text
    ''' on failure, so the caller gets the failure back as a string.
    ''' </summary>
    Public Function Run(scenario As String) As String
        Try
            GetType(HostNameTests).GetMethod(scenario).Invoke(Nothing, Nothing)
            Return Nothing
        Catch ex As Reflection.TargetInvocationException
            Return ex.InnerException.ToString
        End Try
    End Function

    ''' <summary>
    ''' Creates a domain with the given friendly name, using the current domain's base folder and
    ''' configuration file, so the handler sees that name as its host. A failure text returned from
    ''' Run is rethrown as a test failure. The domain is unloaded whether or not the scenario
    ''' passed, so no shared field state carries over to the next scenario.
    ''' </summary>
    Private Shared Sub RunIn(domainName As String, scenario As String)
        Dim setup As New AppDomainSetup With {.ApplicationBase = Host.Folder, .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Dim domain = AppDomain.CreateDomain(domainName, Nothing, setup)
        Try
            ' Because the class inherits MarshalByRefObject, the caller holds a proxy, and the Run
            ' call executes inside the new domain.
            Dim runner = CType(domain.CreateInstanceAndUnwrap(GetType(HostNameTests).Assembly.FullName, GetType(HostNameTests).FullName), HostNameTests)
            Dim failure = runner.Run(scenario)
            If failure IsNot Nothing Then Throw New Sdk.XunitException(failure)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' Reference values loaded by the Host constructor. The FIELD MEASURE method has a pH range of
    ''' 6.5 to 8.5 and a 71-43-2 limit of 5 ug/l. The PROBE method has a pH range of 9.5 to 10. A
    ''' factor of 1000 converts mg/l to ug/l.
    ''' </summary>
    Private Const Levels As String =
        "<dt_action_level_parameter><action_level_code>BASELINE-MW01</action_level_code><param_code>PH</param_code><analytic_method>FIELD MEASURE</analytic_method><fraction>N</fraction><matrix>WG</matrix><unit>pH</unit><warning_level>8.5</warning_level><warning_level_min>6.5</warning_level_min></dt_action_level_parameter>" &
        "<dt_action_level_parameter><action_level_code>BASELINE-MW01</action_level_code><param_code>71-43-2</param_code><analytic_method>FIELD MEASURE</analytic_method><fraction>N</fraction><matrix>WG</matrix><unit>ug/l</unit><warning_level>5</warning_level></dt_action_level_parameter>" &
        "<dt_action_level_parameter><action_level_code>BASELINE-MW01</action_level_code><param_code>PH</param_code><analytic_method>PROBE</analytic_method><fraction>N</fraction><matrix>WG</matrix><unit>pH</unit><warning_level>10</warning_level><warning_level_min>9.5</warning_level_min></dt_action_level_parameter>" &
        "<rt_unit_conversion_factor><reported_unit>mg/l</reported_unit><target_unit>ug/l</target_unit><conversion_factor>1000</conversion_factor></rt_unit_conversion_factor>"

    ''' <summary>
    ''' Opens one field result row for sample S-1 in matrix WG, then sets result_value through an
    ''' edit, so the value goes through the same path as a user's change.
    ''' </summary>
    Private Shared Function FieldResult(host As Host, cas As String, value As String, unit As String, Optional location As String = "MW-01") As DataRow
        Dim row = host.Row("FieldResults_v1", "sys_sample_code", "S-1", "sys_loc_code", location, "sample_matrix_code", "WG", "cas_rn", cas, "result_unit", unit)
        Host.Edit(row, "result_value", value)
        Return row
    End Function

    ''' <summary>
    ''' True when the result_value column error holds Pattern13, the code these scenarios read as a
    ''' warning.
    ''' </summary>
    Private Shared Function Warned(row As DataRow) As Boolean
        Return Host.Codes(row, "result_value").Contains(EddErrors.Pattern13)
    End Function

    ''' <summary>
    ''' pH 9 is above 8.5 and warns, while 8.5 itself does not. 0.009 mg/l times 1000 is 9 ug/l,
    ''' above 5, while 0.004 gives 4. Location MW-03 gets no warning even at pH 12. The second host
    ''' adds a config entry naming PROBE as analytic_method, so the 9.5 to 10 range applies: 9.7
    ''' passes and 9 warns.
    ''' </summary>
    Public Shared Sub EdgeActionLevels()
        Dim host As New Host(Levels)
        Assert.True(Warned(FieldResult(host, "PH", "9", "pH")))
        Assert.False(Warned(FieldResult(host, "PH", "8.5", "pH")))
        Assert.True(Warned(FieldResult(host, "71-43-2", "0.009", "mg/l")))
        Assert.False(Warned(FieldResult(host, "71-43-2", "0.004", "mg/l")))
        Assert.False(Warned(FieldResult(host, "PH", "12", "pH", "MW-03")))
        Dim probe As New Host(Levels & "<st_config><config_section>EarthSoft.EDP.Formats</config_section><config_key>EQEDD</config_key><object_type>column</object_type><object_value>analytic_method</object_value><string_value>PROBE</string_value></st_config>")
        Assert.False(Warned(FieldResult(probe, "PH", "9.7", "pH")))
        Assert.True(Warned(FieldResult(probe, "PH", "9", "pH")))
    End Sub

    ''' <summary>
    ''' Clearing result_value on a non-detect with qualifier &lt; raises no Pattern15 while a
    ''' quantitation limit of 0.5 is present. Removing the limit as well makes Pattern15 appear.
    ''' </summary>
    Public Shared Sub EdgeBlankResults()
        Dim host As New Host
        Dim row = host.Row("FieldResults_v1", "sys_sample_code", "S-1", "cas_rn", "PH", "result_value", "1")
        Host.Edit(row, "result_value", Nothing, "detect_flag", "N", "qualifier", "<", "quantitation_limit", "0.5")
        Assert.DoesNotContain(EddErrors.Pattern15, Host.Codes(row, "result_value"))
        Host.Edit(row, "quantitation_limit", Nothing)
        Assert.Contains(EddErrors.Pattern15, Host.Codes(row, "result_value"))
    End Sub

    ''' <summary>
    ''' Changing sample_type_code from N to FD makes the ERR10 message for parent_sample_code end
    ''' with the SDG. A TestResults row without cas_rn reports code 136 with the text "Value is
    ''' required.", and the unlisted sample type XX reports code 137.
    ''' </summary>
    Public Shared Sub EnterpriseSdgAndCustomCodes()
        Dim host As New Host("<rt_sample_type><sample_type_code>N</sample_type_code></rt_sample_type><rt_sample_type><sample_type_code>FD</sample_type_code></rt_sample_type>")
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_type_code", "N", "sample_source", "FIELD", "sample_delivery_group", "S1")
        Host.Edit(sample, "sample_type_code", "FD")
        Assert.EndsWith("(SDG: S1)", host.Handler.ErrorMessage(EddErrors.ERR10, sample, sample.Table.Columns("parent_sample_code")))

        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1", "analysis_date", "2024-01-07 09:00")
        Assert.Equal({CType(136, EddErrors)}, Host.Codes(result, "cas_rn"))
        Assert.Equal("Value is required.", host.Handler.ErrorMessage(CType(136, EddErrors)))
        Dim other = host.Row("LabSample_v1", "sys_sample_code", "S-2", "sample_type_code", "XX", "sample_source", "FIELD")
        Assert.Equal({CType(137, EddErrors)}, Host.Codes(other, "sample_type_code"))
    End Sub

    ''' <summary>
    ''' The same inputs under another domain name give no warning for pH 9 and no Pattern15 for a
    ''' blank detected result. The missing cas_rn reports ERR66 alone, and the ERR10 message has no
    ''' SDG text.
    ''' </summary>
    Public Shared Sub OtherHost_NoneOfThese()
        Dim host As New Host(Levels)
        Assert.False(Warned(FieldResult(host, "PH", "9", "pH")))
        Dim row = host.Row("FieldResults_v1", "sys_sample_code", "S-1", "cas_rn", "PH", "result_value", "1")
        Host.Edit(row, "result_value", Nothing, "detect_flag", "Y")
        Assert.DoesNotContain(EddErrors.Pattern15, Host.Codes(row, "result_value"))
        Dim result = host.Row("TestResults_v1", "sys_sample_code", "S-1", "analysis_date", "2024-01-07 09:00")
        Assert.Equal({EddErrors.ERR66}, Host.Codes(result, "cas_rn"))
        Dim sample = host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_delivery_group", "S1")
        Assert.DoesNotContain("SDG", host.Handler.ErrorMessage(EddErrors.ERR10, sample, sample.Table.Columns("parent_sample_code")))
    End Sub

    <Fact>
    Public Sub Edge()
        ' Each scenario gets its own domain, so state left by the first cannot affect the second.
        RunIn("EDGE", NameOf(EdgeActionLevels))
        RunIn("EDGE", NameOf(EdgeBlankResults))
    End Sub

    <Fact>
    Public Sub Enterprise()
        ' Both names are expected to behave the same, so the one scenario is run under each.
        RunIn("W3MP", NameOf(EnterpriseSdgAndCustomCodes))
        RunIn("ENTERPRISE WORKFLOW", NameOf(EnterpriseSdgAndCustomCodes))
    End Sub

    <Fact>
    Public Sub OtherHost()
        RunIn("EDP", NameOf(OtherHost_NoneOfThese))
    End Sub

End Class
