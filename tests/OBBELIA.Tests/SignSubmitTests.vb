Imports System.Data
Imports System.IO
Imports System.Windows.Forms

Imports EarthSoft.EDP
Imports Xunit

''' <summary>The Sign and Submit dialog under Xvfb, driven through its own controls, against the site stand-in.</summary>
Public Class SignSubmitTests
    Implements IDisposable

    ''' <summary>
    ''' Local server the dialog talks to, on the port from OBBELIA_SITE_PORT or else 8443. It keeps
    ''' received files in a new temporary folder, which Submit_SendsTheSignedEdd inspects.
    ''' </summary>
    Private ReadOnly site As New OBBELIA.Site.SiteServer(CInt(If(Environment.GetEnvironmentVariable("OBBELIA_SITE_PORT"), "8443")), Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N")))
    Private ReadOnly host As New Host
    Private ReadOnly dialog As SignSubmit

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own started server, facility and
    ''' lab sample rows, a cleared message list, and a newly shown dialog. The address is placed on
    ''' the clipboard before the dialog is created, and Load_ShowsSdgAndFacility expects it among
    ''' the site entries.
    ''' </summary>
    Public Sub New()
        site.Start()
        host.Row("Facility_v1", "facility_code", "SPRINGFIELD", "facility_name", "Springfield Plant", "city", "Springfield", "state", "IL")
        host.Row("LabSample_v1", "sys_sample_code", "S-1", "sample_type_code", "N", "sample_source", "FIELD", "sample_delivery_group", "SDG1")
        Clipboard.SetText(site.Address)
        EarthSoft.Common.Message.Shown.Clear()
        dialog = New SignSubmit(host.Efd)
        dialog.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Closes the dialog before stopping the server it may still be using.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dialog.Dispose()
        site.Stop()
    End Sub

    ''' <summary>
    ''' The site is selected last, after user and password are set. DoEvents then processes pending
    ''' messages before the caller checks the result.
    ''' </summary>
    Private Sub SignIn(user As String)
        dialog.txtUser.Text = user
        dialog.txtPassword.Text = "secret"
        dialog.cmbSite.SelectedItem = site.Address
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub Load_ShowsSdgAndFacility()
        Assert.Equal("SDG1", dialog.txtSdg.Text)
        Assert.Equal("SPRINGFIELD", dialog.cmbFacilityCode.Text)
        Assert.Equal("Springfield", dialog.txtFacilityCity.Text)
        Assert.Contains(site.Address, dialog.cmbSite.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub Site_ListsTheUsersFacilities()
        SignIn("ann")
        Assert.Equal({"CAPITAL", "SPRINGFIELD"}, dialog.cmbFacilityCode.Items.Cast(Of String))
        SignIn("bob")
        ' Moving to index 0 and back makes a fresh selection change for user bob, whose missing
        ' permission is then reported as a shown message.
        dialog.cmbSite.SelectedIndex = 0
        dialog.cmbSite.SelectedItem = site.Address
        Application.DoEvents()
        Assert.Contains("You do not have the needed permissions for the site selected", EarthSoft.Common.Message.Shown)
    End Sub

    <Fact>
    Public Sub Save_WithoutUserName()
        dialog.btnSave.PerformClick()
        Assert.Equal({"Invalid User name"}, EarthSoft.Common.Message.Shown)
    End Sub

    <Fact>
    Public Sub Submit_SendsTheSignedEdd()
        SignIn("ann")
        dialog.rbtnCommitLab.Checked = True
        dialog.btnSubmit.PerformClick()
        Dim until = Date.Now.AddSeconds(60)
        ' Polls for up to 60 seconds, pumping messages every 20 ms, until a success message is
        ' shown. If it never appears, the checks on the folder below fail instead.
        While Not EarthSoft.Common.Message.Shown.Any(Function(m) m.Contains("successfully submitted")) AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Dim files = Directory.GetFiles(site.Folder)
        Assert.Single(files)
        ' The name ends with the facility code and format name. The zip is then loaded into a
        ' fresh format definition to check that the SDG and facility name arrived intact.
        Assert.EndsWith(String.Format(".SPRINGFIELD.OBBELIA_Lab.zip"), files(0))
        Dim received As New EddFormatDefinition(Path.Combine(Host.Folder, "OBBELIA.xsd"))
        EarthSoft.Common.IO.ZipFile.LoadFile(files(0), received)
        Assert.Equal("SDG1", received.Tables("LabSample_v1").Rows(0)("sample_delivery_group"))
        Assert.Equal("Springfield Plant", received.Tables("Facility_v1").Rows(0)("facility_name"))
    End Sub

End Class
