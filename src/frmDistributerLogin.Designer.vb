Partial Class frmDistributerLogin
    Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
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
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents btnOk As System.Windows.Forms.Button
	Friend WithEvents lblDistributer As System.Windows.Forms.Label
	Friend WithEvents txtSerialNum As System.Windows.Forms.TextBox
	Friend WithEvents cmbDistributers As System.Windows.Forms.ComboBox
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.btnOk = New System.Windows.Forms.Button
		Me.cmbDistributers = New System.Windows.Forms.ComboBox
		Me.btnCancel = New System.Windows.Forms.Button
		Me.lblDistributer = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.txtSerialNum = New System.Windows.Forms.TextBox
		Me.SuspendLayout()
		'
		'btnOk
		'
		Me.btnOk.Location = New System.Drawing.Point(144, 72)
		Me.btnOk.Name = "btnOk"
		Me.btnOk.Size = New System.Drawing.Size(96, 24)
		Me.btnOk.TabIndex = 1
		Me.btnOk.Text = "&Ok"
		'
		'cmbDistributers
		'
		Me.cmbDistributers.AllowDrop = True
		Me.cmbDistributers.Location = New System.Drawing.Point(88, 8)
		Me.cmbDistributers.Name = "cmbDistributers"
		Me.cmbDistributers.Size = New System.Drawing.Size(248, 21)
		Me.cmbDistributers.Sorted = True
		Me.cmbDistributers.TabIndex = 2
		'
		'btnCancel
		'
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(248, 72)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(88, 24)
		Me.btnCancel.TabIndex = 3
		Me.btnCancel.Text = "Cancel"
		'
		'lblDistributer
		'
		Me.lblDistributer.Location = New System.Drawing.Point(8, 16)
		Me.lblDistributer.Name = "lblDistributer"
		Me.lblDistributer.Size = New System.Drawing.Size(88, 16)
		Me.lblDistributer.TabIndex = 4
		Me.lblDistributer.Text = "Distributer:"
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(8, 40)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(104, 16)
		Me.Label1.TabIndex = 5
		Me.Label1.Text = "Serial number:"
		'
		'txtSerialNum
		'
		Me.txtSerialNum.Location = New System.Drawing.Point(88, 40)
		Me.txtSerialNum.Name = "txtSerialNum"
		Me.txtSerialNum.Size = New System.Drawing.Size(248, 20)
		Me.txtSerialNum.TabIndex = 6
		Me.txtSerialNum.Text = ""
		'
		'frmDistributerLogin
		'
		Me.AcceptButton = Me.btnOk
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.Color.SandyBrown
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(338, 98)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtSerialNum, Me.Label1, Me.cmbDistributers, Me.lblDistributer, Me.btnCancel, Me.btnOk})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmDistributerLogin"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Chose distributer"
		Me.ResumeLayout(False)

	End Sub

End Class
