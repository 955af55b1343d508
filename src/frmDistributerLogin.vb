' Login dialog fed by SetDistData with a semicolon-separated list of alternating distributor names
' and passwords. The names fill the combo box, and the passwords go into a Collection keyed by
' name. The OK handler checks the typed pair against that Collection. On a match it records the
' name and closes with DialogResult.OK, after which callers read the name through GetDistributer.
Option Strict Off
Option Explicit On
Public Class frmDistributerLogin
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		
	End Sub

	Private m_stDistData As Object
	Private m_colDistPasswords As New Collection
	Private m_stDistributer As String
	
	Public Sub SetDistData(ByVal stData As String)
		Dim stCurData() As String
		Dim lngItems As Integer
		Dim lngCurItem As Integer
		
		m_stDistData = stData
		stCurData = stData.Split(";")
		If Not IsArray(stCurData) Then Exit Sub
		lngItems = UBound(stCurData)
		' Steps by two so each name is paired with the item after it as its password; "A;p1;B;p2"
		' gives UBound 3 and passes at 0 and 2, adding keys A and B.
		For lngCurItem = LBound(stCurData) To lngItems Step 2
			m_colDistPasswords.Add(stCurData(lngCurItem + 1), stCurData(lngCurItem))
			cmbDistributers.Items.Add(stCurData(lngCurItem))
		Next
		
	End Sub
	
	Public Function GetDistributer() As String
		GetDistributer = m_stDistributer
	End Function
	Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
		Dim stDist As String
		Dim stPassword As String
		Dim stcurPassword As String

		stDist = cmbDistributers.Text()
		stPassword = txtSerialNum.Text()
		If stDist.Trim = "" Then
			MessageBox.Show("Distributer cannot be blank.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		ElseIf stPassword.Trim = "" Then
			MessageBox.Show("Password cannot be blank.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		Else
			' A missing key sets Err.Number instead of throwing, which leads to the "not in list"
			' message.
			On Error Resume Next
			stcurPassword = CStr(m_colDistPasswords(stDist))
			If Err.Number = 0 Then
				If stcurPassword = txtSerialNum.Text Then
					m_stDistributer = stDist
					Me.DialogResult = System.Windows.Forms.DialogResult.OK
				Else
					MessageBox.Show("The password for this distributer is wrong!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If
			Else
				MessageBox.Show("The distributer is not in list!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
		End If
	End Sub
End Class
