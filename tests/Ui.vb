Imports System.Configuration
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program as a user does: its own Sub Main on a UI thread, buttons pressed, and the modal
''' windows that come up (message boxes, pickers, the distributor dialog) answered in turn.
''' </summary>
Public Class Ui
    Private Const ANY As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Dir As String
    Public Window As Form
    Private ReadOnly m_answers As New Queue(Of Action(Of Form))
    Private ReadOnly m_handled As New HashSet(Of Form)

    ''' <summary>A test folder of its own: the SQL Server stand-in's data and the working folder (C:\Vista.LOG, C:\Errors.log).</summary>
    Public Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "datastruct-test", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Environment.SetEnvironmentVariable("STANDIN_SQLSERVER_DIR", Path.Combine(Dir, "server"))
        Environment.CurrentDirectory = Dir
    End Sub

    ''' <summary>Starts frmApplication's Sub Main with VerType set, runs the script once the window shows, then presses Exit.</summary>
    Public Sub Run(ByVal script As Action, Optional ByVal verType As String = "Primary")
        ' Mono reads appSettings from the configuration it loaded once (App.config, as Tests.dll.config); the test sets VerType there.
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        DirectCast(system.GetType().GetProperty("Configuration", ANY).GetValue(system), Configuration).AppSettings.Settings("VerType").Value = verType
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Dim starter As New System.Windows.Forms.Timer With {.Interval = 200}
                                Dim answerer As New System.Windows.Forms.Timer With {.Interval = 50}
                                AddHandler answerer.Tick, AddressOf AnswerDialogs
                                AddHandler starter.Tick, Sub()
                                                             starter.Stop()
                                                             Window = Application.OpenForms(0)
                                                             Try
                                                                 script()
                                                             Catch ex As Exception
                                                                 failure = ex
                                                             End Try
                                                             answerer.Stop()
                                                             ' The program leaves its distributor dialog undisposed; Mono's finalizer of it fails once the display is gone.
                                                             For Each f As Form In m_handled
                                                                 f.Dispose()
                                                             Next
                                                             If Not Window.IsDisposed Then Click("cmdCancel")
                                                         End Sub
                                starter.Start()
                                answerer.Start()
                                DataStruct.frmApplication.Main()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("The program did not end: " & String.Join(" | ", Messages))
        If failure IsNot Nothing Then Throw New Exception(failure.Message & " | messages: " & String.Join(" | ", Messages), failure)
        Assert.Empty(m_answers)
    End Sub

    Public Sub Answer(ByVal ParamArray answers As Action(Of Form)())
        For Each a As Action(Of Form) In answers
            m_answers.Enqueue(a)
        Next
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f Is Window OrElse TypeOf f Is DataStruct.frmProgress OrElse Not f.Visible OrElse Not f.Modal OrElse m_handled.Contains(f) Then Continue For
            m_handled.Add(f)
            Dim stText As String = TryCast(Field(f, "msgbox_text"), String)
            If stText IsNot Nothing Then Messages.Add(stText)
            If stText IsNot Nothing AndAlso CInt(Field(f, "msgbox_buttons")) = MessageBoxButtons.OK Then
                f.DialogResult = DialogResult.OK
            ElseIf m_answers.Count > 0 Then
                ' Posted, so that a window the answer opens in turn is answered by a later tick.
                Dim answer As Action(Of Form) = m_answers.Dequeue()
                f.BeginInvoke(Sub() answer(f))
            Else
                Messages.Add("UNANSWERED " & f.GetType().Name)
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Public Shared Function Field(ByVal o As Object, ByVal stName As String) As Object
        Dim t As Type = o.GetType()
        While t IsNot Nothing
            Dim fi As FieldInfo = t.GetField(stName, ANY)
            If fi IsNot Nothing Then Return fi.GetValue(o)
            t = t.BaseType
        End While
        Return Nothing
    End Function

    ''' <summary>The answer to a message box or dialog: the button that gives this result.</summary>
    Public Shared Function Press(ByVal result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    ''' <summary>The answer to a folder or file picker: this path chosen and OK pressed.</summary>
    Public Shared Function Pick(ByVal stPath As String, Optional ByVal filters As List(Of String) = Nothing) As Action(Of Form)
        Return Sub(f)
                   Dim dlg As Object = Field(f, "owner")
                   If TypeOf dlg Is FolderBrowserDialog Then
                       DirectCast(dlg, FolderBrowserDialog).SelectedPath = stPath
                       DirectCast(Field(dlg, "okButton"), Button).PerformClick()
                   Else
                       If filters IsNot Nothing Then filters.Add(DirectCast(dlg, FileDialog).Filter)
                       DirectCast(Field(dlg, "fileNameComboBox"), ComboBox).Text = stPath
                       DirectCast(Field(dlg, "openSaveButton"), Button).PerformClick()
                   End If
               End Sub
    End Function

    Public Function Control(Of T As Control)(ByVal stName As String) As T
        Return DirectCast(Window.Controls.Find(stName, True)(0), T)
    End Function

    Public Sub Click(ByVal stName As String)
        GetType(Control).GetMethod("OnClick", ANY).Invoke(Control(Of Control)(stName), {EventArgs.Empty})
    End Sub

    Public Sub Type(ByVal stName As String, ByVal stText As String)
        Control(Of Control)(stName).Text = stText
    End Sub

    ''' <summary>Fills the General tab: this machine's server, the database and, when given, the login.</summary>
    Public Sub Connect(ByVal stDatabase As String, Optional ByVal stUser As String = "", Optional ByVal stPassword As String = "")
        Control(Of ComboBox)("cmbServer").SelectedIndex = 0
        Type("txtDatabase", stDatabase)
        Control(Of CheckBox)("chkLogin").Checked = stUser <> ""
        Type("txtLogin", stUser)
        Type("txtPassword", stPassword)
    End Sub

    ''' <summary>Grab data > Grab structure on the database, into the folder (made first).</summary>
    Public Sub GrabStructure(ByVal stDatabase As String, ByVal stOut As String)
        Directory.CreateDirectory(stOut)
        Connect(stDatabase)
        Tab("tabGrabData")
        Type("txt_grbStructPath", stOut)
        Click("cmdGrabStruct")
    End Sub

    Public Sub Tab(ByVal stPage As String)
        Dim pages As TabControl = Control(Of TabControl)("Pages")
        pages.SelectedTab = pages.TabPages.Cast(Of TabPage)().First(Function(p) p.Name = stPage)
    End Sub

    ' ------------------------------------------------------------ the server, as the tests see it
    Public Const GO As String = vbLf & "GO" & vbLf

    ''' <summary>The DataStruct catalog, made from src/DataStruct.sql as the README says.</summary>
    Public Shared Sub MakeCatalog()
        Script("master", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "DataStruct.sql")))
    End Sub

    Private Shared Function Open(ByVal stDatabase As String) As ADODB.Connection
        Dim cnn As New ADODB.Connection
        cnn.Open("Data Source=(local);Initial Catalog=" & stDatabase & ";Integrated Security=SSPI")
        Return cnn
    End Function

    ''' <summary>Runs a script of batches split on GO lines, as the query tool does.</summary>
    Public Shared Sub Script(ByVal stDatabase As String, ByVal stScript As String)
        Dim cnn As ADODB.Connection = Open(stDatabase)
        For Each stBatch As String In Text.RegularExpressions.Regex.Split(stScript, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If stBatch.Trim() <> "" Then cnn.Execute(stBatch)
        Next
        cnn.Close()
    End Sub

    ''' <summary>The rows of a query, each row's values joined by "|".</summary>
    Public Shared Function Rows(ByVal stDatabase As String, ByVal stQuery As String) As List(Of String)
        Dim cnn As ADODB.Connection = Open(stDatabase)
        Dim rs As ADODB.Recordset = cnn.Execute(stQuery)
        Dim result As New List(Of String)
        While Not rs.EOF
            Dim values As New List(Of String)
            Try
                Do
                    values.Add(Convert.ToString(rs.Fields(values.Count).Value, Globalization.CultureInfo.InvariantCulture))
                Loop
            Catch ex As IndexOutOfRangeException
            End Try
            result.Add(String.Join("|", values))
            rs.MoveNext()
        End While
        cnn.Close()
        Return result
    End Function
End Class
