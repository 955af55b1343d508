''' <summary>The start, the General tab, the pickers and Exit.</summary>
<Collection("ui")>
Public Class GeneralTests
    Private ReadOnly ui As New Ui

    ''' <summary>
    ''' Creates database shop with two rows; the identity starting at 1 and stepping by 1 makes
    ''' chair ID 1 and table ID 2, which the restore test below expects back in the copy.
    ''' </summary>
    Private Sub MakeShop()
        Ui.Script("master", "CREATE DATABASE shop")
        Ui.Script("shop", "CREATE TABLE tblItems (ID int IDENTITY (1,1) NOT NULL, Name nvarchar(20) NULL)" & Ui.GO &
                  "INSERT INTO tblItems (Name) VALUES ('chair')" & Ui.GO & "INSERT INTO tblItems (Name) VALUES ('table')")
    End Sub

    <Fact>
    Public Sub Start_ShowsAllTabsInPrimaryMode_AndThreeWithTheNameLockedOtherwise()
        ' With no mode argument the test expects all four tabs, an editable database name, and
        ' each path box preset from Application.StartupPath: the folder itself for the structure
        ' path, with UpdateData.dat and Vistadata.mdb appended for the other two.
        ui.Run(Sub()
                   Dim pages As TabControl = ui.Control(Of TabControl)("Pages")
                   Assert.Equal({"General", "Grab data", "Update data", "Copy access data"}, pages.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray())
                   Assert.NotNull(ui.Window.Icon)
                   Assert.Contains(Environment.MachineName, ui.Control(Of ComboBox)("cmbServer").Items.Cast(Of Object)().Select(Function(o) CStr(o)))
                   Assert.False(ui.Control(Of TextBox)("txtDatabase").ReadOnly)
                   Assert.Equal(Application.StartupPath, ui.Control(Of TextBox)("txt_grbStructPath").Text)
                   Assert.Equal(Application.StartupPath & "\UpdateData.dat", ui.Control(Of TextBox)("txt_migDataPath").Text)
                   Assert.Equal(Application.StartupPath & "\Vistadata.mdb", ui.Control(Of TextBox)("txt_cpyDataPath").Text)
               End Sub)
        ' Passing "Distributed" is expected to drop the Grab data tab, leaving three tabs, and to
        ' make the database name read-only.
        ui.Run(Sub()
                   Assert.Equal({"General", "Update data", "Copy access data"}, ui.Control(Of TabControl)("Pages").TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray())
                   Assert.True(ui.Control(Of TextBox)("txtDatabase").ReadOnly)
               End Sub, "Distributed")
    End Sub

    <Fact>
    Public Sub TestConnection_SaysWhetherServerAndDatabaseAnswer_AndSendsAFailedTabChangeBack()
        ' Three test clicks give success, then failure for the unknown server "elsewhere", then
        ' failure for the missing database nosuchdb; switching tabs while nosuchdb is still set
        ' gives a fourth failure, and the selection is sent back to index 0, General.
        MakeShop()
        ui.Run(Sub()
                   ui.Connect("shop")
                   ui.Click("cmdTestConnection")
                   ui.Control(Of ComboBox)("cmbServer").Text = "elsewhere"
                   ui.Click("cmdTestConnection")
                   ui.Connect("nosuchdb")
                   ui.Click("cmdTestConnection")
                   ui.Tab("tabMigrateData")
                   Assert.Equal(0, ui.Control(Of TabControl)("Pages").SelectedIndex)
               End Sub)
        ' Four messages for three clicks: the last one comes from the refused tab change.
        Assert.Equal({"Connected successfully", "Couldn't connect", "Couldn't connect", "Couldn't connect"}, ui.Messages)
    End Sub

    <Fact>
    Public Sub CreateDatabase_MakesItOnce_AndTheLoginThatIsTicked()
        ' The first create of fresh succeeds and a second create reports that it exists. After
        ' "second" is created with clerk and s3cret, connecting with those credentials succeeds,
        ' and it fails once the password is changed to "wrong", so the create step also made that
        ' login.
        ui.Run(Sub()
                   ui.Connect("fresh")
                   ui.Click("cmdCreateDatabase")
                   ui.Click("cmdTestConnection")
                   ui.Click("cmdCreateDatabase")
                   ui.Connect("second", "clerk", "s3cret")
                   ui.Click("cmdCreateDatabase")
                   ui.Click("cmdTestConnection")
                   ui.Type("txtPassword", "wrong")
                   ui.Click("cmdTestConnection")
               End Sub)
        Assert.Equal({"The database: 'fresh' was created successfully", "Connected successfully", "Database: 'fresh' already exist!",
                      "The database: 'second' was created successfully", "Connected successfully", "Couldn't connect"}, ui.Messages)
    End Sub

    <Fact>
    Public Sub BackupAndRestore_CopyTheDatabaseThroughTheChosenFiles()
        MakeShop()
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Directory.CreateDirectory(stOut)
        ' The folder name joins day, month and year without zero padding, so day 5 of month 3
        ' gives "Vista-BackUp5_3_" followed by the year.
        Dim stDat As String = Path.Combine(stOut, "Vista-BackUp" & Now.Day & "_" & Now.Month & "_" & Now.Year, "shop.dat")
        ' The answers are used in click order: the first backup gets the picker pointed at stOut
        ' and writes shop.dat there, and the second gets Cancel, which gives the "must choose
        ' location" message.
        ui.Answer(Ui.Pick(stOut), Ui.Press(DialogResult.Cancel))
        ui.Run(Sub()
                   ui.Connect("shop")
                   ui.Click("cmdBackupDatabase")
                   ui.Click("cmdBackupDatabase")
               End Sub)
        Assert.True(File.Exists(stDat))
        Assert.Equal("You must choose location fot back up file!", ui.Messages.Last())

        ' A third row is added only after the backup, so a restore from stDat can be told apart
        ' from the live shop by its two rows.
        Ui.Script("shop", "INSERT INTO tblItems (Name) VALUES ('lamp')")
        ui.Messages.Clear()
        ' The copy restore takes the first pick. The shop restore takes the second pick, then No
        ' at the replace warning, so shop keeps its three rows. The empty name is refused with a
        ' message before any dialog is needed.
        ui.Answer(Ui.Pick(stDat), Ui.Pick(stDat), Ui.Press(DialogResult.No))
        ui.Run(Sub()
                   ui.Connect("copy")
                   ui.Click("cmdExtractDatabase")
                   ui.Connect("shop")
                   ui.Click("cmdExtractDatabase")
                   ui.Connect("")
                   ui.Click("cmdExtractDatabase")
               End Sub)
        ' copy holds only the two rows taken at backup time, with their original IDs.
        Assert.Equal({"1|chair", "2|table"}, Ui.Rows("copy", "SELECT ID, Name FROM tblItems ORDER BY ID"))
        Assert.Equal(3, Ui.Rows("shop", "SELECT * FROM tblItems").Count)
        Assert.Equal("The database was restored successfully!", ui.Messages.First())
        Assert.StartsWith("After restoring current data will be replaced", ui.Messages(1))
        Assert.Equal("You must enter database name!", ui.Messages.Last())
    End Sub

    <Fact>
    Public Sub Browse_PutsThePickedPathInItsBox_AndCancelLeavesIt()
        Dim stFile As String = Path.Combine(ui.Dir, "DataStruct.dat")
        File.WriteAllText(stFile, "")
        Dim filters As New List(Of String)
        ' Seven answers for seven browse clicks in order. The structure and data buttons on the
        ' Grab data tab take folder picks. The three file pickers each record their filter into
        ' filters when answered with Pick(stFile, filters), which gives the three filters checked
        ' at the end.
        ui.Answer(Ui.Pick(ui.Dir), Ui.Press(DialogResult.Cancel), Ui.Pick(ui.Dir), Ui.Pick(stFile, filters), Ui.Press(DialogResult.Cancel),
                  Ui.Pick(stFile, filters), Ui.Pick(stFile, filters))
        ui.Run(Sub()
                   ui.Click("cmd_grbStructBrowse")
                   Assert.Equal(ui.Dir, ui.Control(Of TextBox)("txt_grbStructPath").Text)
                   ui.Click("cmd_grbStructBrowse")
                   Assert.Equal(ui.Dir, ui.Control(Of TextBox)("txt_grbStructPath").Text)
                   ui.Click("cmd_grbDataBrowse")
                   Assert.Equal(ui.Dir, ui.Control(Of TextBox)("txt_grbDataPath").Text)
                   ui.Click("cmd_migStructBrowse")
                   Assert.Equal(stFile, ui.Control(Of TextBox)("txt_migStructPath").Text)
                   ' Cancel on a file picker must leave the preset UpdateData.dat path untouched.
                   Dim stOld As String = ui.Control(Of TextBox)("txt_migDataPath").Text
                   ui.Click("cmd_migDataBrowse")
                   Assert.Equal(stOld, ui.Control(Of TextBox)("txt_migDataPath").Text)
                   ui.Click("cmd_migDataBrowse")
                   Assert.Equal(stFile, ui.Control(Of TextBox)("txt_migDataPath").Text)
                   ui.Click("cmd_cpyDataBrowse")
                   Assert.Equal(stFile, ui.Control(Of TextBox)("txt_cpyDataPath").Text)
               End Sub)
        Assert.Equal({"Update Data file |DataStruct.dat|All data files (*.dat)|*.dat", "Update Data file |UpdateData.dat|All data files (*.dat)|*.dat",
                      "Vista access file |Vistadata.mdb|All access files (*.mdb)|*.mdb"}, filters)
    End Sub

    <Fact>
    Public Sub Exit_EndsTheProgram()
        ' Clicking cmdCancel is expected to dispose the main window.
        ui.Run(Sub() ui.Click("cmdCancel"))
        Assert.True(ui.Window.IsDisposed)
    End Sub
End Class
