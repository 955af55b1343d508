''' <summary>Grab data into Updatedata.dat, and Update data from it after the distributor's login.</summary>
<Collection("ui")>
Public Class DataTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test has its own Ui.
    ''' </summary>
    Private ReadOnly ui As New Ui

    ''' <summary>The tables that clsUpdateData names, on the head office's database and on the customer's.</summary>
    Private Const TABLES As String =
        "CREATE TABLE tbl_cntDistributors (CodeNo nvarchar (10) NOT NULL, Country nvarchar (30) NULL, SerialNo nvarchar (20) NULL, pclID int NULL)" & Ui.GO &
        "CREATE TABLE tbl_cntContacts (SerNum int NOT NULL, Company nvarchar (50) NULL, FirstName nvarchar (30) NULL, LastName nvarchar (30) NULL, Client bit NOT NULL DEFAULT (1), DELETED bit NOT NULL DEFAULT (0))" & Ui.GO &
        "CREATE TABLE tbl_cntAddresses (ID int IDENTITY (1,1) NOT NULL, SerNum int NOT NULL, Street nvarchar (50) NULL)" & Ui.GO &
        "CREATE TABLE tbl_cntPhones (ID int IDENTITY (1,1) NOT NULL, SerNum int NOT NULL, Phone nvarchar (20) NULL)" & Ui.GO &
        "CREATE TABLE tbl_cntEMail (ID int IDENTITY (1,1) NOT NULL, SerNum int NOT NULL, EMail nvarchar (50) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcItems (ItemNo nvarchar (10) NOT NULL, Title nvarchar (30) NULL, Cost float NULL DEFAULT (0), UnitCost float NULL DEFAULT (0), DELETED bit NOT NULL DEFAULT (0))" & Ui.GO &
        "CREATE TABLE tbl_pdcSeperation (ItemNo nvarchar (10) NOT NULL, Part nvarchar (10) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcCommon (CProductNo nvarchar (10) NOT NULL, Title nvarchar (30) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcCommonItems (ID int IDENTITY (1,1) NOT NULL, CProductNo nvarchar (10) NOT NULL, ItemNo nvarchar (10) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcItemsSuppliers (ItemNo nvarchar (10) NOT NULL, ContactID int NULL, UnitCost float NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcPartNoSupplier (ItemNo nvarchar (10) NOT NULL, PartNo nvarchar (10) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcFinishList (ID int NOT NULL, Name nvarchar (20) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcFinish (ID int NOT NULL, ListID int NULL, Name nvarchar (20) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcFinishItemMap (FinishID int NOT NULL, ItemNo nvarchar (10) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pdcLengthUnits (Unit nvarchar (10) NOT NULL, Factor float NULL)" & Ui.GO &
        "CREATE TABLE tbl_pclIndex (ID int NOT NULL, Name nvarchar (30) NULL)" & Ui.GO &
        "CREATE TABLE tbl_pclItems (pclID int NOT NULL, ItemNo nvarchar (10) NULL, Price float NULL)" & Ui.GO &
        "CREATE TABLE tbl_pclProducts (pclID int NOT NULL, ProductNo nvarchar (10) NULL, Price float NULL)" & Ui.GO &
        "CREATE TABLE tblIcons ([Key] int NOT NULL, Ico1 nvarchar (9) NULL, Ico2 nvarchar (9) NULL, Ico3 nvarchar (9) NULL, Ico4 nvarchar (9) NULL, Ico5 nvarchar (9) NULL, Ico6 nvarchar (9) NULL, Ico7 nvarchar (9) NULL, " &
        "Logo nvarchar (9) NULL, CompanyTitle1 nvarchar (9) NULL, CompanyAddress1 nvarchar (9) NULL, CompanyTitle2 nvarchar (9) NULL, CompanyAddress2 nvarchar (9) NULL)" & Ui.GO &
        "CREATE TABLE tblPayment (PayMent nvarchar (20) NOT NULL, Days int NULL, Hide bit NOT NULL DEFAULT (0))" & Ui.GO &
        "CREATE TABLE tblProperties (prpName nvarchar (20) NOT NULL, prpValue nvarchar (20) NULL)" & Ui.GO &
        "ALTER TABLE tbl_pclItems ADD CONSTRAINT FK_tbl_pclItems_tbl_pclIndex FOREIGN KEY (pclID) REFERENCES tbl_pclIndex (ID)"

    ''' <summary>
    ''' Head office rows. Two distributors point at price lists 5 and 6. There is a deleted item I2,
    ''' and contact 4 is the one the grab keeps. Price list 1's rows are copied by the grab to a new
    ''' list 0. Some rows (payment Cash, property OTHER, contact 1) are dropped by the grab, as the
    ''' grab test shows.
    ''' </summary>
    Private Const HEAD_ROWS As String =
        "INSERT INTO tbl_cntDistributors VALUES ('D001', 'Spain', 'S-111', 5)" & Ui.GO & "INSERT INTO tbl_cntDistributors VALUES ('D02', 'Italy', 'I-222', 6)" & Ui.GO &
        "INSERT INTO tbl_cntContacts (SerNum, Company, FirstName, LastName) VALUES (1, 'Other Co', 'Bo', 'Smith')" & Ui.GO &
        "INSERT INTO tbl_cntContacts (SerNum, Company, FirstName, LastName) VALUES (4, 'Northwind Displays Inc.', 'Alex', 'Sample')" & Ui.GO &
        "INSERT INTO tbl_cntAddresses (SerNum, Street) VALUES (1, 'Elsewhere')" & Ui.GO & "INSERT INTO tbl_cntAddresses (SerNum, Street) VALUES (4, 'Main St 1')" & Ui.GO &
        "INSERT INTO tbl_cntPhones (SerNum, Phone) VALUES (4, '555-1234')" & Ui.GO & "INSERT INTO tbl_cntEMail (SerNum, EMail) VALUES (4, 'alex@nw')" & Ui.GO &
        "INSERT INTO tbl_pdcItems VALUES ('I1', 'Chair', 12.5, 10, 0)" & Ui.GO & "INSERT INTO tbl_pdcItems VALUES ('I2', 'Old', 1, 1, 1)" & Ui.GO &
        "INSERT INTO tbl_pdcSeperation VALUES ('I1', 'leg')" & Ui.GO & "INSERT INTO tbl_pdcCommon VALUES ('C1', 'Chair set')" & Ui.GO & "INSERT INTO tbl_pdcCommon VALUES ('C2', 'Table set')" & Ui.GO &
        "INSERT INTO tbl_pdcCommonItems (CProductNo, ItemNo) VALUES ('C1', 'I1')" & Ui.GO & "INSERT INTO tbl_pdcCommonItems (CProductNo, ItemNo) VALUES ('C2', 'I1')" & Ui.GO &
        "INSERT INTO tbl_pdcItemsSuppliers VALUES ('I1', 4, 9.5)" & Ui.GO & "INSERT INTO tbl_pdcFinishList VALUES (1, 'Wood')" & Ui.GO &
        "INSERT INTO tbl_pdcFinish VALUES (1, 1, 'Oak')" & Ui.GO & "INSERT INTO tbl_pdcFinishItemMap VALUES (1, 'I1')" & Ui.GO & "INSERT INTO tbl_pdcLengthUnits VALUES ('cm', 1)" & Ui.GO &
        "INSERT INTO tbl_pclIndex VALUES (1, 'DEFAULT')" & Ui.GO & "INSERT INTO tbl_pclIndex VALUES (5, 'Distributers')" & Ui.GO & "INSERT INTO tbl_pclIndex VALUES (6, 'Distributers')" & Ui.GO &
        "INSERT INTO tbl_pclItems VALUES (1, 'I1', 20)" & Ui.GO & "INSERT INTO tbl_pclItems VALUES (5, 'I1', 18)" & Ui.GO & "INSERT INTO tbl_pclItems VALUES (6, 'I1', 17)" & Ui.GO &
        "INSERT INTO tbl_pclProducts VALUES (1, 'C2', 50)" & Ui.GO & "INSERT INTO tbl_pclProducts VALUES (5, 'C1', 35)" & Ui.GO & "INSERT INTO tbl_pclProducts VALUES (5, 'C2', 45)" & Ui.GO &
        "INSERT INTO tblIcons VALUES (0, 'h1', 'h2', 'h3', 'h4', 'h5', 'h6', 'h7', 'HQLOGO', 'HQ', 'HQ st', NULL, NULL)" & Ui.GO &
        "INSERT INTO tblPayment VALUES ('Special-D', 30, 0)" & Ui.GO & "INSERT INTO tblPayment VALUES ('Cash', 0, 0)" & Ui.GO &
        "INSERT INTO tblProperties VALUES ('SECRET1', 's3cr3t')" & Ui.GO & "INSERT INTO tblProperties VALUES ('OTHER', 'x')"

    ''' <summary>
    ''' Customer rows that overlap the head office's. The same company appears as contact 2 instead
    ''' of 4, and item I9 sits in C1. There are price lists 3 Recommended and 8 Distributers, the
    ''' customer's own logo and titles, and older payment and property values. The update test
    ''' checks each of these.
    ''' </summary>
    Private Const CUSTOMER_ROWS As String =
        "INSERT INTO tbl_cntContacts (SerNum, Company, FirstName, LastName) VALUES (1, 'Local', 'Lo', 'Cal')" & Ui.GO &
        "INSERT INTO tbl_cntContacts (SerNum, Company, FirstName, LastName) VALUES (2, 'Northwind Displays Inc.', 'Alex', 'Sample')" & Ui.GO &
        "INSERT INTO tbl_cntAddresses (SerNum, Street) VALUES (1, 'Local st')" & Ui.GO & "INSERT INTO tbl_cntAddresses (SerNum, Street) VALUES (2, 'Old st')" & Ui.GO &
        "INSERT INTO tbl_pdcItems VALUES ('I9', 'Local', 3, 3, 0)" & Ui.GO & "INSERT INTO tbl_pdcCommon VALUES ('C1', 'Chair set local')" & Ui.GO &
        "INSERT INTO tbl_pdcCommonItems (CProductNo, ItemNo) VALUES ('C1', 'I9')" & Ui.GO &
        "INSERT INTO tbl_pclIndex VALUES (1, 'DEFAULT')" & Ui.GO & "INSERT INTO tbl_pclIndex VALUES (3, 'Recommended')" & Ui.GO & "INSERT INTO tbl_pclIndex VALUES (8, 'Distributers')" & Ui.GO &
        "INSERT INTO tbl_pclItems VALUES (1, 'I9', 1)" & Ui.GO & "INSERT INTO tbl_pclItems VALUES (3, 'I9', 2)" & Ui.GO & "INSERT INTO tbl_pclItems VALUES (8, 'I9', 3)" & Ui.GO &
        "INSERT INTO tbl_pclProducts VALUES (8, 'C1', 30)" & Ui.GO &
        "INSERT INTO tblIcons VALUES (0, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'OLD', 'Mine', 'My st', NULL, NULL)" & Ui.GO &
        "INSERT INTO tblPayment VALUES ('Special-D', 10, 0)" & Ui.GO & "INSERT INTO tblProperties VALUES ('SECRET1', 'old')"

    ''' <summary>The catalog as shipped, grabbed from the head office; then Updatedata.dat grabbed into out/.</summary>
    Private Function Prepare(ByVal stCustomerRows As String) As String
        ' The catalog is made before anything else. Both databases get the same tables from
        ' TABLES, so the grab and the update see one schema on each side.
        Ui.MakeCatalog()
        Ui.Script("master", "CREATE DATABASE head" & Ui.GO & "CREATE DATABASE cust")
        Ui.Script("head", TABLES & Ui.GO & HEAD_ROWS)
        Ui.Script("cust", TABLES & Ui.GO & stCustomerRows)
        ' The structure and the data are grabbed into the same out folder. The path returned is
        ' where cmdGrabData leaves the data, as a database backup.
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        ui.Run(Sub()
                   ui.GrabStructure("head", stOut)
                   ui.Type("txt_grbDataPath", stOut)
                   ui.Click("cmdGrabData")
               End Sub)
        Return Path.Combine(stOut, "Updatedata.dat")
    End Function

    Private Sub Update(ByVal stFile As String, ByVal login As Action(Of Form))
        ' Messages are cleared so each call's assertions see only what this update showed. The
        ' login action is queued to answer the distributor dialog that cmdMigrateData opens.
        ui.Messages.Clear()
        ui.Answer(login)
        ui.Run(Sub()
                   ui.Connect("cust")
                   ui.Tab("tabMigrateData")
                   ui.Type("txt_migDataPath", stFile)
                   ui.Click("cmdMigrateData")
               End Sub, "Distributed")
    End Sub

    ''' <summary>The distributor dialog answered: the names it lists are kept, then each (name, serial) pair is tried with Ok.</summary>
    Private Shared Function Login(ByVal listed As List(Of String), ByVal ParamArray tries As String()) As Action(Of Form)
        ' The action runs on the open dialog. The names in cmbDistributers are copied into listed
        ' before any try, then every pair is tried on the same form, so a refused Ok must leave
        ' the dialog open for the next pair.
        Return Sub(f)
                   listed.AddRange(DirectCast(f.Controls.Find("cmbDistributers", True)(0), ComboBox).Items.Cast(Of Object)().Select(Function(o) CStr(o)))
                   ' tries is read two at a time, name then serial, so it needs an even count. A
                   ' Nothing name clicks btnCancel instead of btnOk.
                   For i As Integer = 0 To tries.Length - 1 Step 2
                       f.Controls.Find("cmbDistributers", True)(0).Text = tries(i)
                       f.Controls.Find("txtSerialNum", True)(0).Text = tries(i + 1)
                       DirectCast(f.Controls.Find(If(tries(i) Is Nothing, "btnCancel", "btnOk"), True)(0), Button).PerformClick()
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub GrabData_FillsUpdatedataFromTheHeadOffice_AndExportsIt()
        ' The customer database is filled too, though this test reads only the grabbed file.
        Dim stFile As String = Prepare(CUSTOMER_ROWS)
        Assert.Empty(ui.Messages)
        ' Updatedata.dat is a database backup. It is restored under the name grabbed, with its
        ' logical files Updatedata_dat and Updatedata_log moved into ui.Dir.
        Ui.Script("master", "RESTORE DATABASE [grabbed] FROM DISK = '" & stFile & "' WITH MOVE 'Updatedata_dat' TO '" & Path.Combine(ui.Dir, "g.mdf") & "', MOVE 'Updatedata_log' TO '" & Path.Combine(ui.Dir, "g.ldf") & "'")
        ' Ui.Rows joins each row's values with '|' and Q joins the rows with ';', so one string
        ' compares several rows.
        Dim Q As Func(Of String, String) = Function(stQuery) String.Join(";", Ui.Rows("grabbed", stQuery))
        Assert.Equal("D001|Spain|S-111|5;D02|Italy|I-222|6", Q("SELECT * FROM tbl_cntDistributors ORDER BY CodeNo"))
        ' Only the item that is not DELETED is kept (I1, not I2), with Cost and UnitCost zeroed
        ' from 12.5 and 10.
        Assert.Equal("I1|Chair|0|0|False", Q("SELECT * FROM tbl_pdcItems"))
        ' Only head contact 4 is kept, renumbered to SerNum 1, with Client and DELETED false.
        Assert.Equal("1|Northwind Displays Inc.|Alex|Sample|False|False", Q("SELECT * FROM tbl_cntContacts"))
        ' Its address, phone and e-mail follow it to SerNum 1. The address keeps ID 2 from the
        ' head office, where contact 1's row had taken ID 1.
        Assert.Equal("2|1|Main St 1;1|1|555-1234;1|1|alex@nw", Q("SELECT * FROM tbl_cntAddresses") & ";" & Q("SELECT * FROM tbl_cntPhones") & ";" & Q("SELECT * FROM tbl_cntEMail"))
        ' The supplier row points at the renumbered contact 1 instead of 4, and its UnitCost 9.5
        ' becomes 0.
        Assert.Equal("I1|1|0", Q("SELECT * FROM tbl_pdcItemsSuppliers"))
        Assert.Equal("I1|leg;C1|Chair set;C2|Table set;1|C1|I1;2|C2|I1", Q("SELECT * FROM tbl_pdcSeperation") & ";" & Q("SELECT * FROM tbl_pdcCommon ORDER BY CProductNo") & ";" & Q("SELECT * FROM tbl_pdcCommonItems ORDER BY ID"))
        Assert.Equal("1|Wood;1|1|Oak;1|I1;cm|1", Q("SELECT * FROM tbl_pdcFinishList") & ";" & Q("SELECT * FROM tbl_pdcFinish") & ";" & Q("SELECT * FROM tbl_pdcFinishItemMap") & ";" & Q("SELECT * FROM tbl_pdcLengthUnits"))
        ' A list 0 Recommended is added beside the head office's lists 1, 5 and 6.
        Assert.Equal("0|Recommended;1|DEFAULT;5|Distributers;6|Distributers", Q("SELECT * FROM tbl_pclIndex ORDER BY ID"))
        ' List 0 is a copy of list 1: I1 at 20 here, and C2 at 50 among the products. Lists 5 and
        ' 6 stay as they were.
        Assert.Equal("0|I1|20;1|I1|20;5|I1|18;6|I1|17", Q("SELECT * FROM tbl_pclItems ORDER BY pclID"))
        Assert.Equal("0|C2|50;1|C2|50;5|C1|35;5|C2|45", Q("SELECT * FROM tbl_pclProducts ORDER BY pclID, ProductNo"))
        Assert.Equal("0|HQLOGO|HQ", Q("SELECT [Key], Logo, CompanyTitle1 FROM tblIcons"))
        ' Only Special-D is kept, with its 30 days and Hide set to true. Of the properties, only
        ' SECRET1 is kept.
        Assert.Equal("Special-D|30|True", Q("SELECT * FROM tblPayment"))
        Assert.Equal("SECRET1|s3cr3t", Q("SELECT * FROM tblProperties"))
    End Sub

    <Fact>
    Public Sub GrabData_WithoutTheCatalogEndsWithItsError_AndTheProgramGoesOn()
        ' MakeCatalog is not called, so there is no DataStruct database, and the grab's error
        ' names it.
        Ui.Script("master", "CREATE DATABASE head")
        Ui.Script("head", TABLES & Ui.GO & HEAD_ROWS)
        ui.Run(Sub()
                   ui.Connect("head")
                   ui.Tab("tabGrabData")
                   ui.Type("txt_grbDataPath", ui.Dir)
                   ui.Click("cmdGrabData")
                   ' The connection test after the error shows the program is still usable.
                   ui.Click("cmdTestConnection")
               End Sub)
        Assert.Equal(2, ui.Messages.Count)
        Assert.Contains("DataStruct", ui.Messages(0))
        Assert.Equal("Connected successfully", ui.Messages(1))
        ' The log holds the USE [Updatedata] statement the grab ran.
        Assert.Contains("USE [Updatedata]", File.ReadAllText("C:\Vista.LOG"))
    End Sub

    <Fact>
    Public Sub UpdateData_BringsTheHeadOfficeDataIn_AfterTheDistributorsLogin()
        Dim stFile As String = Prepare(CUSTOMER_ROWS)
        ' The backup goes to a folder under the program's start-up path, named by day, month and
        ' year without leading zeros. Deleting cust.dat first means its presence afterwards proves
        ' this update wrote it.
        Dim stBackup As String = Path.Combine(Application.StartupPath, "Vista-BackUp" & Now.Day & "_" & Now.Month & "_" & Now.Year, "cust.dat")
        File.Delete(stBackup)
        Dim listed As New List(Of String)
        ' Five pairs, in this order: a blank name; a blank serial, where a single space counts as
        ' blank; an unlisted distributor; Italy's serial given for Spain; then the right serial
        ' S-111. Each failure's message is checked below in the same order.
        Update(stFile, Login(listed, "", "", "D001 - Spain", " ", "D009 - Peru", "S-111", "D001 - Spain", "I-222", "D001 - Spain", "S-111"))
        ' The dialog lists each distributor as CodeNo - Country.
        Assert.Equal({"D001 - Spain", "D02 - Italy"}, listed)
        Assert.Equal({"Distributer cannot be blank.", "Password cannot be blank.", "The distributer is not in list!", "The password for this distributer is wrong!",
                      "Update data completed successfully!"}, ui.Messages)
        Assert.True(File.Exists(stBackup))
        Dim Q As Func(Of String, String) = Function(stQuery) String.Join(";", Ui.Rows("cust", stQuery))
        ' Contact 1 stays the customer's own. The head office's contact is matched by company to
        ' the customer's SerNum 2 and marked Client false, not added as a new row.
        Assert.Equal("1|Local|True;2|Northwind Displays Inc.|False", Q("SELECT SerNum, Company, Client FROM tbl_cntContacts ORDER BY SerNum"))
        ' SerNum 2's address Old st is replaced by the head office's, while SerNum 1's address
        ' stays.
        Assert.Equal("1|Local st;2|Main St 1", Q("SELECT SerNum, Street FROM tbl_cntAddresses ORDER BY SerNum"))
        ' The items are the grabbed ones: the customer's I9 is gone, I1 has Cost 0, and the
        ' supplier row is as grabbed, with ContactID 1.
        Assert.Equal("I1|0;I1|1|0", Q("SELECT ItemNo, Cost FROM tbl_pdcItems") & ";" & Q("SELECT * FROM tbl_pdcItemsSuppliers"))
        ' C1 keeps the customer's title and its own item I9. Only the missing C2 and its row C2|I1
        ' arrive, not the head office's C1|I1.
        Assert.Equal("C1|Chair set local;C2|Table set;C1|I9;C2|I1", Q("SELECT * FROM tbl_pdcCommon ORDER BY CProductNo") & ";" & Q("SELECT CProductNo, ItemNo FROM tbl_pdcCommonItems ORDER BY ID"))
        Assert.Equal("1|Wood;cm|1", Q("SELECT * FROM tbl_pdcFinishList") & ";" & Q("SELECT * FROM tbl_pdcLengthUnits"))
        ' The price list index is not touched: lists 1, 3 and 8 stay.
        Assert.Equal("1|DEFAULT;3|Recommended;8|Distributers", Q("SELECT * FROM tbl_pclIndex ORDER BY ID"))
        ' List 1 keeps the customer's I9 at 1. Recommended (3) takes the grabbed list 0 (I1 at 20)
        ' in place of its own row. The customer's Distributers list 8 takes list 5, the list of
        ' D001 who logged in (I1 at 18).
        Assert.Equal("1|I9|1;3|I1|20;8|I1|18", Q("SELECT * FROM tbl_pclItems ORDER BY pclID"))
        ' List 3 gets C2 at 50 from list 0. List 8 keeps its C1 at 30 and gains C2 at 45 from list
        ' 5, while list 5's C1 at 35 is not taken.
        Assert.Equal("3|C2|50;8|C1|30;8|C2|45", Q("SELECT * FROM tbl_pclProducts ORDER BY pclID, ProductNo"))
        ' Ico1 and the logo come from the head office. CompanyTitle1 stays the customer's, and the
        ' head office's CompanyTitle1 value HQ lands in CompanyTitle2.
        Assert.Equal("h1|HQLOGO|Mine|HQ", Q("SELECT Ico1, Logo, CompanyTitle1, CompanyTitle2 FROM tblIcons"))
        ' Special-D takes the head office's 30 days and Hide true, and SECRET1 takes the head
        ' office's value.
        Assert.Equal("Special-D|30|True;SECRET1|s3cr3t", Q("SELECT * FROM tblPayment") & ";" & Q("SELECT * FROM tblProperties"))
        ' The foreign key on tbl_pclItems survives the update.
        Assert.Equal("FK_tbl_pclItems_tbl_pclIndex", Q("SELECT name FROM sysobjects WHERE xtype = 'F'"))
        ' The restored Updatedata database is dropped once the update ends.
        Assert.Empty(Ui.Rows("master", "SELECT * FROM sysdatabases WHERE name = 'Updatedata'"))
    End Sub

    <Fact>
    Public Sub DistributorLogin_CancelEndsTheUpdate_LeavingTheDatabase()
        Dim stFile As String = Prepare(CUSTOMER_ROWS)
        ' tbl_pclItems is captured first so the cancel can be shown to change nothing.
        Dim before As String = String.Join(";", Ui.Rows("cust", "SELECT * FROM tbl_pclItems"))
        ' A Nothing name makes Login press btnCancel.
        Update(stFile, Login(New List(Of String), Nothing, Nothing))
        Assert.Equal({"Update data was canceled!"}, ui.Messages)
        Assert.Equal(before, String.Join(";", Ui.Rows("cust", "SELECT * FROM tbl_pclItems")))
        ' Cancelling still drops Updatedata.
        Assert.Empty(Ui.Rows("master", "SELECT * FROM sysdatabases WHERE name = 'Updatedata'"))
    End Sub

    ''' <summary>Without the supplier card the customer gets it after its highest SerNum; a failing step rolls the whole script back; without the catalog the update ends in its error.</summary>
    <Fact>
    Public Sub UpdateData_AddsAMissingCardAfterTheLastSerNum_AndRollsBackOnAnError()
        ' This customer has only contact 6 and no price lists.
        Dim stFile As String = Prepare("INSERT INTO tbl_cntContacts (SerNum, Company) VALUES (6, 'Local')")
        Update(stFile, Login(New List(Of String), "D02 - Italy", "I-222"))
        Assert.Equal({"Update data completed successfully!"}, ui.Messages)
        ' The head office's contact is not found by company, so it is added as 7, one past the
        ' highest SerNum 6.
        Assert.Equal({"6|Local", "7|Northwind Displays Inc."}, Ui.Rows("cust", "SELECT SerNum, Company FROM tbl_cntContacts ORDER BY SerNum"))
        ' With no customer price lists, lists 0 and 1 arrive as grabbed. Of the distributor lists
        ' only 6 arrives, the list of D02 who logged in.
        Assert.Equal({"0|I1|20", "1|I1|20", "6|I1|17"}, Ui.Rows("cust", "SELECT * FROM tbl_pclItems ORDER BY pclID"))

        ' tblProperties is rebuilt with a NOT NULL column Extra that the grabbed rows cannot fill,
        ' so its insert fails during the second update.
        Ui.Script("cust", "CREATE TABLE tblStop (ID int NULL)" & Ui.GO & "DROP TABLE tblProperties" & Ui.GO & "CREATE TABLE tblProperties (prpName nvarchar (20) NOT NULL, Extra int NOT NULL)")
        Update(stFile, Login(New List(Of String), "D02 - Italy", "I-222"))
        Assert.Equal({"There were errors on updating your data-file recorded in C:\errors.LOG"}, ui.Messages)
        ' The contacts are unchanged from the first update.
        Assert.Equal({"6|Local", "7|Northwind Displays Inc."}, Ui.Rows("cust", "SELECT SerNum, Company FROM tbl_cntContacts ORDER BY SerNum"))
        ' The error log names the failing statement. It is read as C:\Errors.log while the message
        ' says C:\errors.LOG; these are the same file because Windows file names ignore case.
        Assert.Contains("Error when executing ""INSERT INTO cust..tblProperties", File.ReadAllText("C:\Errors.log"))

        ' Dropping the catalog database DataStruct makes the third update end in its error.
        Ui.Script("master", "DROP DATABASE DataStruct")
        Update(stFile, Login(New List(Of String), "D02 - Italy", "I-222"))
        ' The test does not fix the full text of the DataStruct error, so any message naming
        ' DataStruct is reduced to that word before comparing.
        Assert.Equal({"DataStruct", "There were errors on updating your data-file recorded in C:\errors.LOG"}, ui.Messages.Select(Function(m) If(m.Contains("DataStruct"), "DataStruct", m)))
        ' Even after that error, Updatedata is dropped.
        Assert.Empty(Ui.Rows("master", "SELECT * FROM sysdatabases WHERE name = 'Updatedata'"))
    End Sub
End Class
