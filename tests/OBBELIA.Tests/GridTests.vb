Imports System.Data
Imports System.IO
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid
Imports Xunit

Public Class GridTests

    Private Shared Function Cell(row As DataRow, column As String) As UltraGridCell
        ' Finds the row's view in the default view. First throws if the row has not been added to
        ' its table.
        Dim view = row.Table.DefaultView.Cast(Of DataRowView).First(Function(v) v.Row Is row)
        Return New UltraGridRow(view).Cells.Item(column)
    End Function

    ''' <summary>A user's edit of a grid cell, then the host's after-update event; returns the columns re-checked.</summary>
    Private Shared Function Rechecked(host As Host, row As DataRow, column As String, value As String) As List(Of String)
        ' The value is written before the event is raised, so the handler reads the new value.
        row(column) = If(value, CObj(DBNull.Value))
        Dim seen As New List(Of String)
        ' Records each column the handler writes during the event. The handler is detached
        ' afterwards so that later edits are not counted, and the list keeps the order of the
        ' writes.
        Dim record As DataColumnChangeEventHandler = Sub(s, e) seen.Add(e.Column.ColumnName)
        AddHandler row.Table.ColumnChanged, record
        host.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(Cell(row, column)), New EddGrid)
        RemoveHandler row.Table.ColumnChanged, record
        Return seen
    End Function

    <Fact>
    Public Sub Facility_NameRechecksCode()
        ' The host is seeded with a dt_facility row F1 named "Plant", so entering that name should
        ' write F1 into facility_code.
        Dim host As New Host("<dt_facility><facility_code>F1</facility_code><facility_name>Plant</facility_name></dt_facility>")
        Dim row = host.Row("Facility_v1", "city", "Springfield")
        Assert.Equal({"facility_code"}, Rechecked(host, row, "facility_name", "Plant"))
        Assert.Equal("F1", row("facility_code"))
    End Sub

    <Fact>
    Public Sub TestResults_LimitRechecksItsUnitOnly()
        Dim host As New Host
        Dim row = host.Row("TestResults_v1", "sys_sample_code", "S-1")
        ' A detection limit rechecks only its unit. With the unit missing, ERR66 is expected
        ' there.
        Assert.Equal({"detection_limit_unit"}, Rechecked(host, row, "method_detection_limit", "0.5"))
        Assert.Contains(EddErrors.ERR66, Host.Codes(row, "detection_limit_unit"))
        ' A subsample amount rechecks itself and its unit.
        Assert.Equal({"subsample_amount", "subsample_amount_unit"}, Rechecked(host, row, "subsample_amount", "2"))
    End Sub

    <Fact>
    Public Sub TestResultsQCVal_DeltaRechecksOriginalConc()
        Dim host As New Host
        Dim row = host.Row("TestResultsQCVal_v1", "sys_sample_code", "S-1", "qc_original_conc", "-1", "result_error_delta", "0.1")
        ' Clearing the delta rechecks qc_original_conc, whose value of -1 should raise ERR30.
        Assert.Equal({"qc_original_conc"}, Rechecked(host, row, "result_error_delta", Nothing))
        Assert.Contains(EddErrors.ERR30, Host.Codes(row, "qc_original_conc"))
    End Sub

    <Fact>
    Public Sub Location_CoordinateRechecksTheCoordinateCells()
        Dim host As New Host
        Dim row = host.Row("Location_v1", "sys_loc_code", "MW-01")
        Assert.Equal({"coord_type_code", "coord_identifier", "x_coord", "y_coord"}, Rechecked(host, row, "x_coord", "100"))
    End Sub

    <Fact>
    Public Sub LabSample_RechecksTheCellsItsRulesRead()
        Dim host As New Host
        Dim row = host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_date", "2024-01-05")
        ' Sample type FD rechecks the parent code. That code is empty here, so ERR10 is expected.
        Assert.Equal({"parent_sample_code"}, Rechecked(host, row, "sample_type_code", "FD"))
        Assert.Contains(EddErrors.ERR10, Host.Codes(row, "parent_sample_code"))
        Assert.Equal({"sample_date"}, Rechecked(host, row, "sample_time", "10:30:15"))
        ' An end depth rechecks the start depth, the end depth and the depth unit.
        Assert.Equal({"start_depth", "end_depth", "depth_unit"}, Rechecked(host, row, "end_depth", "3"))
    End Sub

    <Fact>
    Public Sub PopulatedFileFields_FromTheFileAndLookup()
        ' The seeded rt_file_type lookup maps the extension ".pdf" to file type PDF.
        Dim host As New Host("<rt_file_type><file_type>PDF</file_type><file_extension>.pdf</file_extension></rt_file_type>")
        Dim row = host.Row("Files_v1", "file_name", "report.pdf")
        Dim pdf As String = Path.Combine(Path.GetTempPath, "report.pdf"), text As String = Path.Combine(Path.GetTempPath, "notes.abc")
        File.WriteAllText(pdf, "%PDF")
        File.WriteAllText(text, "notes")
        ' For a known extension, file_type comes from the lookup and file_date from the file's
        ' creation time. The content is the Base64 of the Unicode bytes of "edp.file::" followed
        ' by the path.
        host.Handler.PopulatedFileFields(New CellEventArgs(Cell(row, "file_name")), pdf)
        Assert.Equal("PDF", row("file_type"))
        Assert.Equal(File.GetCreationTime(pdf).ToString, CDate(row("file_date")).ToString)
        Assert.Equal(Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes("edp.file::" & pdf)), row("content"))
        ' An extension missing from the lookup is stored as is.
        host.Handler.PopulatedFileFields(New CellEventArgs(Cell(row, "file_name")), text)
        Assert.Equal(".abc", row("file_type"))
        ' For a path with no file, file_type, file_date and content are all cleared.
        host.Handler.PopulatedFileFields(New CellEventArgs(Cell(row, "file_name")), text & ".missing")
        Assert.True(row.IsNull("file_type") AndAlso row.IsNull("file_date") AndAlso row.IsNull("content"))
    End Sub

End Class
