' Windows Forms front end for SQL Server maintenance: the user picks a server, a database and an
' optional SQL login, and each button copies those values into a worker object (clsStructureGrab,
' clsMigration, clsUpdateData) and calls one of its methods, or calls the utl helpers to create,
' back up or restore the database. Most actions first call TestConnection, which builds a
' connection string with utlConnectLine from the same four fields, then opens and closes an ADO
' connection. ChekValid then confirms that the chosen file or folder exists. Path boxes start at
' the application folder on load and are changed through folder and file dialogs. Option Strict
' Off permits the late-bound calls on the Object variable in the data transfer handler.
Option Strict Off
Option Explicit On 

Public Class frmApplication
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Member variables"
    ''' <summary>
    ''' Stays False until frmApplication_Load has finished, so tab changes made during loading
    ''' (SetAppMode sets SelectedIndex) do not trigger a connection test.
    ''' </summary>
    Private m_fLoaded As Boolean = False
#End Region

#Region " Main entry point. "


    <STAThread()> Public Shared Sub Main()
        Application.Run(New frmApplication())
    End Sub
#End Region

    Private Sub Pages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Pages.SelectedIndexChanged
        ' Page 0 needs no connection. Because Or evaluates both operands, Pages is read even when
        ' not loaded, which is harmless here.
        If Not m_fLoaded Or Pages.SelectedIndex = 0 Then Exit Sub
        Cursor = Cursors.WaitCursor
        ' Lets the wait cursor repaint before the connection attempt blocks the UI thread.
        Application.DoEvents()
        ' Sends the user back to page 0 on failure. That assignment raises this event again, but
        ' it exits at once because the index is 0.
        If Not TestConnection(True) Then Pages.SelectedIndex = 0
        Cursor = Cursors.Default
    End Sub


    Private Sub chkLogin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLogin.CheckedChanged
        grbLogin.Enabled = chkLogin.Checked
    End Sub


    ''' <summary>
    ''' Fills the server combo with the SQL Servers that SQL-DMO finds on the network. Any error
    ''' jumps to cleanup, so the list may be partial or empty, and the user can still type a server
    ''' name.
    ''' </summary>
    Private Sub PopulateServers()
        Dim myApp As SQLDMO.Application
        Dim myServers As SQLDMO.NameList
        Dim i As Integer

        myApp = New SQLDMO.ApplicationClass

        On Error GoTo tError
        myServers = myApp.ListAvailableSQLServers

        With myServers
            ' The SQL-DMO NameList is 1-based, so the loop runs from 1 to Count inclusive.
            For i = 1 To .Count
                cmbServer.Items.Add(myServers.Item(i))
            Next i
        End With
tUnLoad:
        myApp = Nothing
        Exit Sub
tError:
        Resume tUnLoad
    End Sub


    Private Sub cmdGrab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGrabStruct.Click
        If Not TestConnection(True) Then Exit Sub
        ' True makes ChekValid look for a directory, because the structure is written into a
        ' folder, not a file.
        If Not ChekValid(txt_grbStructPath.Text, "Couldn't find location", True) Then Exit Sub
        Dim ExtData As New clsStructureGrab
        With ExtData
            .Server = cmbServer.Text
            .Database = txtDatabase.Text
            .StructLocation = txt_grbStructPath.Text
            If chkLogin.Checked Then
                .User = txtLogin.Text
                .Password = txtPassword.Text
            End If
            .GrabStructure()
        End With
    End Sub

    ''' <summary>
    ''' Success is judged only by Err.Number after Open. On Error Resume Next also covers Close, so
    ''' calling Close on a connection that never opened raises nothing here. Callers pass True to
    ''' get the failure message box.
    ''' </summary>
    Private Function TestConnection(ByVal ShowMessage As Boolean) As Boolean
        Dim objSQL As ADODB.Connection
        Dim stConnectionString As String

        ' The last argument tells utlConnectLine whether to use the login and password fields. The
        ' fields are passed even when the box is unchecked.
        stConnectionString = utlConnectLine(cmbServer.Text, txtDatabase.Text, txtLogin.Text, txtPassword.Text, chkLogin.Checked)
        objSQL = New ADODB.Connection
        On Error Resume Next
        objSQL.Open(stConnectionString)
        TestConnection = Err.Number = 0
        objSQL.Close()
        If Not TestConnection And ShowMessage Then
            MsgBox("Couldn't connect", vbOKOnly + vbCritical)
        End If
    End Function

    Private Sub cmdTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestConnection.Click
        If TestConnection(True) Then
            MsgBox("Connected successfully", vbInformation + vbOKOnly)
        End If
    End Sub


    ''' <summary>
    ''' Checks run in order: connection, then the structure file. Only then is clsMigration
    ''' configured and MigrateToSQL called.
    ''' </summary>
    Private Sub cmdMigrateStruct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMigrateStruct.Click
        If Not TestConnection(True) Then Exit Sub
        If Not ChekValid(txt_migStructPath.Text, "Couldn't find update structure file") Then Exit Sub
        Dim objUpDate As New clsMigration
        With objUpDate
            .Server = cmbServer.Text
            .Database = txtDatabase.Text
            .DataStructPath = txt_migStructPath.Text
            If chkLogin.Checked Then
                .User = txtLogin.Text
                .Password = txtPassword.Text
            End If
            Cursor = Cursors.WaitCursor
            If .MigrateToSQL() Then
                ' A successful migration disables the button, so the structure cannot be migrated
                ' twice in the same session.
                cmdMigrateStruct.Enabled = False
            End If
            Cursor = Cursors.Default
        End With
    End Sub

    Private Sub txt_grbStructPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txt_grbStructPath.TextChanged
        ' Update structure reads the DataStruct.dat that Grab structure writes into this folder.
        txt_migStructPath.Text = txt_grbStructPath.Text + "\DataStruct.dat"
    End Sub

    Private Sub cmdTransferData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCopyData.Click
        ' Declared as Object, so the property and method calls below are late-bound and resolve at
        ' run time.
        Dim objMig As Object

        If Not TestConnection(True) Then Exit Sub
        ' The confirmation comes before the file check. vbDefaultButton2 makes No the default, so
        ' pressing Enter cancels.
        If MsgBox("Warning!" & vbCrLf & "Old data will be lost!" & vbCrLf & "Would you wish to continue?", vbExclamation + vbYesNo + vbDefaultButton2) = vbNo Then Exit Sub
        If Not ChekValid(txt_cpyDataPath.Text, "Couldn't find data file") Then Exit Sub
        objMig = New clsMigration
        With objMig
            .Server = cmbServer.Text
            .Database = txtDatabase.Text
            If chkLogin.Checked Then
                .User = txtLogin.Text
                .Password = txtPassword.Text
            End If
            .VistaDataPath = txt_cpyDataPath.Text
            .TransferData()
        End With
    End Sub

    Private Sub cmd_grbStructBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_grbStructBrowse.Click
        Dim stNewLocation As String

        stNewLocation = GetFolder(txt_grbStructPath.Text)
        If stNewLocation <> "" Then
            txt_grbStructPath.Text = stNewLocation
        End If
    End Sub
    ''' <summary>
    ''' Returns the selected file name, or an empty string when the dialog is cancelled, because
    ''' FileName keeps its empty default. The result of ShowDialog is not checked.
    ''' </summary>
    Private Function GetFilePath(ByVal stOldPath As String, ByVal stFilter As String) As String
        Dim FileDlg As New OpenFileDialog

        ' An empty old path falls back to the application folder. IIf evaluates both branches,
        ' which costs nothing here.
        FileDlg.InitialDirectory = IIf(stOldPath = "", System.Windows.Forms.Application.StartupPath, stOldPath)
        FileDlg.Filter = stFilter
        FileDlg.FilterIndex = 1
        ' Makes the dialog put the process working directory back after it closes.
        FileDlg.RestoreDirectory = True
        FileDlg.ShowDialog()
        GetFilePath = FileDlg.FileName

    End Function

    ''' <summary>
    ''' Returns Nothing unless the user confirms with OK. Callers compare the result with "", which
    ''' VB treats as equal to Nothing, so a cancel leaves their path unchanged.
    ''' </summary>
    Private Function GetFolder(ByVal stCurrLoc As String) As String
        Dim FolderDlg As New clsFolderDialog
        With FolderDlg
            .Description = "Choose a folder"
            If .ShowDialog(stCurrLoc) = DialogResult.OK Then
                GetFolder = .ReturnPath
            End If
        End With
    End Function

    Private Sub cmd_migStructBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_migStructBrowse.Click
        Dim stNewLocation As String

        stNewLocation = GetFilePath(txt_migStructPath.Text, "Update Data file |DataStruct.dat|All data files (*.dat)|*.dat")
        If stNewLocation <> "" Then
            txt_migStructPath.Text = stNewLocation
        End If
    End Sub

    ''' <summary>
    ''' When VerType is anything other than "Primary", the grab-data tab is removed, the first page
    ''' is shown and the database name is locked.
    ''' </summary>
    Private Sub SetAppMode()
        If VerType <> "Primary" Then
            tabGrabData.Dispose()
            Pages.SelectedIndex = 0
            txtDatabase.ReadOnly = True
        End If
    End Sub

    Private Sub frmApplication_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs before m_fLoaded is set, so its SelectedIndex change is ignored by
        ' Pages_SelectedIndexChanged.
        SetAppMode()
        PopulateServers()
        ' This assignment fires txt_grbStructPath_TextChanged, which already sets
        ' txt_migStructPath. The assignment two lines below writes the same value again.
        txt_grbStructPath.Text = System.Windows.Forms.Application.StartupPath
        txt_grbDataPath.Text = System.Windows.Forms.Application.StartupPath
        txt_migStructPath.Text = System.Windows.Forms.Application.StartupPath + "\DataStruct.dat"
        txt_migDataPath.Text = System.Windows.Forms.Application.StartupPath + "\UpdateData.dat"
        txt_cpyDataPath.Text = System.Windows.Forms.Application.StartupPath + "\Vistadata.mdb"
        m_fLoaded = True
    End Sub

    Private Sub btnDAO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        On Error Resume Next
        DBEng = New DAO.DBEngine

        If Err.Number = 0 Then
            MsgBox("OK", vbOKOnly)
        Else
            MessageBox.Show(Err.Description, "Eror", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' Dir returns an empty string when nothing matches. With the Directory attribute, folders as
    ''' well as files match; with Normal, only ordinary files do. On failure, the message shows the
    ''' path in quotes.
    ''' </summary>
    Private Function ChekValid(ByVal stPath As String, ByVal stErrMessage As String, Optional ByVal ChekDir As Boolean = False) As Boolean
        If Dir(stPath, IIf(ChekDir, FileAttribute.Directory, FileAttribute.Normal)) = "" Then
            MsgBox(stErrMessage & ": '" & stPath & "'", MsgBoxStyle.Exclamation)
            ChekValid = False
            Exit Function
        End If
        ChekValid = True
    End Function


    Private Sub cmdGrabData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdGrabData.Click
        Dim objUpDate As New clsUpdateData

        If Not TestConnection(True) Then Exit Sub
        ' True again, because update data is grabbed into a folder.
        If Not ChekValid(txt_grbDataPath.Text, "Couldn't find update data location", True) Then Exit Sub
        With objUpDate
            .Server = cmbServer.Text
            .Database = txtDatabase.Text
            .ExternDataPath = txt_grbDataPath.Text
            If chkLogin.Checked Then
                .User = txtLogin.Text
                .Password = txtPassword.Text
            End If
            .GrabData()
        End With
    End Sub

    Private Sub cmd_migDataBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_migDataBrowse.Click
        Dim stNewLocation As String

        stNewLocation = GetFilePath(txt_migDataPath.Text, "Update Data file |UpdateData.dat|All data files (*.dat)|*.dat")
        If stNewLocation <> "" Then
            txt_migDataPath.Text = stNewLocation
        End If

    End Sub

    Private Sub cmdMigrateData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMigrateData.Click
        Dim objUpDate As New clsUpdateData

        If Not TestConnection(True) Then Exit Sub
        ' False checks for a file, since UpdateData reads a single data file.
        If Not ChekValid(txt_migDataPath.Text, "Couldn't find update data file", False) Then Exit Sub
        With objUpDate
            .Server = cmbServer.Text
            .Database = txtDatabase.Text
            .ExternDataPath = txt_migDataPath.Text
            If chkLogin.Checked Then
                .User = txtLogin.Text
                .Password = txtPassword.Text
            End If
            Cursor = Cursors.WaitCursor
            .UpdateData()
            Cursor = Cursors.Default
        End With
    End Sub

    Private Sub cmd_grbDataBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_grbDataBrowse.Click
        Dim stNewLocation As String

        stNewLocation = GetFolder(txt_grbDataPath.Text)
        If stNewLocation <> "" Then
            txt_grbDataPath.Text = stNewLocation
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Application.Exit()
    End Sub

    Private Sub cmd_cpyDataBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_cpyDataBrowse.Click
        Dim stNewLocation As String

        stNewLocation = GetFilePath(txt_cpyDataPath.Text, "Vista access file |Vistadata.mdb|All access files (*.mdb)|*.mdb")
        If stNewLocation <> "" Then
            txt_cpyDataPath.Text = stNewLocation
        End If
    End Sub

    '
    '  cmdCreateDatabase_Click
    '
    Private Sub cmdCreateDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCreateDatabase.Click
        Dim objSQL As ADODB.Connection
        Dim stConnectionString As String

        ' Creation always connects to master with the administrator login of App.config
        ' (AdminLogin, AdminPassword), whatever the login fields say, because the target database
        ' does not exist yet.
        stConnectionString = utlConnectLine(cmbServer.Text, "master", Configuration.ConfigurationSettings.AppSettings("AdminLogin"), Configuration.ConfigurationSettings.AppSettings("AdminPassword"), True)
        ' A Nothing result is treated as a failed connection. Every later exit path closes this
        ' connection first.
        objSQL = utlConnectDatabase(stConnectionString)
        If objSQL Is Nothing Then
            MessageBox.Show("Couldn't connect to '" & cmbServer.Text & "' server", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Refuses to touch an existing database rather than overwrite it.
        If utlDBExist(objSQL, txtDatabase.Text) Then
            MessageBox.Show("Database: '" & txtDatabase.Text & "' already exist!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            objSQL.Close()
            Exit Sub
        End If

        If Not utlCreateDatabase(objSQL, txtDatabase.Text, False, "") Then
            MessageBox.Show("ERROR: on creating '" & txtDatabase.Text & "' database!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objSQL.Close()
            Exit Sub
        End If

        ' A login is created only when SQL login is ticked and the name is neither empty nor "sa".
        ' Otherwise the database is left without a new login.
        If chkLogin.Checked And txtLogin.Text <> "sa" And txtLogin.Text <> "" Then
            If Not utlCreateLogin(objSQL, txtLogin.Text, txtPassword.Text, txtDatabase.Text, txtLogin.Text) Then
                MessageBox.Show("ERROR: on creating login '" & txtLogin.Text & "'!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                objSQL.Close()
                Exit Sub
            End If
        End If
        MessageBox.Show("The database: '" & txtDatabase.Text & "' was created successfully", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Information)
        objSQL.Close()

    End Sub

    '
    '  cmdBackupDatabase_Click
    '
    Private Sub cmdBackupDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBackupDatabase.Click
        Dim objSQL As ADODB.Connection
        Dim stConnectionString As String
        Dim stBackUpLocation As String

        ' Unlike create and restore, backup connects to the target database with the user's own
        ' credentials.
        stConnectionString = utlConnectLine(cmbServer.Text, txtDatabase.Text, txtLogin.Text, txtPassword.Text, chkLogin.Checked)
        objSQL = utlConnectDatabase(stConnectionString)
        If objSQL Is Nothing Then
            MessageBox.Show("Couldn't connect", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The folder dialog opens at the structure path. An empty result means the dialog was
        ' cancelled.
        stBackUpLocation = GetFolder(txt_grbStructPath.Text)
        If stBackUpLocation = "" Then
            MessageBox.Show("You must choose location fot back up file!", "Update dtat", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            objSQL.Close()
            Exit Sub
        End If
        ' Builds a subfolder named from the current day, month and year joined by underscores. Day
        ' and month have no leading zeros, so backups made on the same day share one folder.
        stBackUpLocation = stBackUpLocation & "\Vista-BackUp" & DatePart(DateInterval.Day, Now) & "_" & _
                            DatePart(DateInterval.Month, Now) & "_" & DatePart(DateInterval.Year, Now)

        ' MkDir raises an error when the folder already exists. Ignoring it lets a second backup
        ' on the same day reuse the folder, and error handling is switched off again right after.
        On Error Resume Next
        MkDir(stBackUpLocation)
        On Error GoTo 0
        Application.DoEvents()
        Cursor = Cursors.WaitCursor
        ' Only success is reported here. Any failure message is left to utlExportDatabase.
        If utlExportDatabase(objSQL, txtDatabase.Text, stBackUpLocation, True) Then
            MessageBox.Show("Data backup created in: " & stBackUpLocation, "Update data", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        objSQL.Close()
        Cursor = Cursors.Default
    End Sub

    '
    '  cmdExtractDatabase_Click
    '
    Private Sub cmdExtractDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExtractDatabase.Click
        Dim objSQL As ADODB.Connection
        Dim stConnectionString As String


        ' An empty name is rejected first because the database name is needed both for the
        ' existence check and for the restore.
        If txtDatabase.Text = "" Then
            MessageBox.Show("You must enter database name!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtDatabase.Focus()
            Exit Sub
        End If

        ' Like create, restore connects to master with the administrator login, since the target
        ' may be absent or about to be replaced.
        stConnectionString = utlConnectLine(cmbServer.Text, "master", Configuration.ConfigurationSettings.AppSettings("AdminLogin"), Configuration.ConfigurationSettings.AppSettings("AdminPassword"), True)
        objSQL = utlConnectDatabase(stConnectionString)
        If objSQL Is Nothing Then
            MessageBox.Show("Couldn't connect to '" & cmbServer.Text & "' server", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim stRestoreFile As String
        ' Opens in the folder of the structure path and offers only .dat files. An empty result
        ' means the dialog was cancelled.
        stRestoreFile = GetFilePath(txt_migStructPath.Text, "Data files (*.dat)|*.dat")
        If stRestoreFile = "" Then
            MessageBox.Show("You must choose data file!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            objSQL.Close()
            Exit Sub
        End If

        ' The user is asked to confirm only when the database already exists. A missing database
        ' is restored without a prompt.
        If utlDBExist(objSQL, txtDatabase.Text) Then
            If MessageBox.Show("After restoring current data will be replaced by data from restore file!" & vbCrLf & _
               "Would you wish to continue?", "Update data", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                objSQL.Close()
                Exit Sub
            End If
        End If
        Application.DoEvents()
        Cursor = Cursors.WaitCursor
        If utlImportDatabase(objSQL, txtDatabase.Text, stRestoreFile) Then
            MessageBox.Show("The database was restored successfully!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        objSQL.Close()
        Cursor = Cursors.Default
    End Sub


    Private Sub cmdDeleteDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteDatabase.Click

    End Sub
End Class
