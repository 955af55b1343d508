' Progress dialog for long work: Load sets a 0–500 range and the wait cursor, and each StepNext
' advances one step, logs optional text and calls DoEvents so the form repaints.
Option Strict Off
Option Explicit On
Public Class frmProgress
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		
	End Sub

	Public Sub SetStatus(ByVal stStatus As String)
		lblStatus.Text = stStatus
	End Sub
	
	Public Sub StepNext(Optional ByVal Info As String = "")
		' Wraps to 0 instead of exceeding Maximum, so the bar cycles rather than showing overall
		' completion.
		If acxProgress.Value = acxProgress.Maximum Then acxProgress.Value = 0
		acxProgress.Value = acxProgress.Value + 1
		If Info <> "" Then
			txtInfo.Text = txtInfo.Text & Info & vbNewLine
		End If
		System.Windows.Forms.Application.DoEvents()
	End Sub
	
	
	Private Sub frmProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		acxProgress.Minimum = 0
		acxProgress.Maximum = 500
		acxProgress.Value = 0
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
	End Sub
End Class
