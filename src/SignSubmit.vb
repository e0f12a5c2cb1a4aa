Imports System.IO
Imports System.ComponentModel
Imports System.Text
Imports System.Net
Imports EarthSoft.Common
Imports log4net
Imports EarthSoft.Common.Utilities
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.Identity.Client
Imports Http = System.Net.Http

Partial Public Class SignSubmit
    Inherits Form

    ''' <summary>
    ''' Facility code of the first non-comment row in the EDD's facility table, set only by
    ''' Sign_Load. GetRemoteFacilities and cmbFacilityCode_SelectedValueChanged compare it, ignoring
    ''' case, with the selected site's facilities to warn about a mismatch. It stays Nothing when
    ''' the table has no usable row.
    ''' </summary>
    Private incomingFacilityCode As String
    Private Shared log As ILog = EarthSoft.Common.log4net.GetLogger(GetType(SignSubmit))

    ''' <summary>
    ''' Format definition passed to the constructor. Sign_Load reads its tables, the TextChanged
    ''' handlers write facility edits back into it, and SignAndSave writes the signed package either
    ''' to a file or to a memory stream.
    ''' </summary>
    Public m_EFD As EarthSoft.EDP.EddFormatDefinition
    Private resource As System.Resources.ResourceManager = Resources.GetResourceManager("")

    ''' <summary>
    ''' Set at the end of the constructor, before Load runs. When True, the facility comes from
    ''' Facility_ReadOnly instead of Facility_v1 and the SDG prefill is skipped. GetRemoteFacilities
    ''' also leaves the dropdowns empty when an incoming code exists.
    ''' </summary>
    Private isEdge As Boolean = False


    ''' <summary>
    ''' UserName and Pwd are the trimmed text box values, captured by SignSubmitEdd and
    ''' GetRemoteFacilities. The background worker reads them later to build the Basic header, so
    ''' they must be set before RunWorkerAsync.
    ''' </summary>
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    ''' <summary>
    ''' The value handed to SignAndSave: a salted hash of Pwd, or the box text as-is when the
    ''' password box carries a Tag.
    ''' </summary>
    Private HashedPwd As String = String.Empty
    Private facilityCode As String = String.Empty
    ''' <summary>
    ''' Keyed by facility code and replaced whenever GetRemoteFacilities receives a non-empty list.
    ''' A Count above zero switches both facility combo handlers from the package's dt_facility
    ''' table to this list.
    ''' </summary>
    Private facilityList As New Dictionary(Of String, Facility)
    ''' <summary>
    ''' Set when the form closes while a submission is running, so RunWorkerCompleted skips its own
    ''' Close; it is reset there.
    ''' </summary>
    Private IsCancelled As Boolean = False
    ''' <summary>
    ''' True only while Sign_Load fills the boxes. GetFacilityRow then returns Nothing, so the
    ''' TextChanged handlers do not write the loaded values back into the EDD table.
    ''' </summary>
    Private _isLoading As Boolean = False

    ''' <summary>
    ''' Restores saved credentials, prefills the SDG box and the facility fields from the EDD, then
    ''' falls back to the package facility list for the dropdown choices.
    ''' </summary>
    Private Sub Sign_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _isLoading = True
        statusStrip.Panels("statusText").Text = String.Empty
        Dim user As CurrentUser = CurrentUser.GetCurrentUser()
        Dim prefix As String = m_EFD.Schema.Id
        Dim uname As String
        Dim pd As String
        Dim cbchecked As String

        ' Settings are stored per schema: for a schema Id "ABC" the keys are
        ' "ABC_SignedEDDSaveChecked", "ABC_SignedEDDUser" and "ABC_SignedEDDPassword". The string
        ' "True" matches what SignSubmitEdd writes.
        cbchecked = user.GetValue(prefix & "_SignedEDDSaveChecked", String.Empty)
        If cbchecked = "True" Then
            pd = user.GetValue(prefix & "_SignedEDDPassword", String.Empty)
            txtPassword.Text = Encryption.DecryptStringBase64(pd)
            ' The user name is restored and the box ticked only when the decrypted password is
            ' non-empty; otherwise the checkbox is cleared and the user box is left alone.
            If (txtPassword.Text.Length > 0) Then
                uname = user.GetValue(prefix & "_SignedEDDUser", String.Empty)
                txtUser.Text = uname
                chkSavePassword.Checked = True
            Else
                chkSavePassword.Checked = False
            End If

        End If

        Dim factable = "Facility_v1"
        If Not isEdge Then
            ' The filter skips rows whose first column starts with '#' (comment rows) and rows
            ' with no SDG; only the first match is used.
            Dim labrows() = m_EFD.Tables("LabSample_v1").Select(String.Format("({0} is null or {0} not like '#%') and sample_delivery_group is not null", m_EFD.Tables("LabSample_v1").Columns(0).ColumnName))
            If labrows.Length > 0 Then
                txtSdg.Text = labrows(0)("sample_delivery_group").ToString()
            Else
                ' With no lab SDG, the first chain_of_custody value from COC_v1 fills the same
                ' box.
                Dim cocRows() = m_EFD.Tables("COC_v1").Select(String.Format("({0} is null or {0} not like '#%') and chain_of_custody is not null", m_EFD.Tables("COC_v1").Columns(0).ColumnName))
                If cocRows.Length > 0 Then
                    txtSdg.Text = cocRows(0)("chain_of_custody").ToString()
                End If
            End If
        Else
            factable = "Facility_ReadOnly"
        End If


        ' Only the first row that IsCommentRow accepts fills the boxes. IsCommentRow tests every
        ' comment indicator of the format, not just '#'.
        For Each Facrow As DataRow In m_EFD.Tables(factable).Rows
            If Not IsCommentRow(Facrow) Then
                cmbFacilityCode.Text = Facrow("facility_code").ToString
                Me.incomingFacilityCode = Facrow("facility_code").ToString
                cmbFacilityName.Text = Facrow("facility_name").ToString
                txtFacilityAddress1.Text = Facrow("address_1").ToString
                txtFacilityAddress2.Text = Facrow("address_2").ToString
                txtFacilityCity.Text = Facrow("city").ToString
                txtFacilityState.Text = Facrow("state").ToString
                Exit For
            End If
        Next

        ' While no list has been loaded into the combos, the package's dt_facility table supplies
        ' the choices: codes in table order, names sorted with nulls skipped.
        If cmbFacilityCode.Items.Count = 0 AndAlso m_EFD.package.Tables.Contains("dt_facility") Then
            For Each Facrow As DataRow In m_EFD.package.Tables("dt_facility").Rows
                cmbFacilityCode.Items.Add(Facrow("facility_code").ToString)
            Next
        End If
        If cmbFacilityName.Items.Count = 0 AndAlso m_EFD.package.Tables.Contains("dt_facility") Then
            For Each Facrow As DataRow In m_EFD.package.Tables("dt_facility").Select("facility_name is not null", "facility_name ASC")
                cmbFacilityName.Items.Add(Facrow("facility_name").ToString)
            Next
        End If
        statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0
        _isLoading = False
    End Sub

    ''' <summary>
    ''' This only requests cancellation. DoWork checks CancellationPending between steps and between
    ''' chunks, so a request already in flight still completes.
    ''' </summary>
    Private Sub SignSubmit_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If BackgroundWorker1.IsBusy Then
            BackgroundWorker1.CancelAsync()
            IsCancelled = True
        End If
    End Sub

    Private Enum SignSubmitType
        Save
        Submit
    End Enum

    ''' <summary>
    ''' m_EFD must be assigned here because Sign_Load reads it when the form is shown. isEdge is
    ''' True when the app domain name starts with "EDGE" and the current call stack does not pass
    ''' through the RunEDP entry point named in the check.
    ''' </summary>
    Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested


        m_EFD = efd

        ' Hidden until the selected site's configuration reports an identity provider (see
        ' cmbSite_SelectedValueChanged).
        btnAAD.Visible = False

        PopulateSiteCombo("")
        PopulateCultures()
        isEdge = AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE") AndAlso Not Environment.StackTrace.Contains("Earthsoft.EDGE.Forms.Main.RunEDP")

    End Sub

    ' Populates the list of sites allowed for the selected region.  If no region is selected,
    '   then all the options are added.
    ' Adds an https address found on the clipboard to the list as well.
    Private Sub PopulateSiteCombo(region As String)


        Dim otherSite As String
        ' Sites and cmbSite are cleared and refilled together, because the combo items are the
        ' Sites keys and both cmbSite_SelectedValueChanged and DoWork look up the URL by the item
        ' text.
        Sites.Clear()
        cmbSite.Items.Clear()

        Select Case region
            Case "Australia"
                Sites.Add("AsPac-Production", "https://prod.au.sampleclient.example")
                Sites.Add("AsPac-Staging", "https://staging.au.sampleclient.example")
                Sites.Add("AsPac-Development", "https://dev.au.sampleclient.example")
            Case "North America"
                Sites.Add("NA-Production", "https://prod.na.sampleclient.example")
                Sites.Add("NA-Staging", "https://staging.na.sampleclient.example")
                Sites.Add("NA-Development", "https://dev.na.sampleclient.example")
            Case "Europe/Middle East/Africa"
                Sites.Add("EMA-Production", "https://prod-ema.sampleclient.example")
                Sites.Add("EMA-Development", "https://dev-ema.sampleclient.example")
            ' The constructor passes "", and any unrecognised region also lands here, so every
            ' region's sites are listed.
            Case Else
                Sites.Add("NA-Production", "https://prod.na.sampleclient.example")
                Sites.Add("NA-Staging", "https://staging.na.sampleclient.example")
                Sites.Add("NA-Development", "https://dev.na.sampleclient.example")
                Sites.Add("AsPac-Production", "https://prod.au.sampleclient.example")
                Sites.Add("AsPac-Staging", "https://staging.au.sampleclient.example")
                Sites.Add("AsPac-Development", "https://dev.au.sampleclient.example")
                Sites.Add("EMA-Production", "https://prod-ema.sampleclient.example")
                Sites.Add("EMA-Development", "https://dev-ema.sampleclient.example")
        End Select

        For Each v As String In Sites.Keys
            cmbSite.Items.Add(v)
        Next

        otherSite = Clipboard.GetText

        If Not String.IsNullOrEmpty(otherSite) Then
            If otherSite.StartsWith("https://") Then
                Sites.Add(otherSite, otherSite)
                cmbSite.Items.Add(otherSite)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Fills the culture combo that tags the file name. Each key is a culture name such as "en-US",
    ''' shown as "English (United States) [en-US]" and sorted by display name. The current culture
    ''' is then preselected. Any failure is only logged.
    ''' </summary>
    Private Sub PopulateCultures()
        Try
            Dim cultures() = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures Or Globalization.CultureTypes.InstalledWin32Cultures)
            cultures =
                (From ci In cultures
                Order By ci.DisplayName).ToArray()
            Dim cultureKVs As New Dictionary(Of String, String)()
            For Each culture In cultures
                cultureKVs.Add(culture.Name, String.Format("{0} [{1}]", culture.DisplayName, culture.Name))
            Next
            ' Binding a dictionary yields KeyValuePair items, which is why DisplayMember and
            ' ValueMember are Value and Key, and why CreateFileName casts SelectedItem back to
            ' KeyValuePair.
            cboCulture.DataSource = New BindingSource(cultureKVs, Nothing)
            cboCulture.DisplayMember = "Value"
            cboCulture.ValueMember = "Key"

            Dim current = EarthSoft.Common.Resources.CurrentCulture

            Dim selected = (From kv As KeyValuePair(Of String, String) In cboCulture.Items.Cast(Of Object)()
                            Where kv.Key = current.Name
                            Select kv).FirstOrDefault()
            cboCulture.SelectedItem = selected
        Catch ex As Exception
            log.Error(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Submit reveals the progress bar only after validation passes; Save shows it up front.
    ''' </summary>
    Private Sub btnSubmit_Click(sender As Object, e As System.EventArgs) Handles btnSubmit.Click
        SignSubmitEdd(SignSubmitType.Submit)
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        statusStrip.Panels("progressBar").Visible = True
        SignSubmitEdd(SignSubmitType.Save)
    End Sub

    ''' <summary>
    ''' Checks credentials and required fields in order, stopping at the first failure with its
    ''' control focused. It then derives the signing password, persists or clears the saved login,
    ''' and either hands off to the background worker (Submit) or signs to a chosen file (Save).
    ''' </summary>
    Private Sub SignSubmitEdd(ByVal type As SignSubmitType)
        Dim saveFileDialog As New SaveFileDialog
        Dim user As CurrentUser = CurrentUser.GetCurrentUser
        Dim prefix As String = m_EFD.Schema.Id
        Try
            Cursor.Current = Cursors.WaitCursor

            statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0
            UserName = txtUser.Text.Trim
            Pwd = txtPassword.Text.Trim

            If UserName.Length = 0 Then
                Message.Show("Invalid User name")
                txtUser.Focus()
                Return
            End If

            If Pwd.Length = 0 Then
                Message.Show("Invalid Password")
                txtPassword.Focus()
                Return
            End If

            '1) All boxes with red asterisk* must be filled in, else error message displayed stating which field needs to be filled in:    
            If cmbFacilityCode.Text.Length = 0 Then
                ' Each required field's tooltip text doubles as its error message.
                Message.Show(toolTip.GetToolTip(cmbFacilityCode))
                cmbFacilityCode.Focus()
                Return
            End If

            If cmbFacilityName.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(cmbFacilityName))
                cmbFacilityName.Focus()
                Return
            End If

            If txtFacilityCity.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(txtFacilityCity))
                txtFacilityCity.Focus()
                Return

            End If

            If txtFacilityState.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(txtFacilityState))
                txtFacilityState.Focus()
                Return
            End If

            If txtSdg.Text.Length = 0 Then
                Message.Show(toolTip.GetToolTip(txtSdg))
                txtSdg.Focus()
                Return
            End If
            ' One of the four commit-type radio buttons must be chosen, since GetCommitType feeds
            ' both the file name and the NamedFormat field of the upload.
            If Not rbtnCommitField.Checked AndAlso Not rbtnCommitLab.Checked AndAlso Not rbtnCommitVal.Checked AndAlso Not rbtnCommitApp.Checked Then
                Message.Show(toolTip.GetToolTip(rbtnCommitField))
                txtSdg.Focus()
                Return
            End If
            '2) Password is hashed:
            If (txtPassword.Tag Is Nothing) Then
                ' A non-Nothing Tag makes the box text be used unchanged. txtPassword_KeyPress
                ' clears Tag on any keystroke, so typed text always goes through HashPasswordSalt.
                HashedPwd = Utilities.String.HashPasswordSalt(Pwd)
            Else
                HashedPwd = Pwd
            End If

            ' The stored password is the trimmed plain text, encrypted, not the hash; Sign_Load
            ' decrypts it back into the box. Unticking only writes "False", and Sign_Load then
            ' ignores the stored user and password.
            If (chkSavePassword.Checked) Then
                user.SetValue(prefix & "_SignedEDDUser", UserName)
                If (chkSavePassword.Checked) Then
                    user.SetValue(prefix & "_SignedEDDPassword", Encryption.EncryptStringBase64(Pwd))
                End If
                user.SetValue(prefix & "_SignedEDDSaveChecked", "True")
            Else
                user.SetValue(prefix & "_SignedEDDSaveChecked", "False")
            End If

            ' Captured here on the UI thread because CreateFileName also runs inside DoWork and
            ' reads this field.
            facilityCode = cmbFacilityCode.Text

            Select Case type
                Case SignSubmitType.Submit
                    statusStrip.Panels("progressBar").Visible = True
                    ' Returns at once; the worker reports progress, and RunWorkerCompleted closes
                    ' the form when it finishes.
                    BackgroundWorker1.RunWorkerAsync()
                Case SignSubmitType.Save
                    With saveFileDialog
                        .InitialDirectory = Settings.GetLocalWorkingFolder
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        .FileName = CreateFileName()
                        ' Cancel empties FileName so the length check below skips signing.
                        If .ShowDialog = DialogResult.Cancel Then
                            .FileName = String.Empty
                        End If
                    End With
                    If saveFileDialog.FileName.Length > 0 Then
                        ' The form closes only when SignAndSave returns True; False leaves it open
                        ' with no message.
                        If m_EFD.SignAndSave(saveFileDialog.FileName, UserName, HashedPwd) Then
                            Message.Show("EDD Signed and Saved")
                            Me.Close()
                        End If
                    End If
            End Select

        Catch ex As Exception
            Message.Show(ex)
        Finally
            ' Runs even after a validation Return, so the cursor and status text are always reset.
            Cursor.Current = Cursors.Default
            statusStrip.Panels("statusText").Text = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Builds the package name from the form fields. For facility "F1", schema "S", SDG "G7", job
    ''' series "J2", revision "3", commit "Lab" and culture "en-US", the result is "&lt;yyyyMMdd
    ''' HHmm&gt;_G7+J2_3[en-US].F1.S_Lab.zip". Empty job series or revision parts drop out, along
    ''' with their "+" or "_".
    ''' </summary>
    Private Function CreateFileName() As String
        Dim commitType As String = GetCommitType()
        Dim eddFileName As String

        Dim jobSeriesPart As String = String.Empty
        Dim revisionPart As String = String.Empty


        If txtJsn.Text.Length > 0 Then
            jobSeriesPart = "+" & txtJsn.Text
        End If

        If txtRev.Text.Length > 0 Then
            revisionPart = "_" & txtRev.Text
        End If

        ' Read through Invoke because this function is also called from DoWork on a worker thread.
        Dim culture As String = Invoke(Function() CType(cboCulture.SelectedItem, KeyValuePair(Of String, String)).Key)

        eddFileName = String.Format("{0:yyyyMMdd HHmm}_{3}{4}{5}[{7}].{1}.{2}_{6}.zip",
                       Date.Now,
                       facilityCode,
                       m_EFD.Schema.Id,
                       txtSdg.Text,
                       jobSeriesPart,
                       revisionPart,
                       commitType,
                       culture
                       )
        Return eddFileName
    End Function

    ''' <summary>
    ''' The first checked button wins, in Field, Lab, Val, App order. The result is empty if none is
    ''' checked, which SignSubmitEdd prevents before any caller reaches here.
    ''' </summary>
    Private Function GetCommitType() As String
        Dim comtype As String = String.Empty
        If rbtnCommitField.Checked Then
            comtype = "Field"
        ElseIf rbtnCommitLab.Checked Then
            comtype = "Lab"
        ElseIf rbtnCommitVal.Checked Then
            comtype = "Val"
        ElseIf rbtnCommitApp.Checked Then
            comtype = "App"
        End If
        Return comtype
    End Function

#Region "FileTransfer"

    ''' <summary>
    ''' Signs the EDD into memory, then uploads it in at most about 100 base64 chunks wrapped in
    ''' JSON. The first chunk is POSTed to the site; each later chunk is PATCHed to the Location
    ''' header returned for the previous one. Cancellation is checked before packaging, before
    ''' sending and before every chunk.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Invoke(Sub()
                       Cursor.Current = Cursors.WaitCursor
                   End Sub)

            Dim eddFileName As String = CreateFileName()
            ' The selected site name maps to its base URL on the UI thread; the URL is lowercased
            ' before the API path is appended.
            Dim site As String = Invoke(Function() Sites.Item(cmbSite.SelectedItem.ToString()).ToLower())

            SubmitUrl = String.Format("{0}/api/edp?ReplaceCertificate=True", site)

            If BackgroundWorker1.CancellationPending Then
                Return
            End If
            BackgroundWorker1.ReportProgress(0, "Packaging EDD ...")
            Application.DoEvents()

            ' Signing goes to a memory stream so the bytes can be sliced into chunks. On failure
            ' the worker ends after resetting the status.
            Dim zipStream As New MemoryStream()
            If Not m_EFD.SignAndSave(zipStream, UserName, HashedPwd) Then
                Message.Show("Unable to zip EDD.  Please try again.")
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Return
            End If
            Dim buffer As Byte() = zipStream.ToArray()

            zipStream.Close()
            zipStream.Dispose()

            If BackgroundWorker1.CancellationPending Then
                Return
            End If
            BackgroundWorker1.ReportProgress(0, "Sending EDD ...")
            Application.DoEvents()

            Dim request As HttpWebRequest

            request = WebRequest.Create(SubmitUrl)
            ' Basic auth uses the raw trimmed password, not HashedPwd. After a successful sign-in
            ' through btnAAD_Click, the ID token replaces it as a Bearer header.
            Dim authString = "Basic " + Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(UserName + ":" + Pwd))
            If (_authResult IsNot Nothing AndAlso (Not String.IsNullOrEmpty(_authResult.IdToken))) Then
                authString = String.Format("Bearer {0}", _authResult.IdToken)
            End If

            request.Method = "POST"
            request.Headers("Authorization") = authString
            request.ContentType = "application/vnd.equis+json"


            ' Integer division plus one caps the upload at about 100 chunks. For 250 bytes,
            ' packetSize is 250\100+1 = 3, giving 83 full chunks (pointer 0 to 246) and a final
            ' 1-byte chunk at pointer 249.
            Dim packetSize As Integer = buffer.Length \ 100 + 1
            ' Template body; the placeholder ContentStream and ContentRange values are overwritten
            ' for every chunk before sending.
            Dim bodyjson As New JObject
            With bodyjson
                .Add("EDDFileName", JToken.FromObject(eddFileName))
                .Add("NamedFormat", JToken.FromObject(String.Format("{0}_{1}", m_EFD.Schema.Id, GetCommitType())))
                .Add("ContentStream", JToken.FromObject("base64 ..."))
                .Add("ContentRange", JToken.FromObject("contentrange ..."))
            End With
            Dim pointer As Integer = 0

            Dim lastReported As Double = 0
            Dim response As HttpWebResponse
            While pointer < buffer.Length
                If BackgroundWorker1.CancellationPending Then
                    Return
                End If

                ' The remainder is smaller than a full packet, so this is the last chunk. It goes
                ' on whatever request is current: the POST when it is the only chunk, otherwise
                ' the PATCH set up by the previous iteration.
                If buffer.Length - pointer < packetSize Then
                    Dim LastblkBuffer(buffer.Length - pointer - 1) As Byte
                    Array.Copy(buffer, pointer, LastblkBuffer, 0, buffer.Length - pointer)
                    bodyjson("ContentStream") = JToken.FromObject(Convert.ToBase64String(LastblkBuffer))
                    ' The range end is inclusive. For the 250-byte example, the last chunk reads
                    ' "bytes 249-249/250".
                    bodyjson("ContentRange") = JToken.FromObject(String.Format("bytes {0}-{1}/{2}", pointer, pointer + LastblkBuffer.Length - 1, buffer.Length))


                    ' The Content-Range header mirrors the JSON field. Any earlier value is
                    ' removed first, because Add would otherwise append a second value.
                    If request.Headers.AllKeys.Contains("Content-Range") Then
                        request.Headers.Remove("Content-Range")
                    End If

                    request.Headers.Add("Content-Range", bodyjson("ContentRange").Value(Of String)())

                    Using requestStream As Stream = request.GetRequestStream()
                        ' The body is serialized compactly and sent as UTF-8.
                        Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(bodyjson.ToString(Newtonsoft.Json.Formatting.None, Nothing))
                        requestStream.Write(body, 0, body.Length)
                        requestStream.Close()
                    End Using


                    ' Any failed chunk aborts the whole upload: it is logged, a message is shown
                    ' and progress is reset, with no retry. RunWorkerCompleted still closes the
                    ' form afterwards.
                    Try
                        response = request.GetResponse
                    Catch ex As Exception
                        log.Error(ex.Message, ex)
                        Message.Show("A failure occurred while transmitting the EDD, please try again." & Environment.NewLine & ex.Message)
                        BackgroundWorker1.ReportProgress(0, String.Empty)
                        Return
                    End Try
                    response.Close()

                    BackgroundWorker1.ReportProgress(100, "Complete.")
                    Exit While
                End If
                ' A full chunk is copied out of the buffer at the current pointer.
                Dim blkBuffer(packetSize - 1) As Byte
                Array.Copy(buffer, pointer, blkBuffer, 0, packetSize)

                bodyjson("ContentStream") = JToken.FromObject(Convert.ToBase64String(blkBuffer))
                bodyjson("ContentRange") = JToken.FromObject(String.Format("bytes {0}-{1}/{2}", pointer, pointer + blkBuffer.Length - 1, buffer.Length))

                If request.Headers.AllKeys.Contains("Content-Range") Then
                    request.Headers.Remove("Content-Range")
                End If

                request.Headers.Add("Content-Range", bodyjson("ContentRange").Value(Of String)())

                Using requestStream As Stream = request.GetRequestStream()
                    Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(bodyjson.ToString(Newtonsoft.Json.Formatting.None, Nothing))
                    requestStream.Write(body, 0, body.Length)
                    requestStream.Close()
                End Using

                Try
                    response = request.GetResponse
                Catch ex As Exception
                    log.Error(ex.Message, ex)
                    Message.Show("A failure occurred while transmitting the EDD, please try again." & Environment.NewLine & ex.Message)
                    BackgroundWorker1.ReportProgress(0, String.Empty)
                    Return
                End Try


                ' The server must return a Location header for every non-final chunk. The next
                ' chunk is PATCHed there with the same auth and content type, and the current
                ' response is closed only after the header has been read.
                request = WebRequest.Create(response.Headers("Location"))
                response.Close()
                request.Method = "PATCH"
                request.Headers("Authorization") = authString
                request.ContentType = "application/vnd.equis+json"

                pointer += packetSize

                ' Progress is reported at most about once per 1% of bytes sent. The percentage is
                ' the Double ratio times 100, passed as the integer argument.
                If pointer / buffer.Length - lastReported >= 0.01 Then
                    BackgroundWorker1.ReportProgress(pointer / buffer.Length * 100, String.Format("Sending EDD ... {0}", bodyjson("ContentRange").Value(Of String)))
                    lastReported = pointer / buffer.Length
                End If
            End While

            ' Reached when the loop ends normally, either through Exit While after the last chunk
            ' or when pointer reaches the buffer length.
            Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", eddFileName))

        Catch ex As Exception
            log.Error(ex.Message, ex)
            ' The exception travels as UserState so ProgressChanged can show it on the UI thread.
            BackgroundWorker1.ReportProgress(0, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. An Exception state is shown as an error; otherwise the bar takes the
    ''' percentage, and the status text changes only when a string was sent.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If TypeOf e.UserState Is Exception Then
            Message.Show(CType(e.UserState, Exception))
        Else
            Dim status As String = CStr(e.UserState)
            statusStrip.Panels("progressBar").ProgressBarInfo.Value = e.ProgressPercentage
            If status IsNot Nothing Then
                statusStrip.Panels("statusText").Text = status
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the form after every finish (success, failure or early return) unless FormClosing
    ''' already started closing it, in which case the flag is reset instead.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        statusStrip.Panels("progressBar").Visible = False
        If IsCancelled Then
            IsCancelled = False
        Else
            Me.Close()
        End If
        Cursor.Current = Cursors.Default
    End Sub

#End Region


    Private Sub txtPassword_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Clearing Tag marks the password as typed, so SignSubmitEdd hashes it.
        txtPassword.Tag = Nothing
    End Sub


    ''' <summary>
    ''' A row is a comment when its first column's text starts with any indicator of the format. For
    ''' example, with indicator "#", a value of "#note" returns True.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        For Each comm As String In m_EFD.CommentIndicator
            If (row.Item(0).ToString().StartsWith(comm)) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' The four address TextChanged handlers copy edits into the EDD's facility row, so the signed
    ''' package carries them. During load, GetFacilityRow returns Nothing and nothing is written.
    ''' </summary>
    Private Sub txtFacilityAddress1_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFacilityAddress1.TextChanged

        Dim facilityRow = GetFacilityRow()

        If facilityRow IsNot Nothing Then
            facilityRow("address_1") = txtFacilityAddress1.Text
        End If
    End Sub

    Private Sub txtFacilityAddress2_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFacilityAddress2.TextChanged

        Dim facilityRow = GetFacilityRow()

        If facilityRow IsNot Nothing Then
            facilityRow("address_2") = txtFacilityAddress2.Text
        End If
    End Sub


    Private Sub txtFacilityCity_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFacilityCity.TextChanged
        Dim facilityRow = GetFacilityRow()

        If facilityRow IsNot Nothing Then
            facilityRow("city") = txtFacilityCity.Text
        End If
    End Sub

    Private Sub txtFacilityState_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFacilityState.TextChanged
        Dim facilityRow = GetFacilityRow()

        If facilityRow IsNot Nothing Then
            facilityRow("state") = txtFacilityState.Text
        End If
    End Sub


    ''' <summary>
    ''' Returns the facility row to edit: first the row whose code matches the combo, otherwise the
    ''' first row that has no code and is not a '#' comment, otherwise Nothing.
    ''' </summary>
    Private Function GetFacilityRow() As DataRow
        ' This is here to stop the mass call that comes when loading the form.
        ' A 2016 EDD comes in, facility code changes, fires 5 more events to populate the other boxes.
        If _isLoading Then
            Return Nothing
        End If
        Dim rows As DataRow()
        Dim factable = "Facility_v1"
        If isEdge Then
            factable = "Facility_ReadOnly"
        End If
        Dim t As DataTable = m_EFD.Tables(factable)


        ' Single quotes are doubled for the Select filter, so a code O'Hare becomes
        ' facility_code='O''Hare'.
        rows = t.Select(String.Format("facility_code='{0}'", cmbFacilityCode.Text.Replace("'", "''")))
        If rows.Length > 0 Then
            Return rows(0)
        End If
        rows = t.Select(String.Format("{0} not like '#%' and facility_code is null", t.Columns(0).ColumnName))
        If rows.Length > 0 Then
            Return rows(0)
        End If
        Return Nothing
    End Function


#Region " App Auth"
    ''' <summary>
    ''' Set by DoWork to the submission endpoint for the chosen site.
    ''' </summary>
    Private SubmitUrl As String
    Private _http As New Http.HttpClient()
    ''' <summary>
    ''' _msal is built per site from that site's configuration. _authResult holds the latest
    ''' sign-in; once it has an ID token, both the facility fetch and the upload send Bearer instead
    ''' of Basic.
    ''' </summary>
    Private _msal As IPublicClientApplication = Nothing
    Private _authResult As AuthenticationResult = Nothing
    ''' <summary>
    ''' Site display name mapped to base URL, filled by PopulateSiteCombo.
    ''' </summary>
    Private Sites As New Dictionary(Of String, String)

    Private Sub cmbRegion_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cmbRegion.SelectedValueChanged
        ' Changing region rebuilds the site list with only that region's sites.
        PopulateSiteCombo(cmbRegion.Text)
    End Sub

    ''' <summary>
    ''' Fetches the site's anonymous config, blocking on the result while the form is disabled. It
    ''' sets up sign-in when the config names an authority and client id, and enables or disables
    ''' the user and password boxes. It then enables Submit and loads the site's facilities, even if
    ''' the config step failed.
    ''' </summary>
    Private Sub cmbSite_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cmbSite.SelectedValueChanged


        If cmbSite.Text.Length > 0 Then

            Try

                Cursor.Current = Cursors.WaitCursor
                Me.Enabled = False

                ' call the api config and populate azure AD parameters
                Dim site As String = Sites(cmbSite.Text)

                Dim configUrl As Uri = New Uri(String.Format("{0}/api/config/anon", site))
                Dim configJson As String = _http.GetStringAsync(configUrl).Result()
                Dim configObj As JObject = JsonConvert.DeserializeObject(Of JObject)(configJson)

                If configObj.ContainsKey("azureActiveDirectory") Then
                    Dim aad As JToken = configObj("azureActiveDirectory")
                    Dim authority As String = aad("authority").Value(Of String)()
                    Dim clientId As String = aad("clientId").Value(Of String)()
                    ' Empty values throw into the Catch below, which logs the raw config and hides
                    ' the sign-in button.
                    If String.IsNullOrEmpty(authority) OrElse String.IsNullOrEmpty(clientId) Then
                        Throw New Exception(String.Format("azureActiveDirectory setting invalid [{0}]", configJson))
                    End If
                    _msal = PublicClientApplicationBuilder.Create(clientId).
                        WithAuthority(authority, True).
                        Build()
                    btnAAD.Visible = True
                Else
                    btnAAD.Visible = False
                End If

                Dim disableFormsAuth As Boolean = False
                If configObj.ContainsKey("disableFormsAuthentication") Then
                    ' When the site sets this flag True, the user and password boxes are disabled,
                    ' leaving the sign-in button as the way to authenticate.
                    disableFormsAuth = configObj("disableFormsAuthentication").Value(Of Boolean)()
                End If
                txtUser.Enabled = Not disableFormsAuth
                txtPassword.Enabled = Not disableFormsAuth

            Catch ex As Exception
                log.Error(ex.Message, ex)
                btnAAD.Visible = False
            Finally
                Cursor.Current = Cursors.Default
                Me.Enabled = True
            End Try

            btnSubmit.Enabled = True
            GetRemoteFacilities()
        Else
            btnSubmit.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' With a remote list loaded, this warns when the EDD's facility code (compared ignoring case,
    ''' positive Ids only) is not among the site's facilities, then fills the fields from the list
    ''' or clears them. Without a remote list, the fields come from the package's dt_facility table
    ''' instead.
    ''' </summary>
    Private Sub cmbFacilityCode_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cmbFacilityCode.SelectedValueChanged
        If cmbFacilityCode.Text.Length > 0 AndAlso facilityList.Count > 0 Then
            Try
                If incomingFacilityCode IsNot Nothing And facilityList IsNot Nothing And facilityList.Count > 0 Then
                    Dim found As Boolean = False
                    For Each kvp As KeyValuePair(Of String, Facility) In facilityList
                        Dim facilityObj As Facility = kvp.Value
                        If facilityObj.Id <= 0 Then
                            Continue For
                        End If
                        If incomingFacilityCode.ToLower = facilityObj.Code.ToLower Then
                            found = True
                            Exit For
                        End If
                    Next

                    If Not found Then
                        Message.Show(String.Format("Warning: The facility in your EDD - {0} - does not match any of the facilities for the site chosen.", Me.incomingFacilityCode))
                    End If
                End If

            Catch ex As Exception
                Message.Show(ex.Message)
            End Try

            ' This lookup uses the dictionary's exact-case key match, unlike the case-insensitive
            ' warning check above.
            If facilityList.ContainsKey(cmbFacilityCode.Text) Then
                Dim FacilityObj As Facility = facilityList(cmbFacilityCode.Text)
                cmbFacilityName.Text = FacilityObj.Name
                txtFacilityAddress1.Text = FacilityObj.Address1
                txtFacilityAddress2.Text = FacilityObj.Address2
                txtFacilityCity.Text = FacilityObj.City
                txtFacilityState.Text = FacilityObj.State
            Else
                ClearFacilityFields()
                cmbFacilityName.Text = String.Empty
            End If
        Else
            'Name vs Code
            If m_EFD.package.Tables.Contains("dt_facility") Then
                ' Quotes are doubled for the Select filter, and the first match supplies the name
                ' and address.
                Dim Facrows As DataRow() = m_EFD.package.Tables("dt_facility").Select(String.Format("facility_code='{0}'", cmbFacilityCode.Text.Replace("'", "''")))
                If Facrows.Length > 0 Then
                    Dim Facrow As DataRow = Facrows(0)
                    cmbFacilityName.Text = Facrow("facility_name").ToString
                    txtFacilityAddress1.Text = Facrow("address_1").ToString
                    txtFacilityAddress2.Text = Facrow("address_2").ToString
                    txtFacilityCity.Text = Facrow("city").ToString
                    txtFacilityState.Text = Facrow("state").ToString
                Else
                    ClearFacilityFields()
                    cmbFacilityName.Text = String.Empty
                End If
            Else
                ClearFacilityFields()
                cmbFacilityName.Text = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the facility by name, mirroring the code handler. When several facilities share a
    ''' name, the loop keeps the last one.
    ''' </summary>
    Private Sub cmbFacilityName_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cmbFacilityName.SelectedValueChanged
        Dim FacilityObj As Facility = Nothing
        If facilityList.Count > 0 AndAlso cmbFacilityName.Text.Length > 0 Then
            Dim facName As String = cmbFacilityName.Text
            For Each fac As Facility In facilityList.Values
                If fac.Name = facName Then
                    FacilityObj = fac
                End If
            Next

            If FacilityObj IsNot Nothing Then
                cmbFacilityCode.Text = FacilityObj.Code()
                txtFacilityAddress1.Text = FacilityObj.Address1()
                txtFacilityAddress2.Text = FacilityObj.Address2()
                txtFacilityCity.Text = FacilityObj.City()
                txtFacilityState.Text = FacilityObj.State()
            Else
                cmbFacilityCode.Text = String.Empty
                ClearFacilityFields()
            End If
        Else
            If m_EFD.package.Tables.Contains("dt_facility") Then
                Dim Facrows As DataRow() = m_EFD.package.Tables("dt_facility").Select(String.Format("facility_name='{0}'", cmbFacilityName.Text.Replace("'", "''")))
                If Facrows.Length > 0 Then
                    Dim Facrow As DataRow = Facrows(0)
                    cmbFacilityCode.Text = Facrow("facility_code").ToString
                    txtFacilityAddress1.Text = Facrow("address_1").ToString
                    txtFacilityAddress2.Text = Facrow("address_2").ToString
                    txtFacilityCity.Text = Facrow("city").ToString
                    txtFacilityState.Text = Facrow("state").ToString
                Else
                    ClearFacilityFields()
                    cmbFacilityCode.Text = String.Empty
                End If
            Else
                ClearFacilityFields()
                cmbFacilityCode.Text = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the address fields are cleared; callers clear whichever of the code or name combos they
    ''' did not just set.
    ''' </summary>
    Private Sub ClearFacilityFields()
        txtFacilityAddress1.Text = String.Empty
        txtFacilityAddress2.Text = String.Empty
        txtFacilityCity.Text = String.Empty
        txtFacilityState.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Needs a selected site and a non-empty user and password. It GETs the site's facility list
    ''' with Basic or Bearer auth, sorts it by code, and rebuilds facilityList and both dropdowns.
    ''' It then warns when the EDD's facility is absent and selects it when present. Errors are only
    ''' logged; the cursor is restored and the response and reader are closed.
    ''' </summary>
    Private Sub GetRemoteFacilities()
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        Dim sr As StreamReader = Nothing
        Dim cr As Cursor = Cursor.Current
        Try
            Cursor.Current = Cursors.WaitCursor
            UserName = txtUser.Text.Trim
            Pwd = txtPassword.Text.Trim

            If cmbSite.SelectedItem Is Nothing Then
                Return
            End If
            Dim site As String = Sites(cmbSite.SelectedItem.ToString()).ToLower()
            ' A non-zero site length converts to True here.
            If UserName.Length <> 0 AndAlso Pwd.Length <> 0 AndAlso site.Length Then
                Dim url As String = site & "/api/facilities"
                request = WebRequest.Create(url)
                Dim authString = "Basic " + Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(UserName + ":" + Pwd))
                If (_authResult IsNot Nothing AndAlso (Not String.IsNullOrEmpty(_authResult.IdToken))) Then
                    authString = String.Format("Bearer {0}", _authResult.IdToken)
                End If

                request.Headers("Authorization") = authString
                response = request.GetResponse
                sr = New StreamReader(response.GetResponseStream)
                Dim json As String = sr.ReadToEnd()
                Dim facilityArr() As Facility

                facilityArr = JsonConvert.DeserializeObject(Of Facility())(json)
                facilityArr = (From f In facilityArr Order By f.Code Select f).ToArray()

                ' An empty list means the account sees no facilities at this site.
                If facilityArr Is Nothing OrElse facilityArr.Length = 0 Then
                    Message.Show("You do not have the needed permissions for the site selected")
                    cmbFacilityCode.Items.Clear()
                    cmbFacilityName.Items.Clear()

                    ' When the EDD supplied a facility, its values stay in the boxes; only an EDD
                    ' without one has them blanked.
                    If String.IsNullOrEmpty(incomingFacilityCode) Then
                        cmbFacilityCode.Text = ""
                        cmbFacilityName.Text = ""
                        ClearFacilityFields()
                    End If

                    Return
                End If

                Dim notFound As Boolean = True

                ' initialize facility list and clear the facility dropdowns..
                facilityList = New Dictionary(Of String, Facility)
                ' The dropdowns are emptied before refilling, so a site change never keeps the
                ' previous site's choices.
                cmbFacilityCode.Items.Clear()
                cmbFacilityName.Items.Clear()
                'Name vs Code.
                'Overall - have they seleted a facility from the list of facilities per selected site?  
                'Can we come from an Edd that is not from the list - sure (including none)

                If incomingFacilityCode Is Nothing OrElse Not isEdge Then

                    ' This loop only runs when the EDD has no facility code or the host is not
                    ' EDGE. Otherwise facilityList stays empty and the combo handlers fall back to
                    ' dt_facility. Entries need a code and name, StatusFlag "A" and a positive Id.
                    ' A duplicate code makes Add throw; the Catch logs it, leaving the list partly
                    ' filled.
                    For Each fac As Facility In facilityArr
                        If fac Is Nothing OrElse fac.Code Is Nothing OrElse fac.Name Is Nothing Then
                            Continue For
                        End If
                        If fac.StatusFlag <> "A" Then
                            Continue For
                        End If
                        If fac.Id <= 0 Then
                            Continue For
                        End If
                        facilityList.Add(fac.Code(), fac)
                        cmbFacilityCode.Items.Add(fac.Code())
                        cmbFacilityName.Items.Add(fac.Name())
                    Next


                End If

                If incomingFacilityCode IsNot Nothing And facilityList IsNot Nothing And facilityList.Count > 0 Then
                    For Each kvp As KeyValuePair(Of String, Facility) In facilityList
                        Dim facilityObj As Facility = kvp.Value
                        If facilityObj.Id <= 0 Then
                            Continue For
                        End If
                        If incomingFacilityCode.ToLower = facilityObj.Code.ToLower Then
                            notFound = False
                            Exit For
                        End If
                    Next

                    If notFound Then
                        Message.Show(String.Format("Warning: The facility in your EDD - {0} - does not match any of the facilities for the site chosen.", Me.incomingFacilityCode))
                    End If
                End If

                ' The incoming code is put back into the combo only when the site's list contains
                ' it.
                If incomingFacilityCode IsNot Nothing And Not notFound Then
                    cmbFacilityCode.Text = Me.incomingFacilityCode
                End If

            End If

        Catch ex As Exception
            log.Error(ex.Message, ex)
        Finally
            Cursor.Current = cr
            If response IsNot Nothing Then
                response.Close()
            End If
            If sr IsNot Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    Private Sub txtUser_Leave(sender As Object, e As EventArgs) Handles txtUser.Leave
        ' Leaving the user or password box reloads facilities, so the list follows the current
        ' credentials.
        GetRemoteFacilities()
    End Sub

    Private Sub txtPassword_Leave(sender As Object, e As EventArgs) Handles txtPassword.Leave
        GetRemoteFacilities()
    End Sub


    ''' <summary>
    ''' Tries a silent token for a cached account first. If that account needs the user, the
    ''' interactive sign-in runs instead. On success, the account name fills the login boxes and
    ''' facilities are reloaded.
    ''' </summary>
    Private Async Sub btnAAD_Click(sender As System.Object, e As System.EventArgs) Handles btnAAD.Click
        Try
            If _msal Is Nothing Then
                Return
            End If
            Dim scopes = New String() {"email"}

            ' Cached accounts are read synchronously; only the token calls are awaited.
            Dim accounts As IEnumerable(Of IAccount) = _msal.GetAccountsAsync().ConfigureAwait(False).GetAwaiter().GetResult()
            If accounts.Count() > 0 Then
                Try
                    ' ConfigureAwait(False) lets the code after this await resume off the UI
                    ' thread, which is why the control updates below go through Invoke.
                    _authResult = Await _msal.AcquireTokenSilent(scopes, accounts.FirstOrDefault()).ExecuteAsync().ConfigureAwait(False)
                Catch ex As MsalUiRequiredException
                    ' The cached account needs the user: the interactive sign-in below asks for it.
                End Try
            End If

            If _authResult Is Nothing Then
                _authResult = Await _msal.AcquireTokenInteractive(scopes).ExecuteAsync().ConfigureAwait(False)
            End If

            If _authResult Is Nothing Then
                statusStrip.Text = "Unable to authenticate with Azure Active Directory"
            Else
                Invoke(Sub()
                           Try

                               txtUser.Text() = _authResult.Account.Username
                               ' The password box gets the account name too, so the non-empty
                               ' checks in GetRemoteFacilities and SignSubmitEdd pass while the
                               ' Bearer token does the authenticating.
                               txtPassword.Text() = _authResult.Account.Username
                               GetRemoteFacilities()
                               ' Unticked and locked so the account name is never saved as a
                               ' password.
                               chkSavePassword.Checked = False
                               chkSavePassword.Enabled = False


                           Catch ex As Exception
                               log.Error(ex.Message, ex)
                           End Try
                       End Sub)
            End If
        Catch ex As Exception
            log.Error(ex.Message, ex)
            ' Any failure clears the token, so later requests go back to Basic auth.
            _authResult = Nothing
        End Try
    End Sub

#End Region

End Class
