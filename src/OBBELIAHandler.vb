' Implements a custom handler for one EDD format: it takes the format definition's tables,
' attaches per-column and per-row validation handlers to them, and supplies its own wording for
' error codes. The constructor fills a list of sample type codes and builds an in-memory sample
' table keyed by sys_sample_code. AddDataHandlers must then run once before any table field is
' used. It also clones the database connection, reads action levels from enumeration schemas,
' finds SDG columns, and detects the host from the app domain name. ErrorMessage uses the SDG
' mapping built there to tag messages with the row's SDG when running in an enterprise host.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports EarthSoft.EDP
Imports EarthSoft.Common.Extensions
Imports EarthSoft.Common.Extensions.DataExtensions
Imports System.Xml
Imports EarthSoft.Common.Data
Imports EarthSoft.Common.Serialization.Json
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports Text = System.Text
Imports System.Xml.Schema
Imports EarthSoft.EDP.Checks.SLB
Imports EarthSoft.EDP.Checks
Imports EarthSoft.Common.Data.DataSetExtensions
Imports Infragistics.Win

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler
    ''' <summary>
    ''' Returned as-is by edpSubmit_Url, so the submit address stays empty until a caller assigns
    ''' this public field.
    ''' </summary>
    Public SubmitUrl As String = String.Empty

    ''' <summary>
    ''' Holds a clone of the package connection, made in AddDataHandlers only when the package has
    ''' one; otherwise it stays Nothing.
    ''' </summary>
    Private Connection As EarthSoft.Common.Data.Connection = Nothing
    Private FormatDefinition As EddFormatDefinition = Nothing
    ''' <summary>
    ''' Filled in the constructor with the same eight sample type codes that the ERR10 message
    ''' lists.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New StringCollection

    ''' <summary>
    ''' The table fields below stay Nothing until AddDataHandlers looks each one up by its section
    ''' name in the format definition.
    ''' </summary>
    Private Facility As DataTable
    Private GeoSample As DataTable 'geosample_v1
    Private LabSample As DataTable 'labsample_v1
    Private FieldResults As DataTable 'fieldresults_v1
    Private TestResults As DataTable 'testresults_v1
    Private TestResultsQC As DataTable 'testresultsqc_v1
    Private Location As DataTable 'location_v1
    Private Well As DataTable 'well_v1
    Private WellConstruction As DataTable
    Private DownholePoint As DataTable
    ''' <summary>
    ''' Declared as EddTable, unlike its neighbours, and assigned straight from the format
    ''' definition's table lookup.
    ''' </summary>
    Private FieldSample As EddTable ' FieldSample_v1
    Private WaterLevel As DataTable
    Private Files As DataTable 'files_v1
    ''TestBatch Tables
    Private TestBatch As DataTable
    Private TestResultsVal As DataTable
    Private TestResultsQCVal As DataTable
    Private TestBatchVal As DataTable
    Private TestResultsApp As DataTable
    Private TestResultsQCApp As DataTable
    Private TestBatchApp As DataTable
    Private Task As DataTable
    Private LocationParameter As DataTable
    Private DrillActivity As DataTable
    Private ExtractionInjectionWells As DataTable
    Private Equipment As DataTable
    Private BasicResults As DataTable
    Private SampleParameter As DataTable

    ''' <summary>
    ''' Parent relations from each results section to LabSample_v1, resolved by constraint name in
    ''' AddDataHandlers.
    ''' </summary>
    Private SampleTestRelation As EddRelation
    Private SampleToResultsQc As EddRelation
    Private Smp_TrsVal As EddRelation
    Private Smp_TrsQCVal As EddRelation
    Private Smp_TrsApp As EddRelation
    Private Smp_TrsQCApp As EddRelation
    Private sampleRow As DataRow

    ''' <summary>
    ''' One entry per non-blank value of the "action_levels" enumeration found in the format's
    ''' "-enum" schema includes.
    ''' </summary>
    Private actionLevelsList As New List(Of ActionLevel)
    ''' <summary>
    ''' Set only when the app domain's friendly name starts with "EDGE"; Edge_AnalyticMethod then
    ''' comes from st_config, if a matching row exists.
    ''' </summary>
    Private IsEdge As Boolean = False
    Private Edge_AnalyticMethod As String = String.Empty

    Private IsLoading As Boolean = False

    'Custom Sample Table
    Private _dbSamples As New DataTable
    Private _dbLocations As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Exposes whatever is in the public SubmitUrl field at the time it is read.
    ''' </summary>
    Public Overrides ReadOnly Property edpSubmit_Url As String
        Get
            Return SubmitUrl
        End Get
    End Property

    ''' <summary>
    ''' Field initializers, including _Log and the collections, run before this body, which is why
    ''' logging works from its first line.
    ''' </summary>
    Public Sub New()
        _Log.Debug("Beginning of Constructor")
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")
        ' The three columns match the sample code, date and location fields named in the ERR50 and
        ' ERR51 warnings.
        _dbSamples.Columns.Add("sys_sample_code", GetType(String))
        _dbSamples.Columns.Add("sample_date", GetType(DateTime))
        _dbSamples.Columns.Add("sys_loc_code", GetType(String))
        _dbSamples.PrimaryKey = New DataColumn() {_dbSamples.Columns("sys_sample_code")}
        ' The result checker is handed this handler instance so it can call back into it.
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
        ' Logs the same upper-cased app domain name that IsEnterprise and the EDGE check in
        ' AddDataHandlers test.
        _Log.Info(AppDomain.CurrentDomain.FriendlyName.ToUpper)
        _Log.Debug("End of Constructor")
    End Sub

    Dim resultChecker As EarthSoft.EDP.Checks.Result

    ' Holds mapping from standard errors to custom errors with new standard error description (ExceedRanges.7c and forward)
    Private standardErrorDict As New Dictionary(Of EddErrors, EddErrors)
    ' Holds a dictionary of standard error messages, keyed by EddError
    Private standardErrorMessagesDict As New Dictionary(Of EddErrors, String)

    ''' <summary>
    ''' Maps an EDD table name to the source column that feeds an SDG field; filled by CheckForSdg
    ''' and read by the row-aware ErrorMessage.
    ''' </summary>
    Private sdgSections As New Dictionary(Of String, String)

    ''' <summary>
    ''' Logger scoped to this handler type.
    ''' </summary>
    Private _Log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(OBBELIAHandler))

    ''' <summary>
    ''' Replaced by GetRemapCode in AddDataHandlers when the package has a connection.
    ''' </summary>
    Dim remap_code As String = "OBBELIA"

#Region "Validation Constants"
    Dim IsValidation As Boolean = False
    Dim resetValFlag As Boolean = True
#End Region


#Region "Constants"
    ''' <summary>
    ''' A named list of doubles; AddDataHandlers sets only its Name and, optionally, Location, and
    ''' adds no numbers to it.
    ''' </summary>
    Class ActionLevel
        Inherits List(Of Double)
        Public Sub New(name As String)
            _Name = name
        End Sub

        Private _Name As String
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' Default used when an action level enumeration facet carries no non-blank extra
        ''' attribute.
        ''' </summary>
        Private _Location As String = "WaterLevels"
        Public Property Location As String
            Set(value As String)
                _Location = value
            End Set
            Get
                Return _Location
            End Get
        End Property
    End Class

#End Region

#Region " Error Handling "

    ''' <summary>
    ''' The getter defers to the base class, while the setter stores the value and lowers a fixed
    ''' set of codes to ignored status. Each time a new EddError is assigned, these statuses are
    ''' applied to it again, so the listed warnings never count against the EDD.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(value As EddError)
            _Err = value
            _Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR14, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR19, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR23, EddError.ErrorStatus.ErrIgnored) 'Warning: Sample code should contain the sample date.
            _Err.SetStatus(EddErrors.ERR49, EddError.ErrorStatus.ErrIgnored) 'Value does not match the selected facility.
            _Err.SetStatus(EddErrors.ERR50, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR51, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR52, EddError.ErrorStatus.ErrIgnored)
            _Err.SetStatus(EddErrors.ERR53, EddError.ErrorStatus.ErrIgnored)
        End Set
    End Property

    ''' <summary>
    ''' Starts from the base message for the row and column. Only in enterprise hosts, and only for
    ''' tables with a recorded SDG column, does it add the SDG value. For example, if a table maps
    ''' to column "lab_sdg" and the row holds "S1", the message becomes "&lt;base message&gt; (SDG:
    ''' S1)". In those hosts eddRow must not be Nothing, because its Table is read.
    ''' </summary>
    Public Overrides Function ErrorMessage(err As EddErrors, eddRow As DataRow, eddColumn As DataColumn) As String
        Dim msg As String = MyBase.ErrorMessage(err, eddRow, eddColumn)

        ' IsEnterprise is checked first, so sdgSections is consulted only in enterprise hosts,
        ' which are also the only ones where AddDataHandlers fills it.
        If IsEnterprise() AndAlso sdgSections.ContainsKey(eddRow.Table.TableName) Then
            msg = String.Format("{0} (SDG: {1})", msg, eddRow(sdgSections(eddRow.Table.TableName)).ToString)
        End If

        Return msg
    End Function

    ''' <summary>
    ''' Returns fixed text for each listed code. Any other code first tries
    ''' standardErrorMessagesDict and then falls back to the base class. ERR19 and ERR23 return
    ''' identical text, and ERR49 repeats ERR16 with a "Warning:" prefix.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR1
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR2
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR3
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.ERR4
                Return "Sample must have related test/result."
            Case EddErrors.ERR5
                Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC."
            Case EddErrors.ERR6
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"
            Case EddErrors.ERR7
                Return "Cannot be less than the original concentration."
            Case EddErrors.ERR8
                Return "Sys_loc_code must exist in the database."
            Case EddErrors.ERR9
                Return "Date cannot precede sample_date."
            Case EddErrors.ERR10
                ' The codes listed here are the same ones the constructor adds to
                ' sampleTypeCode_for_ERR21.
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD."
            Case EddErrors.ERR11
                Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.ERR12
                Return "Total decimal digits cannot exceed 10 decimal places."
            Case EddErrors.ERR13
                Return "Warning: The result is outside the baseline range for this parameter."
            Case EddErrors.ERR14
                Return "Warning: field should be populated."
            Case EddErrors.ERR15
                Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."
            Case EddErrors.ERR16
                Return "Value does not match the selected facility."
            Case EddErrors.ERR17
                Return "TestResult/TestResultQC record must have related record in TestBatch."
            Case EddErrors.ERR18
                Return "The value must be greater than zero unless sample_type_code = 'MS' or 'MSD'."
            Case EddErrors.ERR19
                Return "Warning: Sample code should contain the sample date."
            Case EddErrors.ERR20
                Return "Result value must be numeric."
            Case EddErrors.ERR21
                Return "Only one of Lab, Validation, or Approval Grouping can be be populated at a time. A Grouping consists of TestResults*, TestResultsQC* and TestBatch* sections."
            Case EddErrors.ERR22
                Return "FieldSample_v1 and LabSample_v1 cannot be populated at the same time."
            Case EddErrors.ERR23
                Return "Warning: Sample code should contain the sample date."
            Case EddErrors.ERR24
                Return "Sys_loc_code must exist in the location section or database."
            Case EddErrors.ERR25
                Return "External URL is invalid/inaccessible."
            Case EddErrors.ERR26
                Return "Prep Date and Leachate Date must before or equal to Analysis Date"
            Case EddErrors.ERR30
                Return "qc_original_conc must be >= 0 unless result_error_delta is populated"
            Case EddErrors.ERR31
                Return "A time's seconds value must be 0 for columns of type smalldatetime"
            Case EddErrors.ERR32
                Return "start_depth must be less than end_depth"
            Case EddErrors.ERR33
                Return "start_depth, end_depth, and depth_unit are required"
            Case EddErrors.ERR34
                Return "If start_depth is entered then end_depth must also be entered"
            Case EddErrors.ERR35
                Return "If end_depth is entered then start_depth must also be entered"
            Case EddErrors.ERR37
                Return "Column should not be less than zero"
            Case EddErrors.ERR40
                Return "The Primary Key must be unique across both TestResults_v1 and TestResultsQC_v1"
            Case EddErrors.ERR49
                Return "Warning: Value does not match the selected facility."
            Case EddErrors.ERR50
                Return "Warning: Sys_sample_code should exist in the database if rt_sample_type.sample_class is not 'LQ' based on sample_type_code."
            Case EddErrors.ERR51
                Return "Warning: Sample_date and sys_loc_code must be the same in the database if rt_sample_type.sample_class is not 'LQ'."
            Case EddErrors.ERR52
                Return "Warning: Well_v1.depth_unit should not be present if depth_of_well is blank."
            Case EddErrors.ERR53
                Return "Warning: WaterLevel_v1.dry_indicator_yn should not be blank."
            Case EddErrors.ERR54
                Return "Warning: Well_v1.depth_of_well should not be present if depth_unit is blank."
            Case Else
                ' Reached only for codes without their own case, such as ERR27; a dictionary entry
                ' takes priority over the base message.
                If standardErrorMessagesDict.ContainsKey(err) Then
                    Return standardErrorMessagesDict(err)
                End If
        End Select

        ' Only the Case Else path reaches this line without returning, and only when the
        ' dictionary has no entry for the code.
        Return MyBase.ErrorMessage(err)
    End Function

#End Region

#Region "AddDataHandlers"

    ''' <summary>
    ''' Wires the handler to one format definition. It caches the tables and subscribes the checks,
    ''' records SDG columns for enterprise hosts, and resolves the LabSample relations. Finally,
    ''' inside one Try, it loads facilities, reads action levels and reads the EDGE configuration.
    ''' Handlers are added without removing earlier ones, so the method is meant to run once per
    ''' instance.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        _Log.Debug("Beginning of AddDataHandlers")
        If Not Efd.package.Connection Is Nothing Then
            ' A clone is kept, so this handler's later queries go through its own connection
            ' object rather than the package's.
            Connection = Efd.package.Connection.Clone
        End If

        Me.FormatDefinition = Efd

        ' Each name must exist in the format definition, since every table looked up here is used
        ' in the AddHandler statements below.
        Facility = Efd.Tables("Facility_v1")
        LabSample = Efd.Tables("LabSample_v1")
        FieldResults = Efd.Tables("FieldResults_v1")
        GeoSample = Efd.Tables("GeoSample_v1")
        TestResults = Efd.Tables("TestResults_v1")
        TestResultsQC = Efd.Tables("TestResultsQC_v1")
        Location = Efd.Tables("Location_v1")
        FieldSample = Efd.Tables("FieldSample_v1")
        Well = Efd.Tables("Well_v1")
        WellConstruction = Efd.Tables("WellConstruction_v1")
        DownholePoint = Efd.Tables("DownholePoint_v1")
        WaterLevel = Efd.Tables("WaterLevel_v1")
        Files = Efd.Tables("Files_v1")

        'TestBatch Tables
        TestBatch = Efd.Tables("TestBatch_v1")
        TestResultsVal = Efd.Tables("TestResultsVal_v1")
        TestResultsQCVal = Efd.Tables("TestResultsQCVal_v1")
        TestBatchVal = Efd.Tables("TestBatchVal_v1")
        TestResultsApp = Efd.Tables("TestResultsApp_v1")
        TestResultsQCApp = Efd.Tables("TestResultsQCApp_v1")
        TestBatchApp = Efd.Tables("TestBatchApp_v1")

        Task = Efd.Tables("Task_v1")
        LocationParameter = Efd.Tables("LocationParameter_v1")
        DrillActivity = Efd.Tables("DrillActivity_v1")
        ExtractionInjectionWells = Efd.Tables("ExtractionInjectionWells_v1")
        Equipment = Efd.Tables("Equipment_v1")
        BasicResults = Efd.Tables("BasicResults_v1")
        SampleParameter = Efd.Tables("SampleParameter_v1")


        'register data change checks
        AddHandler Facility.ColumnChanged, AddressOf CheckFacility
        AddHandler LabSample.ColumnChanged, AddressOf CheckLabSample_v1
        AddHandler FieldResults.ColumnChanged, AddressOf CheckFieldResults_v1
        AddHandler TestResults.ColumnChanged, AddressOf CheckTestResults_v1
        AddHandler TestResultsQC.ColumnChanged, AddressOf CheckTestResultsQC_v1
        AddHandler WaterLevel.ColumnChanged, AddressOf CheckWaterLevel_v1
        AddHandler Location.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler Well.ColumnChanged, AddressOf CheckWell_v1
        AddHandler WellConstruction.ColumnChanged, AddressOf CheckWellConstruction_v1
        AddHandler DownholePoint.ColumnChanged, AddressOf CheckDownholePoint_v1
        AddHandler FieldSample.ColumnChanged, AddressOf CheckFieldSample_v1
        AddHandler GeoSample.ColumnChanged, AddressOf CheckGeoSample
        AddHandler TestResultsVal.ColumnChanged, AddressOf CheckTestResultsVal_v1
        AddHandler TestResultsQCVal.ColumnChanged, AddressOf CheckTestResultsQCVal_v1
        AddHandler TestResultsApp.ColumnChanged, AddressOf CheckTestResultsApp_v1
        AddHandler Task.ColumnChanged, AddressOf CheckTask_v1
        AddHandler TestBatch.ColumnChanged, AddressOf CheckTestBatch_v1
        AddHandler TestBatchVal.ColumnChanged, AddressOf CheckTestBatchVal_v1
        AddHandler LocationParameter.ColumnChanged, AddressOf CheckLocationParameter_v1
        AddHandler DrillActivity.ColumnChanged, AddressOf CheckDrillActivity_v1
        AddHandler ExtractionInjectionWells.ColumnChanged, AddressOf CheckExtractionInjectionWells_v1
        AddHandler Equipment.ColumnChanged, AddressOf CheckEquipment_v1
        AddHandler BasicResults.ColumnChanged, AddressOf CheckBasicResults_v1
        AddHandler SampleParameter.ColumnChanged, AddressOf CheckSampleParameter_v1

        AddHandler Files.ColumnChanged, AddressOf CheckFiles_v1

        ' RowChanged fires after a row has been added or changed, which lets these handlers check
        ' a whole row rather than one value.
        AddHandler FieldSample.RowChanged, AddressOf FieldSample_RowChanged
        AddHandler LabSample.RowChanged, AddressOf LabSample_RowChanged
        AddHandler TestResults.RowChanged, AddressOf TestResults_RowChanged
        AddHandler TestResultsQC.RowChanged, AddressOf TestResultsQC_RowChanged
        AddHandler TestBatch.RowChanged, AddressOf CheckTestBatch_RowChanged
        AddHandler TestResultsVal.RowChanged, AddressOf TestResultsVal_RowChanged
        AddHandler TestResultsQCVal.RowChanged, AddressOf TestResultsQCVal_RowChanged
        AddHandler TestBatchVal.RowChanged, AddressOf CheckTestBatchVal_RowChanged
        AddHandler TestResultsApp.RowChanged, AddressOf TestResultsApp_RowChanged
        AddHandler TestResultsQCApp.RowChanged, AddressOf TestResultsQCApp_RowChanged
        AddHandler TestBatchApp.RowChanged, AddressOf CheckTestBatchApp_RowChanged
        AddHandler WaterLevel.RowChanged, AddressOf WaterLevel_RowChanged

        If IsEnterprise() Then
            ' Maps a database target table to the column in it that holds the SDG name;
            ' CheckForSdg looks for EDD fields mapped onto these pairs.
            Dim sdgTables As New Dictionary(Of String, String) From {
                {"dt_sdg", "sdg_name"},
                {"dt_field_sample", "field_sdg"},
                {"dt_test", "lab_sdg"}}
            For Each table As EddTable In Efd.Tables
                CheckForSdg(table, sdgTables)
            Next
        End If

        ' Relations are found by constraint name, so a renamed relation in the format definition
        ' leaves the field Nothing.
        SampleTestRelation = CType(TestResults, EddTable).ParentRelations("FK_TestResults_v1_LabSample_v1.required")
        SampleToResultsQc = CType(TestResultsQC, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSample_v1.required")
        Smp_TrsVal = CType(TestResultsVal, EddTable).ParentRelations("FK_TestResultsVal_v1_LabSample_v1.required")
        Smp_TrsQCVal = CType(TestResultsQCVal, EddTable).ParentRelations("FK_TestResultsQCVal_v1_LabSample_v1.required")
        Smp_TrsApp = CType(TestResultsApp, EddTable).ParentRelations("FK_TestResultsApp_v1_LabSample_v1.required")
        Smp_TrsQCApp = CType(TestResultsQCApp, EddTable).ParentRelations("FK_TestResultsQCApp_v1_LabSample_v1.required")
        ' Any exception from the facility query, the schema walk or the config lookup is shown to
        ' the user and logged, and the rest of this block is skipped. For example, a failure while
        ' reading the schema leaves IsEdge False.
        Try
            If Efd.package.Connection IsNot Nothing Then
                ' Loads only active facilities, ordered by facility_code, into the package's
                ' dt_facility table.
                Efd.package.Connection.Fill(Efd.package, "dt_facility", New SafeSqlString("select * from dt_facility where status_flag='A' order by facility_code"))
                ' With no connection, remap_code keeps its default "OBBELIA".
                remap_code = GetRemapCode()
            End If
            ' Each entry in Includes is cast to XmlSchemaInclude; an entry of another kind throws,
            ' and the Catch below reports it.
            Dim schemaEnum As XmlSchemaObjectEnumerator = Efd.Schema.Includes.GetEnumerator
            While schemaEnum.MoveNext
                Dim schema As XmlSchemaObject = schemaEnum.Current
                Dim mySchema As XmlSchemaInclude = DirectCast(schema, XmlSchemaInclude)
                ' Only included schemas whose location contains "-enum", compared in lower case,
                ' are searched for the action_levels type.
                If mySchema.SchemaLocation.ToLower.Contains("-enum") Then
                    Dim types As XmlSchemaObjectEnumerator = mySchema.Schema.Items.GetEnumerator
                    While types.MoveNext
                        Dim myType As XmlSchemaObject = types.Current
                        ' Every item in an enumeration schema is cast to a simple type, and only
                        ' the one named "action_levels" is read.
                        Select Case DirectCast(myType, XmlSchemaSimpleType).Name
                            Case "action_levels"
                                Dim enums As XmlSchemaObjectEnumerator = DirectCast(DirectCast(myType, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets.GetEnumerator
                                While enums.MoveNext
                                    Dim myEnum As XmlSchemaObject = enums.Current
                                    ' Facets other than enumerations, such as patterns or lengths,
                                    ' are skipped.
                                    If myEnum.GetType.Name = "XmlSchemaEnumerationFacet" Then
                                        Dim myEnumFacet As XmlSchemaEnumerationFacet = DirectCast(myEnum, XmlSchemaEnumerationFacet)
                                        Dim enumValue As String = myEnumFacet.Value.Trim
                                        ' Blank or whitespace-only values produce no action level.
                                        If enumValue.Length = 0 Then Continue While
                                        Dim aLevel As New ActionLevel(enumValue)
                                        Dim enumLocation As String = String.Empty
                                        ' The first extra attribute on the facet, when non-blank
                                        ' after trimming, overrides the default location. A facet
                                        ' with value "L1" and an extra attribute "FieldResults"
                                        ' yields an ActionLevel named "L1" with Location
                                        ' "FieldResults".
                                        Dim unhandledAttributes() As XmlAttribute = myEnumFacet.UnhandledAttributes
                                        If (Not unhandledAttributes Is Nothing AndAlso unhandledAttributes.Length > 0) Then
                                            enumLocation = myEnumFacet.UnhandledAttributes(0).Value.Trim
                                            If enumLocation.Length > 0 Then
                                                aLevel.Location = enumLocation
                                            End If
                                        End If
                                        actionLevelsList.Add(aLevel)
                                    End If
                                End While
                        End Select
                    End While
                End If
            End While
            ' The EDGE check is case-insensitive because the name is upper-cased first.
            If AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE") Then
                IsEdge = True
                ' Without an st_config table, Edge_AnalyticMethod stays empty even in EDGE hosts.
                If Efd.package.Tables.Contains("st_config") Then
                    Dim filter As String = "config_section='EarthSoft.EDP.Formats' and config_key='EQEDD' and object_type='column' and object_value='analytic_method'"
                    ' If several rows match the filter, only the first is used, and only when its
                    ' trimmed string_value is non-empty.
                    Dim setting() As DataRow = Efd.package.Tables("st_config").Select(filter)
                    If setting.Length > 0 AndAlso Not setting(0).IsNull("string_value") AndAlso setting(0)("string_value").ToString.Trim.Length > 0 Then
                        Edge_AnalyticMethod = setting(0)("string_value").ToString.Trim
                    End If
                End If
            End If
        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
            _Log.Debug(ex)
        End Try
        _Log.Debug("End of AddDataHandlers")
    End Sub

    ''' <summary>
    ''' For each mapping that targets a table listed in sdgTables, it scans the child nodes for an
    ''' edd:field or edd:lookup element. That element needs both source and target attributes, and
    ''' its target must equal the expected SDG column; comparisons are in lower case. The first
    ''' match records the source column for this EDD table and ends the whole method, so each table
    ''' gets at most one entry. For example, a mapping to "dt_test" with a field whose target is
    ''' "lab_sdg" and source is "sdg_id" stores "sdg_id".
    ''' </summary>
    Private Sub CheckForSdg(table As EddTable, sdgTables As Dictionary(Of String, String))
        For Each mapping As EddMapping In table.Mappings
            If sdgTables.ContainsKey(mapping.TargetTable.ToLowerInvariant) Then
                For Each node As XmlNode In mapping.Node.ChildNodes
                    If TypeOf node Is XmlElement AndAlso
                            (node.Name.ToLowerInvariant = "edd:field" OrElse node.Name.ToLowerInvariant = "edd:lookup") AndAlso
                            node.Attributes("source") IsNot Nothing AndAlso node.Attributes("target") IsNot Nothing AndAlso
                            node.Attributes("target").Value.ToLowerInvariant = sdgTables(mapping.TargetTable.ToLowerInvariant) Then
                        sdgSections.Add(table.TableName, node.Attributes("source").Value)
                        Return
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches the host by substring of the upper-cased app domain name, and is evaluated fresh on
    ''' every call.
    ''' </summary>
    Private Function IsEnterprise() As Boolean
        Return AppDomain.CurrentDomain.FriendlyName.ToUpper.Contains("W3MP") OrElse AppDomain.CurrentDomain.FriendlyName.ToUpper.Contains("WORKFLOW")
    End Function

    ''' <summary>
    ''' The column name is lower-cased, so the match ignores case. facility_name runs ERR11 and then
    ''' ERR12, the listed address-type columns run ERR12 only, and all other columns are not
    ''' checked.
    ''' </summary>
    Private Sub CheckFacility(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim columnName As String = e.Column.ColumnName.ToLower
        Select Case columnName
            Case "facility_code", "state", "county", "address_1", "address_2", "city"
                ERR12(e)
            Case "facility_name"
                ERR11(e)
                ERR12(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only changes to sample_date are checked, through ERR31_CheckColumn; ERR31's message above
    ''' concerns non-zero seconds in smalldatetime columns.
    ''' </summary>
    Private Sub CheckGeoSample(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim columnName As String = e.Column.ColumnName.ToLower
        Select Case columnName
            Case "sample_date"
                ERR31_CheckColumn(e)
        End Select
    End Sub

#End Region

End Class
