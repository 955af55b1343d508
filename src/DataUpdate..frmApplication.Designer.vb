Partial Class frmApplication
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmApplication))
        Me.Pages = New System.Windows.Forms.TabControl
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.cmdBackupDatabase = New System.Windows.Forms.Button
        Me.cmdCreateDatabase = New System.Windows.Forms.Button
        Me.cmdTestConnection = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.chkLogin = New System.Windows.Forms.CheckBox
        Me.grbLogin = New System.Windows.Forms.GroupBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblUser = New System.Windows.Forms.Label
        Me.txtLogin = New System.Windows.Forms.TextBox
        Me.cmbServer = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtDatabase = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.grbAdmin = New System.Windows.Forms.GroupBox
        Me.cmdExtractDatabase = New System.Windows.Forms.Button
        Me.cmdDeleteDatabase = New System.Windows.Forms.Button
        Me.tabGrabData = New System.Windows.Forms.TabPage
        Me.cmdGrabData = New System.Windows.Forms.Button
        Me.Label7 = New System.Windows.Forms.Label
        Me.cmd_grbDataBrowse = New System.Windows.Forms.Button
        Me.txt_grbDataPath = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmdGrabStruct = New System.Windows.Forms.Button
        Me.cmd_grbStructBrowse = New System.Windows.Forms.Button
        Me.txt_grbStructPath = New System.Windows.Forms.TextBox
        Me.tabMigrateData = New System.Windows.Forms.TabPage
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdMigrateData = New System.Windows.Forms.Button
        Me.cmd_migDataBrowse = New System.Windows.Forms.Button
        Me.txt_migDataPath = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmdMigrateStruct = New System.Windows.Forms.Button
        Me.cmd_migStructBrowse = New System.Windows.Forms.Button
        Me.txt_migStructPath = New System.Windows.Forms.TextBox
        Me.tabCopyData = New System.Windows.Forms.TabPage
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmdCopyData = New System.Windows.Forms.Button
        Me.cmd_cpyDataBrowse = New System.Windows.Forms.Button
        Me.txt_cpyDataPath = New System.Windows.Forms.TextBox
        Me.Pages.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.grbLogin.SuspendLayout()
        Me.grbAdmin.SuspendLayout()
        Me.tabGrabData.SuspendLayout()
        Me.tabMigrateData.SuspendLayout()
        Me.tabCopyData.SuspendLayout()
        Me.SuspendLayout()
        '
        'Pages
        '
        Me.Pages.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabGeneral, Me.tabGrabData, Me.tabMigrateData, Me.tabCopyData})
        Me.Pages.Location = New System.Drawing.Point(0, 8)
        Me.Pages.Name = "Pages"
        Me.Pages.SelectedIndex = 0
        Me.Pages.Size = New System.Drawing.Size(440, 232)
        Me.Pages.TabIndex = 0
        '
        'tabGeneral
        '
        Me.tabGeneral.BackColor = System.Drawing.Color.Peru
        Me.tabGeneral.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdBackupDatabase, Me.cmdCreateDatabase, Me.cmdTestConnection, Me.cmdCancel, Me.chkLogin, Me.grbLogin, Me.cmbServer, Me.Label2, Me.txtDatabase, Me.Label1, Me.grbAdmin})
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Size = New System.Drawing.Size(432, 206)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = "General"
        '
        'cmdBackupDatabase
        '
        Me.cmdBackupDatabase.BackColor = System.Drawing.Color.Tomato
        Me.cmdBackupDatabase.Location = New System.Drawing.Point(304, 88)
        Me.cmdBackupDatabase.Name = "cmdBackupDatabase"
        Me.cmdBackupDatabase.Size = New System.Drawing.Size(104, 24)
        Me.cmdBackupDatabase.TabIndex = 19
        Me.cmdBackupDatabase.Text = "Backup database"
        '
        'cmdCreateDatabase
        '
        Me.cmdCreateDatabase.BackColor = System.Drawing.Color.Tomato
        Me.cmdCreateDatabase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.cmdCreateDatabase.Location = New System.Drawing.Point(304, 32)
        Me.cmdCreateDatabase.Name = "cmdCreateDatabase"
        Me.cmdCreateDatabase.Size = New System.Drawing.Size(104, 24)
        Me.cmdCreateDatabase.TabIndex = 18
        Me.cmdCreateDatabase.Text = "Create database"
        '
        'cmdTestConnection
        '
        Me.cmdTestConnection.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdTestConnection.Location = New System.Drawing.Point(16, 168)
        Me.cmdTestConnection.Name = "cmdTestConnection"
        Me.cmdTestConnection.Size = New System.Drawing.Size(112, 23)
        Me.cmdTestConnection.TabIndex = 17
        Me.cmdTestConnection.Text = "Test Connection..."
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.Color.Firebrick
        Me.cmdCancel.Location = New System.Drawing.Point(328, 168)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 16
        Me.cmdCancel.Text = "Exit"
        '
        'chkLogin
        '
        Me.chkLogin.Location = New System.Drawing.Point(16, 72)
        Me.chkLogin.Name = "chkLogin"
        Me.chkLogin.Size = New System.Drawing.Size(16, 24)
        Me.chkLogin.TabIndex = 14
        '
        'grbLogin
        '
        Me.grbLogin.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPassword, Me.txtPassword, Me.lblUser, Me.txtLogin})
        Me.grbLogin.Enabled = False
        Me.grbLogin.Location = New System.Drawing.Point(32, 72)
        Me.grbLogin.Name = "grbLogin"
        Me.grbLogin.Size = New System.Drawing.Size(256, 72)
        Me.grbLogin.TabIndex = 13
        Me.grbLogin.TabStop = False
        Me.grbLogin.Text = "Login"
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(8, 40)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(64, 16)
        Me.lblPassword.TabIndex = 3
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(80, 40)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(168, 20)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.Text = ""
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(8, 16)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(40, 16)
        Me.lblUser.TabIndex = 1
        Me.lblUser.Text = "User:"
        '
        'txtLogin
        '
        Me.txtLogin.Location = New System.Drawing.Point(80, 16)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.Size = New System.Drawing.Size(168, 20)
        Me.txtLogin.TabIndex = 0
        Me.txtLogin.Text = ""
        '
        'cmbServer
        '
        Me.cmbServer.Location = New System.Drawing.Point(112, 16)
        Me.cmbServer.Name = "cmbServer"
        Me.cmbServer.Size = New System.Drawing.Size(176, 21)
        Me.cmbServer.Sorted = True
        Me.cmbServer.TabIndex = 9
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Database:"
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(112, 40)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(176, 20)
        Me.txtDatabase.TabIndex = 12
        Me.txtDatabase.Text = "Vistadata"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(104, 23)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "SQL-Server name:"
        '
        'grbAdmin
        '
        Me.grbAdmin.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdExtractDatabase, Me.cmdDeleteDatabase})
        Me.grbAdmin.Location = New System.Drawing.Point(296, 16)
        Me.grbAdmin.Name = "grbAdmin"
        Me.grbAdmin.Size = New System.Drawing.Size(120, 128)
        Me.grbAdmin.TabIndex = 20
        Me.grbAdmin.TabStop = False
        Me.grbAdmin.Text = "Administrator tools"
        '
        'cmdExtractDatabase
        '
        Me.cmdExtractDatabase.BackColor = System.Drawing.Color.Tomato
        Me.cmdExtractDatabase.Location = New System.Drawing.Point(8, 96)
        Me.cmdExtractDatabase.Name = "cmdExtractDatabase"
        Me.cmdExtractDatabase.Size = New System.Drawing.Size(104, 24)
        Me.cmdExtractDatabase.TabIndex = 21
        Me.cmdExtractDatabase.Text = "Restore database"
        '
        'cmdDeleteDatabase
        '
        Me.cmdDeleteDatabase.BackColor = System.Drawing.Color.Tomato
        Me.cmdDeleteDatabase.Location = New System.Drawing.Point(8, 40)
        Me.cmdDeleteDatabase.Name = "cmdDeleteDatabase"
        Me.cmdDeleteDatabase.Size = New System.Drawing.Size(104, 24)
        Me.cmdDeleteDatabase.TabIndex = 22
        Me.cmdDeleteDatabase.Text = "Delete database"
        Me.cmdDeleteDatabase.Visible = False
        '
        'tabGrabData
        '
        Me.tabGrabData.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tabGrabData.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdGrabData, Me.Label7, Me.cmd_grbDataBrowse, Me.txt_grbDataPath, Me.Label3, Me.cmdGrabStruct, Me.cmd_grbStructBrowse, Me.txt_grbStructPath})
        Me.tabGrabData.Location = New System.Drawing.Point(4, 22)
        Me.tabGrabData.Name = "tabGrabData"
        Me.tabGrabData.Size = New System.Drawing.Size(432, 206)
        Me.tabGrabData.TabIndex = 1
        Me.tabGrabData.Text = "Grab data"
        '
        'cmdGrabData
        '
        Me.cmdGrabData.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdGrabData.Location = New System.Drawing.Point(16, 168)
        Me.cmdGrabData.Name = "cmdGrabData"
        Me.cmdGrabData.Size = New System.Drawing.Size(120, 23)
        Me.cmdGrabData.TabIndex = 36
        Me.cmdGrabData.Text = "Grab Data"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.Label7.Location = New System.Drawing.Point(16, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 16)
        Me.Label7.TabIndex = 35
        Me.Label7.Tag = "V"
        Me.Label7.Text = "Data location:"
        '
        'cmd_grbDataBrowse
        '
        Me.cmd_grbDataBrowse.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmd_grbDataBrowse.Location = New System.Drawing.Point(344, 72)
        Me.cmd_grbDataBrowse.Name = "cmd_grbDataBrowse"
        Me.cmd_grbDataBrowse.Size = New System.Drawing.Size(24, 24)
        Me.cmd_grbDataBrowse.TabIndex = 34
        Me.cmd_grbDataBrowse.Text = "..."
        '
        'txt_grbDataPath
        '
        Me.txt_grbDataPath.Location = New System.Drawing.Point(16, 72)
        Me.txt_grbDataPath.Name = "txt_grbDataPath"
        Me.txt_grbDataPath.Size = New System.Drawing.Size(320, 20)
        Me.txt_grbDataPath.TabIndex = 33
        Me.txt_grbDataPath.Text = ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 16)
        Me.Label3.TabIndex = 23
        Me.Label3.Tag = "V"
        Me.Label3.Text = "Structure location:"
        '
        'cmdGrabStruct
        '
        Me.cmdGrabStruct.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdGrabStruct.Location = New System.Drawing.Point(16, 136)
        Me.cmdGrabStruct.Name = "cmdGrabStruct"
        Me.cmdGrabStruct.Size = New System.Drawing.Size(120, 23)
        Me.cmdGrabStruct.TabIndex = 22
        Me.cmdGrabStruct.Text = "Grab structure"
        '
        'cmd_grbStructBrowse
        '
        Me.cmd_grbStructBrowse.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmd_grbStructBrowse.Location = New System.Drawing.Point(344, 32)
        Me.cmd_grbStructBrowse.Name = "cmd_grbStructBrowse"
        Me.cmd_grbStructBrowse.Size = New System.Drawing.Size(24, 24)
        Me.cmd_grbStructBrowse.TabIndex = 18
        Me.cmd_grbStructBrowse.Text = "..."
        '
        'txt_grbStructPath
        '
        Me.txt_grbStructPath.Location = New System.Drawing.Point(16, 32)
        Me.txt_grbStructPath.Name = "txt_grbStructPath"
        Me.txt_grbStructPath.Size = New System.Drawing.Size(320, 20)
        Me.txt_grbStructPath.TabIndex = 17
        Me.txt_grbStructPath.Text = ""
        '
        'tabMigrateData
        '
        Me.tabMigrateData.BackColor = System.Drawing.Color.LightGreen
        Me.tabMigrateData.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label6, Me.cmdMigrateData, Me.cmd_migDataBrowse, Me.txt_migDataPath, Me.Label4, Me.cmdMigrateStruct, Me.cmd_migStructBrowse, Me.txt_migStructPath})
        Me.tabMigrateData.Location = New System.Drawing.Point(4, 22)
        Me.tabMigrateData.Name = "tabMigrateData"
        Me.tabMigrateData.Size = New System.Drawing.Size(432, 206)
        Me.tabMigrateData.TabIndex = 2
        Me.tabMigrateData.Text = "Update data"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 56)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(128, 16)
        Me.Label6.TabIndex = 42
        Me.Label6.Tag = "V"
        Me.Label6.Text = "Update data location:"
        '
        'cmdMigrateData
        '
        Me.cmdMigrateData.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdMigrateData.Location = New System.Drawing.Point(16, 168)
        Me.cmdMigrateData.Name = "cmdMigrateData"
        Me.cmdMigrateData.Size = New System.Drawing.Size(120, 23)
        Me.cmdMigrateData.TabIndex = 41
        Me.cmdMigrateData.Text = "Update Data"
        '
        'cmd_migDataBrowse
        '
        Me.cmd_migDataBrowse.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmd_migDataBrowse.Location = New System.Drawing.Point(344, 72)
        Me.cmd_migDataBrowse.Name = "cmd_migDataBrowse"
        Me.cmd_migDataBrowse.Size = New System.Drawing.Size(24, 24)
        Me.cmd_migDataBrowse.TabIndex = 40
        Me.cmd_migDataBrowse.Text = "..."
        '
        'txt_migDataPath
        '
        Me.txt_migDataPath.Location = New System.Drawing.Point(16, 72)
        Me.txt_migDataPath.Name = "txt_migDataPath"
        Me.txt_migDataPath.Size = New System.Drawing.Size(320, 20)
        Me.txt_migDataPath.TabIndex = 39
        Me.txt_migDataPath.Text = ""
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(128, 16)
        Me.Label4.TabIndex = 27
        Me.Label4.Tag = "V"
        Me.Label4.Text = "Structure location:"
        '
        'cmdMigrateStruct
        '
        Me.cmdMigrateStruct.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdMigrateStruct.Location = New System.Drawing.Point(16, 136)
        Me.cmdMigrateStruct.Name = "cmdMigrateStruct"
        Me.cmdMigrateStruct.Size = New System.Drawing.Size(120, 23)
        Me.cmdMigrateStruct.TabIndex = 26
        Me.cmdMigrateStruct.Text = "Update structure"
        '
        'cmd_migStructBrowse
        '
        Me.cmd_migStructBrowse.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmd_migStructBrowse.Location = New System.Drawing.Point(344, 32)
        Me.cmd_migStructBrowse.Name = "cmd_migStructBrowse"
        Me.cmd_migStructBrowse.Size = New System.Drawing.Size(24, 24)
        Me.cmd_migStructBrowse.TabIndex = 25
        Me.cmd_migStructBrowse.Text = "..."
        '
        'txt_migStructPath
        '
        Me.txt_migStructPath.Location = New System.Drawing.Point(16, 32)
        Me.txt_migStructPath.Name = "txt_migStructPath"
        Me.txt_migStructPath.Size = New System.Drawing.Size(320, 20)
        Me.txt_migStructPath.TabIndex = 24
        Me.txt_migStructPath.Text = ""
        '
        'tabCopyData
        '
        Me.tabCopyData.BackColor = System.Drawing.Color.Coral
        Me.tabCopyData.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label5, Me.cmdCopyData, Me.cmd_cpyDataBrowse, Me.txt_cpyDataPath})
        Me.tabCopyData.Location = New System.Drawing.Point(4, 22)
        Me.tabCopyData.Name = "tabCopyData"
        Me.tabCopyData.Size = New System.Drawing.Size(432, 206)
        Me.tabCopyData.TabIndex = 3
        Me.tabCopyData.Text = "Copy access data"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(144, 16)
        Me.Label5.TabIndex = 28
        Me.Label5.Tag = "V"
        Me.Label5.Text = "Vista access data location:"
        '
        'cmdCopyData
        '
        Me.cmdCopyData.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmdCopyData.Location = New System.Drawing.Point(16, 168)
        Me.cmdCopyData.Name = "cmdCopyData"
        Me.cmdCopyData.Size = New System.Drawing.Size(168, 23)
        Me.cmdCopyData.TabIndex = 27
        Me.cmdCopyData.Text = "Copy  data from access"
        '
        'cmd_cpyDataBrowse
        '
        Me.cmd_cpyDataBrowse.BackColor = System.Drawing.Color.LightSteelBlue
        Me.cmd_cpyDataBrowse.Location = New System.Drawing.Point(344, 32)
        Me.cmd_cpyDataBrowse.Name = "cmd_cpyDataBrowse"
        Me.cmd_cpyDataBrowse.Size = New System.Drawing.Size(24, 24)
        Me.cmd_cpyDataBrowse.TabIndex = 18
        Me.cmd_cpyDataBrowse.Text = "..."
        '
        'txt_cpyDataPath
        '
        Me.txt_cpyDataPath.Location = New System.Drawing.Point(16, 32)
        Me.txt_cpyDataPath.Name = "txt_cpyDataPath"
        Me.txt_cpyDataPath.Size = New System.Drawing.Size(320, 20)
        Me.txt_cpyDataPath.TabIndex = 17
        Me.txt_cpyDataPath.Text = ""
        '
        'frmApplication
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(426, 239)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Pages})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmApplication"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update database structure"
        Me.Pages.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.grbLogin.ResumeLayout(False)
        Me.grbAdmin.ResumeLayout(False)
        Me.tabGrabData.ResumeLayout(False)
        Me.tabMigrateData.ResumeLayout(False)
        Me.tabCopyData.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Pages As System.Windows.Forms.TabControl
    Friend WithEvents cmdDeleteDatabase As System.Windows.Forms.Button
    Friend WithEvents cmdExtractDatabase As System.Windows.Forms.Button
    Friend WithEvents grbAdmin As System.Windows.Forms.GroupBox
    Friend WithEvents cmdBackupDatabase As System.Windows.Forms.Button
    Friend WithEvents txt_migStructPath As System.Windows.Forms.TextBox
    Friend WithEvents txt_grbStructPath As System.Windows.Forms.TextBox
    Friend WithEvents cmd_grbStructBrowse As System.Windows.Forms.Button
    Friend WithEvents cmdGrabStruct As System.Windows.Forms.Button
    Friend WithEvents cmd_migStructBrowse As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmd_cpyDataBrowse As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txt_cpyDataPath As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdMigrateStruct As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents tabGrabData As System.Windows.Forms.TabPage
    Friend WithEvents cmdTestConnection As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdGrabData As System.Windows.Forms.Button
    Friend WithEvents txt_grbDataPath As System.Windows.Forms.TextBox
    Friend WithEvents tabMigrateData As System.Windows.Forms.TabPage
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbServer As System.Windows.Forms.ComboBox
    Friend WithEvents txtLogin As System.Windows.Forms.TextBox
    Friend WithEvents cmdCopyData As System.Windows.Forms.Button
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents cmd_migDataBrowse As System.Windows.Forms.Button
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents grbLogin As System.Windows.Forms.GroupBox
    Friend WithEvents chkLogin As System.Windows.Forms.CheckBox
    Friend WithEvents tabCopyData As System.Windows.Forms.TabPage
    Friend WithEvents txt_migDataPath As System.Windows.Forms.TextBox
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents cmd_grbDataBrowse As System.Windows.Forms.Button
    Friend WithEvents cmdMigrateData As System.Windows.Forms.Button
    Friend WithEvents cmdCreateDatabase As System.Windows.Forms.Button

End Class
