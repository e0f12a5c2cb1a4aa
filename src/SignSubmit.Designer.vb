Imports System.ComponentModel
Imports System.ComponentModel.Design

Partial Class SignSubmit
    Inherits System.Windows.Forms.Form

    Friend WithEvents statusStrip As Global.Infragistics.Win.UltraWinStatusBar.UltraStatusBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtFacilityCity As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtFacilityAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtFacilityAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtFacilityState As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtSdg As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtJsn As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRev As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents rbtnCommitField As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnCommitLab As System.Windows.Forms.RadioButton
    Friend WithEvents cmbFacilityCode As System.Windows.Forms.ComboBox
    Friend WithEvents cmbSite As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFacilityName As System.Windows.Forms.ComboBox
    Friend WithEvents rbtnCommitVal As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnCommitApp As System.Windows.Forms.RadioButton
    Friend WithEvents lblRegion As Label
    Friend WithEvents cmbRegion As System.Windows.Forms.ComboBox
    Friend WithEvents btnAAD As System.Windows.Forms.Button
    Friend WithEvents lblCulture As Label
    Friend WithEvents cboCulture As ComboBox

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim UltraStatusPanel1 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel2 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SignSubmit))
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.chkSavePassword = New System.Windows.Forms.CheckBox()
        Me.btnSubmit = New System.Windows.Forms.Button()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblFacilityCode = New System.Windows.Forms.Label()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbFacilityCode = New System.Windows.Forms.ComboBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.txtFacilityAddress2 = New System.Windows.Forms.TextBox()
        Me.txtFacilityAddress1 = New System.Windows.Forms.TextBox()
        Me.txtFacilityCity = New System.Windows.Forms.TextBox()
        Me.txtFacilityState = New System.Windows.Forms.TextBox()
        Me.txtSdg = New System.Windows.Forms.TextBox()
        Me.txtJsn = New System.Windows.Forms.TextBox()
        Me.txtRev = New System.Windows.Forms.TextBox()
        Me.rbtnCommitField = New System.Windows.Forms.RadioButton()
        Me.rbtnCommitLab = New System.Windows.Forms.RadioButton()
        Me.cmbFacilityName = New System.Windows.Forms.ComboBox()
        Me.rbtnCommitVal = New System.Windows.Forms.RadioButton()
        Me.rbtnCommitApp = New System.Windows.Forms.RadioButton()
        Me.cboCulture = New System.Windows.Forms.ComboBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.statusStrip = New Infragistics.Win.UltraWinStatusBar.UltraStatusBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbSite = New System.Windows.Forms.ComboBox()
        Me.lblRegion = New System.Windows.Forms.Label()
        Me.cmbRegion = New System.Windows.Forms.ComboBox()
        Me.btnAAD = New System.Windows.Forms.Button()
        Me.lblCulture = New System.Windows.Forms.Label()
        CType(Me.statusStrip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.ForeColor = System.Drawing.Color.Red
        Me.lblUsername.Location = New System.Drawing.Point(44, 11)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(63, 13)
        Me.lblUsername.TabIndex = 0
        Me.lblUsername.Text = "User Name:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(113, 35)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(151, 21)
        Me.txtPassword.TabIndex = 2
        Me.toolTip.SetToolTip(Me.txtPassword, "Enter the password for the data submitter")
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.ForeColor = System.Drawing.Color.Red
        Me.lblPassword.Location = New System.Drawing.Point(50, 38)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblPassword.TabIndex = 0
        Me.lblPassword.Text = "Password:"
        '
        'chkSavePassword
        '
        Me.chkSavePassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSavePassword.Location = New System.Drawing.Point(12, 444)
        Me.chkSavePassword.Name = "chkSavePassword"
        Me.chkSavePassword.Size = New System.Drawing.Size(104, 23)
        Me.chkSavePassword.TabIndex = 25
        Me.chkSavePassword.Text = "Save Password"
        '
        'btnSubmit
        '
        Me.btnSubmit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSubmit.Enabled = False
        Me.btnSubmit.Location = New System.Drawing.Point(468, 443)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(75, 22)
        Me.btnSubmit.TabIndex = 27
        Me.btnSubmit.Text = "Submit"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(113, 8)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(151, 21)
        Me.txtUser.TabIndex = 1
        Me.toolTip.SetToolTip(Me.txtUser, "Enter the username for the data submitter account")
        '
        'lblFacilityCode
        '
        Me.lblFacilityCode.AutoSize = True
        Me.lblFacilityCode.ForeColor = System.Drawing.Color.Red
        Me.lblFacilityCode.Location = New System.Drawing.Point(23, 23)
        Me.lblFacilityCode.Name = "lblFacilityCode"
        Me.lblFacilityCode.Size = New System.Drawing.Size(72, 13)
        Me.lblFacilityCode.TabIndex = 0
        Me.lblFacilityCode.Text = "Facility Code:"
        '
        'cmbFacilityCode
        '
        Me.cmbFacilityCode.FormattingEnabled = True
        Me.cmbFacilityCode.Location = New System.Drawing.Point(101, 20)
        Me.cmbFacilityCode.Name = "cmbFacilityCode"
        Me.cmbFacilityCode.Size = New System.Drawing.Size(151, 21)
        Me.cmbFacilityCode.TabIndex = 10
        Me.toolTip.SetToolTip(Me.cmbFacilityCode, "Enter the facility code that the data belongs to.")
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(387, 443)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 22)
        Me.btnSave.TabIndex = 26
        Me.btnSave.Text = "Save"
        Me.toolTip.SetToolTip(Me.btnSave, "Click to save EDD as a file.")
        '
        'txtFacilityAddress2
        '
        Me.txtFacilityAddress2.Location = New System.Drawing.Point(101, 101)
        Me.txtFacilityAddress2.Name = "txtFacilityAddress2"
        Me.txtFacilityAddress2.Size = New System.Drawing.Size(151, 21)
        Me.txtFacilityAddress2.TabIndex = 13
        Me.toolTip.SetToolTip(Me.txtFacilityAddress2, "Enter the facility address2 that the data belongs to.")
        '
        'txtFacilityAddress1
        '
        Me.txtFacilityAddress1.Location = New System.Drawing.Point(101, 74)
        Me.txtFacilityAddress1.Name = "txtFacilityAddress1"
        Me.txtFacilityAddress1.Size = New System.Drawing.Size(151, 21)
        Me.txtFacilityAddress1.TabIndex = 12
        Me.toolTip.SetToolTip(Me.txtFacilityAddress1, "Enter the facility address1that the data belongs to.")
        '
        'txtFacilityCity
        '
        Me.txtFacilityCity.Location = New System.Drawing.Point(350, 20)
        Me.txtFacilityCity.Name = "txtFacilityCity"
        Me.txtFacilityCity.Size = New System.Drawing.Size(151, 21)
        Me.txtFacilityCity.TabIndex = 14
        Me.toolTip.SetToolTip(Me.txtFacilityCity, "Enter the facility city that the data belongs to.")
        '
        'txtFacilityState
        '
        Me.txtFacilityState.Location = New System.Drawing.Point(350, 74)
        Me.txtFacilityState.Name = "txtFacilityState"
        Me.txtFacilityState.Size = New System.Drawing.Size(151, 21)
        Me.txtFacilityState.TabIndex = 16
        Me.toolTip.SetToolTip(Me.txtFacilityState, "Enter the facility state that the data belongs to.")
        '
        'txtSdg
        '
        Me.txtSdg.Location = New System.Drawing.Point(362, 12)
        Me.txtSdg.Name = "txtSdg"
        Me.txtSdg.Size = New System.Drawing.Size(151, 21)
        Me.txtSdg.TabIndex = 4
        Me.toolTip.SetToolTip(Me.txtSdg, "Enter the sample delivery group.")
        '
        'txtJsn
        '
        Me.txtJsn.Location = New System.Drawing.Point(362, 39)
        Me.txtJsn.Name = "txtJsn"
        Me.txtJsn.Size = New System.Drawing.Size(151, 21)
        Me.txtJsn.TabIndex = 5
        Me.toolTip.SetToolTip(Me.txtJsn, "Enter the job series number.")
        '
        'txtRev
        '
        Me.txtRev.Location = New System.Drawing.Point(362, 66)
        Me.txtRev.Name = "txtRev"
        Me.txtRev.Size = New System.Drawing.Size(151, 21)
        Me.txtRev.TabIndex = 6
        Me.toolTip.SetToolTip(Me.txtRev, "Enter the revision identifier.")
        '
        'rbtnCommitField
        '
        Me.rbtnCommitField.AutoSize = True
        Me.rbtnCommitField.Location = New System.Drawing.Point(65, 356)
        Me.rbtnCommitField.Name = "rbtnCommitField"
        Me.rbtnCommitField.Size = New System.Drawing.Size(136, 17)
        Me.rbtnCommitField.TabIndex = 19
        Me.rbtnCommitField.TabStop = True
        Me.rbtnCommitField.Text = "Consultant (Field Data)"
        Me.toolTip.SetToolTip(Me.rbtnCommitField, "Select the type of data being submitted.")
        Me.rbtnCommitField.UseVisualStyleBackColor = True
        '
        'rbtnCommitLab
        '
        Me.rbtnCommitLab.AutoSize = True
        Me.rbtnCommitLab.Location = New System.Drawing.Point(224, 356)
        Me.rbtnCommitLab.Name = "rbtnCommitLab"
        Me.rbtnCommitLab.Size = New System.Drawing.Size(132, 17)
        Me.rbtnCommitLab.TabIndex = 20
        Me.rbtnCommitLab.TabStop = True
        Me.rbtnCommitLab.Text = "Laboratory (Lab Data)"
        Me.toolTip.SetToolTip(Me.rbtnCommitLab, "Select the type of data being submitted.")
        Me.rbtnCommitLab.UseVisualStyleBackColor = True
        '
        'cmbFacilityName
        '
        Me.cmbFacilityName.FormattingEnabled = True
        Me.cmbFacilityName.Location = New System.Drawing.Point(101, 47)
        Me.cmbFacilityName.Name = "cmbFacilityName"
        Me.cmbFacilityName.Size = New System.Drawing.Size(151, 21)
        Me.cmbFacilityName.TabIndex = 11
        Me.toolTip.SetToolTip(Me.cmbFacilityName, "Enter the facility name that the data belongs to.")
        '
        'rbtnCommitVal
        '
        Me.rbtnCommitVal.AutoSize = True
        Me.rbtnCommitVal.Location = New System.Drawing.Point(381, 356)
        Me.rbtnCommitVal.Name = "rbtnCommitVal"
        Me.rbtnCommitVal.Size = New System.Drawing.Size(71, 17)
        Me.rbtnCommitVal.TabIndex = 21
        Me.rbtnCommitVal.TabStop = True
        Me.rbtnCommitVal.Text = "Validation"
        Me.toolTip.SetToolTip(Me.rbtnCommitVal, "Select the type of data being submitted.")
        Me.rbtnCommitVal.UseVisualStyleBackColor = True
        '
        'rbtnCommitApp
        '
        Me.rbtnCommitApp.AutoSize = True
        Me.rbtnCommitApp.Location = New System.Drawing.Point(460, 356)
        Me.rbtnCommitApp.Name = "rbtnCommitApp"
        Me.rbtnCommitApp.Size = New System.Drawing.Size(68, 17)
        Me.rbtnCommitApp.TabIndex = 21
        Me.rbtnCommitApp.TabStop = True
        Me.rbtnCommitApp.Text = "Approval"
        Me.toolTip.SetToolTip(Me.rbtnCommitApp, "Select the type of data being submitted.")
        Me.rbtnCommitApp.UseVisualStyleBackColor = True
        '
        'cboCulture
        '
        Me.cboCulture.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboCulture.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.cboCulture.FormattingEnabled = True
        Me.cboCulture.Location = New System.Drawing.Point(113, 391)
        Me.cboCulture.Name = "cboCulture"
        Me.cboCulture.Size = New System.Drawing.Size(227, 21)
        Me.cboCulture.TabIndex = 103
        Me.toolTip.SetToolTip(Me.cboCulture, "Select the language/culture for this EDD")
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'statusStrip
        '
        Me.statusStrip.Location = New System.Drawing.Point(0, 480)
        Me.statusStrip.Name = "statusStrip"
        UltraStatusPanel1.Key = "statusText"
        UltraStatusPanel1.Width = 200
        UltraStatusPanel2.Key = "progressBar"
        UltraStatusPanel2.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.ProgressBar
        UltraStatusPanel2.Visible = False
        Me.statusStrip.Panels.AddRange(New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel() {UltraStatusPanel1, UltraStatusPanel2})
        Me.statusStrip.Size = New System.Drawing.Size(555, 23)
        Me.statusStrip.TabIndex = 100
        Me.statusStrip.Text = "UltraStatusBar1"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(45, 157)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Submit Site:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbFacilityName)
        Me.GroupBox1.Controls.Add(Me.cmbFacilityCode)
        Me.GroupBox1.Controls.Add(Me.txtFacilityState)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtFacilityCity)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtFacilityAddress1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtFacilityAddress2)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.lblFacilityCode)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 189)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(531, 141)
        Me.GroupBox1.TabIndex = 18
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Facility Information"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Red
        Me.Label7.Location = New System.Drawing.Point(307, 77)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(37, 13)
        Me.Label7.TabIndex = 26
        Me.Label7.Text = "State:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(314, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(30, 13)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "City:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(36, 104)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(59, 13)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Address 2:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(36, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 13)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "Address 1:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Red
        Me.Label2.Location = New System.Drawing.Point(23, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "Facility Name:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.Red
        Me.Label8.Location = New System.Drawing.Point(325, 15)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(31, 13)
        Me.Label8.TabIndex = 28
        Me.Label8.Text = "SDG:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(327, 42)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(29, 13)
        Me.Label9.TabIndex = 30
        Me.Label9.Text = "JSN:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(326, 69)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(30, 13)
        Me.Label10.TabIndex = 32
        Me.Label10.Text = "REV:"
        '
        'cmbSite
        '
        Me.cmbSite.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSite.FormattingEnabled = True
        Me.cmbSite.Location = New System.Drawing.Point(113, 154)
        Me.cmbSite.Name = "cmbSite"
        Me.cmbSite.Size = New System.Drawing.Size(400, 21)
        Me.cmbSite.TabIndex = 7
        '
        'lblRegion
        '
        Me.lblRegion.AutoSize = True
        Me.lblRegion.Location = New System.Drawing.Point(62, 130)
        Me.lblRegion.Name = "lblRegion"
        Me.lblRegion.Size = New System.Drawing.Size(44, 13)
        Me.lblRegion.TabIndex = 34
        Me.lblRegion.Text = "Region:"
        '
        'cmbRegion
        '
        Me.cmbRegion.FormattingEnabled = True
        Me.cmbRegion.Items.AddRange(New Object() {"Australia", "North America", "Europe/Middle East/Africa"})
        Me.cmbRegion.Location = New System.Drawing.Point(113, 127)
        Me.cmbRegion.Name = "cmbRegion"
        Me.cmbRegion.Size = New System.Drawing.Size(400, 21)
        Me.cmbRegion.TabIndex = 35
        '
        'btnAAD
        '
        Me.btnAAD.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAAD.Image = CType(resources.GetObject("btnAAD.Image"), System.Drawing.Image)
        Me.btnAAD.Location = New System.Drawing.Point(52, 65)
        Me.btnAAD.Name = "btnAAD"
        Me.btnAAD.Size = New System.Drawing.Size(215, 41)
        Me.btnAAD.TabIndex = 101
        Me.btnAAD.UseVisualStyleBackColor = True
        '
        'lblCulture
        '
        Me.lblCulture.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCulture.AutoSize = True
        Me.lblCulture.Location = New System.Drawing.Point(60, 395)
        Me.lblCulture.Name = "lblCulture"
        Me.lblCulture.Size = New System.Drawing.Size(46, 13)
        Me.lblCulture.TabIndex = 102
        Me.lblCulture.Text = "Culture:"
        '
        'SignSubmit
        '
        Me.AcceptButton = Me.btnSubmit
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(555, 503)
        Me.Controls.Add(Me.cboCulture)
        Me.Controls.Add(Me.lblCulture)
        Me.Controls.Add(Me.btnAAD)
        Me.Controls.Add(Me.cmbRegion)
        Me.Controls.Add(Me.lblRegion)
        Me.Controls.Add(Me.rbtnCommitVal)
        Me.Controls.Add(Me.rbtnCommitApp)
        Me.Controls.Add(Me.rbtnCommitLab)
        Me.Controls.Add(Me.rbtnCommitField)
        Me.Controls.Add(Me.txtRev)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtJsn)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtSdg)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.cmbSite)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.chkSavePassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignSubmit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sign and Submit"
        CType(Me.statusStrip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblFacilityCode As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
End Class
