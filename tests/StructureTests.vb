''' <summary>Grab structure into the DataStruct catalog, and Update structure from its DataStruct.dat.</summary>
<Collection("ui")>
Public Class StructureTests
    Private ReadOnly ui As New Ui

    ''' <summary>The head office's database: identity, defaults, nulls, char lengths, keys, indexes, a cascading relation, a trigger, a view, a procedure.</summary>
    Private Const HEAD As String =
        "CREATE TABLE tblCustomers (ID int IDENTITY (1,1) NOT NULL, Name nvarchar (40) NOT NULL, City nvarchar (30) NULL DEFAULT ('Paris'), Active bit NOT NULL DEFAULT (1))" & Ui.GO &
        "ALTER TABLE tblCustomers ADD CONSTRAINT PK_tblCustomers PRIMARY KEY (ID)" & Ui.GO &
        "CREATE UNIQUE INDEX IX_Name ON tblCustomers (Name)" & Ui.GO &
        "CREATE TABLE tblOrders (ID int IDENTITY (10,5) NOT NULL, CustomerID int NOT NULL, Code char (6) NULL, Qty int NULL DEFAULT (0))" & Ui.GO &
        "ALTER TABLE tblOrders ADD CONSTRAINT PK_tblOrders PRIMARY KEY (ID)" & Ui.GO &
        "CREATE INDEX IX_CodeCustomer ON tblOrders (Code, CustomerID)" & Ui.GO &
        "ALTER TABLE tblOrders ADD CONSTRAINT FK_tblOrders_tblCustomers FOREIGN KEY (CustomerID) REFERENCES tblCustomers (ID) ON DELETE CASCADE" & Ui.GO &
        "CREATE TABLE tblProducts (ProductNo nvarchar (10) NOT NULL, Title nvarchar (50) NULL)" & Ui.GO &
        "CREATE INDEX IX_Title ON tblProducts (Title)" & Ui.GO &
        "CREATE TRIGGER trOrders ON tblOrders FOR INSERT AS UPDATE tblOrders SET Code = 'NEW' WHERE Code IS NULL" & Ui.GO &
        "CREATE VIEW tblvBigOrders AS SELECT ID, Qty FROM tblOrders WHERE Qty > 10 AND Code <> 'it''s'" & Ui.GO &
        "CREATE PROCEDURE spCountOrders AS SELECT COUNT(*) FROM tblOrders WHERE Code = 'A'" & Ui.GO &
        "INSERT INTO tblCustomers (Name) VALUES ('Ada')"

    ''' <summary>A customer's older database: tblOrders missing, tblOld extra, Name shorter (rebuilt, with rows), IX_Title missing, IX_Extra extra.</summary>
    Private Const CUSTOMER As String =
        "CREATE TABLE tblCustomers (ID int IDENTITY (1,1) NOT NULL, Name nvarchar (20) NOT NULL, City nvarchar (30) NULL DEFAULT ('Paris'), Active bit NOT NULL DEFAULT (1))" & Ui.GO &
        "ALTER TABLE tblCustomers ADD CONSTRAINT PK_tblCustomers PRIMARY KEY (ID)" & Ui.GO &
        "SET IDENTITY_INSERT tblCustomers ON" & Ui.GO &
        "INSERT INTO tblCustomers (ID, Name, City) VALUES (3, 'Bea', 'Rome')" & Ui.GO &
        "INSERT INTO tblCustomers (ID, Name, City) VALUES (7, 'Cy', NULL)" & Ui.GO &
        "SET IDENTITY_INSERT tblCustomers OFF" & Ui.GO &
        "CREATE TABLE tblProducts (ProductNo nvarchar (10) NOT NULL, Title nvarchar (50) NULL)" & Ui.GO &
        "CREATE INDEX IX_Extra ON tblProducts (ProductNo)" & Ui.GO &
        "INSERT INTO tblProducts (ProductNo, Title) VALUES ('P1', 'Desk')" & Ui.GO &
        "CREATE TABLE tblOld (ID int NULL)"

    ''' <summary>
    ''' head is the template database that gets grabbed and cust is the older database that gets
    ''' updated; the catalog must exist first, because a grab without it writes no file.
    ''' </summary>
    Private Sub MakeDatabases()
        Ui.MakeCatalog()
        Ui.Script("master", "CREATE DATABASE head" & Ui.GO & "CREATE DATABASE cust")
        Ui.Script("head", HEAD)
        Ui.Script("cust", CUSTOMER)
    End Sub

    ''' <summary>
    ''' Each grab reads head and writes into stOut; Update later reads DataStruct.dat from that same
    ''' folder, so the two calls must get the same path.
    ''' </summary>
    Private Sub Grab(ByVal stOut As String)
        ui.Run(Sub() ui.GrabStructure("head", stOut))
    End Sub

    <Fact>
    Public Sub GrabStructure_FillsTheCatalogFromTheDatabase_AndExportsIt()
        MakeDatabases()
        ' Notes has no tbl prefix, and the asserts below expect neither it nor its foreign key to
        ' appear in the catalog.
        Ui.Script("head", "CREATE TABLE Notes (CustomerID int NULL)" & Ui.GO & "ALTER TABLE Notes ADD CONSTRAINT FK_Notes FOREIGN KEY (CustomerID) REFERENCES tblCustomers (ID)")
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Grab(stOut)
        ' Grabbing twice with no messages and no duplicate catalog rows shows that a second grab
        ' replaces the first rather than adding to it.
        Grab(stOut)
        Assert.Empty(ui.Messages)
        Assert.True(File.Exists(Path.Combine(stOut, "DataStruct.dat")))
        Assert.Contains("INSERT INTO DataStruct..tblTables", File.ReadAllText("C:\Vista.LOG"))
        Assert.Equal({"tblCustomers", "tblOrders", "tblProducts"}, Ui.Rows("DataStruct", "SELECT TableName FROM tblTables ORDER BY TableName"))
        ' Rows list the selected columns joined by |, empty where NULL. IDENTITY (10,5) gives seed
        ' 10 and step 5, only char (6) fills Len, and the default keeps its parentheses as (0).
        Assert.Equal({"ID|int||False||True|10|5", "CustomerID|int||False||False||", "Code|char||True|6|False||", "Qty|int|(0)|True||False||"},
                     Ui.Rows("DataStruct", "SELECT FieldName, FieldType, [Default], AllowNulls, Len, [Identity], IdentitySeed, IdentityIncr FROM tblFields f " &
                             "INNER JOIN tblTables t ON t.ID = f.TableID WHERE t.TableName = 'tblOrders' ORDER BY f.ID"))
        ' Len for nvarchar (40) is 40 characters, and City's default is stored as ('Paris') with
        ' its quotes.
        Assert.Equal("Name|nvarchar|40|('Paris')", Ui.Rows("DataStruct", "SELECT f.FieldName, f.FieldType, f.Len, c.[Default] FROM tblFields f INNER JOIN tblFields c ON c.TableID = f.TableID AND c.FieldName = 'City' WHERE f.FieldName = 'Name'").Single())
        ' A composite index gives one row per column, numbered by SerNum in key order, so Code is
        ' 1 and CustomerID is 2. Primary keys are stored as both primary and unique, while IX_Name
        ' is unique only.
        Assert.Equal({"IX_CodeCustomer|False|False|Code|1", "IX_CodeCustomer|False|False|CustomerID|2", "IX_Name|False|True|Name|1",
                      "IX_Title|False|False|Title|1", "PK_tblCustomers|True|True|ID|1", "PK_tblOrders|True|True|ID|1"},
                     Ui.Rows("DataStruct", "SELECT i.Name, i.[Primary], i.[Unique], f.FieldName, d.SerNum FROM tblIndexes i INNER JOIN tblIndexDetails d ON d.IndexID = i.ID AND d.TableID = i.TableID " &
                             "INNER JOIN tblFields f ON f.TableID = d.TableID AND f.ID = d.ColumnID ORDER BY i.Name, d.SerNum"))
        Assert.Equal({"trOrders|CREATE TRIGGER trOrders ON tblOrders FOR INSERT AS UPDATE tblOrders SET Code = 'NEW' WHERE Code IS NULL"}, Ui.Rows("DataStruct", "SELECT Name, [SQL] FROM tblTriggers"))
        Assert.Equal({"tblvBigOrders|CREATE VIEW tblvBigOrders AS SELECT ID, Qty FROM tblOrders WHERE Qty > 10 AND Code <> 'it''s'"}, Ui.Rows("DataStruct", "SELECT Name, [SQL] FROM tblViews"))
        Assert.Equal({"spCountOrders|CREATE PROCEDURE spCountOrders AS SELECT COUNT(*) FROM tblOrders WHERE Code = 'A'"}, Ui.Rows("DataStruct", "SELECT Name, [SQL] FROM tblProcedures"))
        ' ON DELETE CASCADE gives CascadeDelete True. With no ON UPDATE clause, CascadeUpdate is
        ' False, and PTable is the referencing table tblOrders.
        Assert.Equal({"FK_tblOrders_tblCustomers|tblOrders|tblCustomers|CustomerID|ID|True|False|1"},
                     Ui.Rows("DataStruct", "SELECT Name, PTable, FTable, PField, FField, CascadeDelete, CascadeUpdate, SerNum FROM qryRelationsDetails"))
        ' Exactly one detail row: FK_Notes was left out and the second grab added no copy.
        Assert.Equal({"1"}, Ui.Rows("DataStruct", "SELECT COUNT(*) FROM tblRelationDetails"))
    End Sub

    <Fact>
    Public Sub GrabStructure_WithoutTheCatalogReadsNothing()
        ' No catalog is made here, so the grab must produce no DataStruct.dat.
        Ui.Script("master", "CREATE DATABASE head")
        Ui.Script("head", HEAD)
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Grab(stOut)
        Assert.False(File.Exists(Path.Combine(stOut, "DataStruct.dat")))
    End Sub
    ''' <summary>What a database holds, as the catalog shows it: tables, columns, indexes with their keys, relations and the text of triggers, views and procedures.</summary>
    Private Shared Function Shape(ByVal stDatabase As String) As List(Of String)
        ' Only names, types and texts are selected, never object ids, so two databases built
        ' separately can compare equal row by row. Each query sorts by name so that row order does
        ' not depend on creation order.
        Dim result As List(Of String) = Ui.Rows(stDatabase, "SELECT o.name, c.name, c.xtype, c.prec, c.isnullable, c.status, i.COLUMN_DEFAULT FROM sysobjects o INNER JOIN syscolumns c ON c.id = o.id " &
                                               "LEFT JOIN INFORMATION_SCHEMA.COLUMNS i ON i.TABLE_NAME = o.name AND i.COLUMN_NAME = c.name WHERE o.xtype = 'U' ORDER BY o.name, c.colid")
        result.AddRange(Ui.Rows(stDatabase, "SELECT o.name, x.name, x.status, c.name, k.keyno FROM sysindexes x INNER JOIN sysobjects o ON o.id = x.id INNER JOIN sysindexkeys k ON k.id = x.id AND k.indid = x.indid " &
                                           "INNER JOIN syscolumns c ON c.id = k.id AND c.colid = k.colid ORDER BY o.name, x.name, k.keyno"))
        ' DELETE_RULE tells a cascading relation from one with no action, so a relation rebuilt
        ' without its cascade would change the shape.
        result.AddRange(Ui.Rows(stDatabase, "SELECT f.name, p.name, r.name, k.keyno, rc.DELETE_RULE FROM sysforeignkeys k INNER JOIN sysobjects f ON f.id = k.constid INNER JOIN sysobjects p ON p.id = k.fkeyid " &
                                           "INNER JOIN sysobjects r ON r.id = k.rkeyid INNER JOIN INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc ON rc.CONSTRAINT_NAME = f.name ORDER BY f.name, k.keyno"))
        ' Each syscomments chunk is a separate row in colid order, so a long text split
        ' differently would also change the shape.
        result.AddRange(Ui.Rows(stDatabase, "SELECT o.name, o.xtype, c.colid, c.text FROM sysobjects o INNER JOIN syscomments c ON c.id = o.id ORDER BY o.name, c.colid"))
        Return result
    End Function

    ''' <summary>
    ''' The update runs in "Distributed" mode against cust, from the Update data tab, using the
    ''' structure file grabbed into stOut.
    ''' </summary>
    Private Sub Update(ByVal stOut As String)
        ui.Run(Sub()
                   ui.Connect("cust")
                   ui.Tab("tabMigrateData")
                   ui.Type("txt_migStructPath", Path.Combine(stOut, "DataStruct.dat"))
                   ui.Click("cmdMigrateStruct")
               End Sub, "Distributed")
    End Sub

    <Fact>
    Public Sub UpdateStructure_MakesTheCustomerDatabaseLikeTheTemplate_KeepingItsRows()
        MakeDatabases()
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Grab(stOut)
        ' The dated backup is deleted first, so the File.Exists check below proves this run wrote
        ' it.
        Dim stBackup As String = Path.Combine(Application.StartupPath, "Vista-BackUp" & Now.Day & "_" & Now.Month & "_" & Now.Year, "cust.dat")
        File.Delete(stBackup)
        Update(stOut)
        Assert.Equal({"Update data completed successfully!"}, ui.Messages)
        ' Equal shapes mean tblOrders was added, tblOld dropped, Name widened from 20 to 40,
        ' IX_Title added and IX_Extra removed.
        Assert.Equal(Shape("head"), Shape("cust"))
        ' The rebuilt table keeps IDs 3 and 7. Cy's City stays NULL instead of taking the Paris
        ' default, and Active is filled by its default of 1.
        Assert.Equal({"3|Bea|Rome|True", "7|Cy||True"}, Ui.Rows("cust", "SELECT ID, Name, City, Active FROM tblCustomers ORDER BY ID"))
        Assert.Equal({"P1|Desk"}, Ui.Rows("cust", "SELECT * FROM tblProducts"))
        Ui.Script("cust", "INSERT INTO tblCustomers (Name) VALUES ('Dan')")
        ' The identity continues from the highest kept ID, so 7 plus a step of 1 gives 8, and the
        ' omitted City takes the default Paris.
        Assert.Equal("8|Paris", Ui.Rows("cust", "SELECT ID, City FROM tblCustomers WHERE Name = 'Dan'").Single())
        Assert.True(File.Exists(stBackup))
        ' Restoring the backup under another name and listing its tables, tblOld among them, shows
        ' that the backup was taken before any change.
        Ui.Script("master", "RESTORE DATABASE [before] FROM DISK = '" & stBackup & "' WITH MOVE 'cust_dat' TO '" & Path.Combine(ui.Dir, "before.mdf") & "', MOVE 'cust_log' TO '" & Path.Combine(ui.Dir, "before.ldf") & "'")
        Assert.Equal({"tblCustomers", "tblOld", "tblProducts"}, Ui.Rows("before", "SELECT name FROM sysobjects WHERE xtype = 'U' ORDER BY name"))
    End Sub

    <Fact>
    Public Sub UpdateStructure_RollsEverythingBackWhenAStepFails_AndNeedsItsFile()
        Ui.MakeCatalog()
        Ui.Script("master", "CREATE DATABASE head" & Ui.GO & "CREATE DATABASE cust")
        ' City becomes NOT NULL without a default, so copying Cy's NULL City into tmp_tblCustomers
        ' fails partway through the update.
        Ui.Script("head", HEAD.Replace("City nvarchar (30) NULL DEFAULT ('Paris')", "City nvarchar (30) NOT NULL").Replace("(Name) VALUES ('Ada')", "(Name, City) VALUES ('Ada', 'Oslo')"))
        Ui.Script("cust", CUSTOMER)
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Grab(stOut)
        Dim before As List(Of String) = Shape("cust")
        Update(stOut)
        Assert.Equal({"There were errors on updating your data-file recorded in C:\errors.LOG"}, ui.Messages)
        ' The shape is identical to before, so the steps that ran ahead of the failing copy were
        ' undone as well.
        Assert.Equal(before, Shape("cust"))
        ' Windows file names ignore case, so C:\Errors.log is the file named in the message.
        Assert.Contains("Error when executing ""INSERT INTO tmp_tblCustomers", File.ReadAllText("C:\Errors.log"))
        ui.Messages.Clear()
        ' A folder with no DataStruct.dat must give a message naming the full path that was looked
        ' for.
        Update(Path.Combine(ui.Dir, "nowhere"))
        Assert.Equal({"Couldn't find update structure file: '" & Path.Combine(ui.Dir, "nowhere", "DataStruct.dat") & "'"}, ui.Messages)
    End Sub

    ''' <summary>A relation over two columns becomes one constraint; a procedure longer than one syscomments row is joined into one; indexes of one name on two tables stay apart.</summary>
    <Fact>
    Public Sub UpdateStructure_JoinsRelationColumnsAndProcedureChunks()
        Ui.MakeCatalog()
        Ui.Script("master", "CREATE DATABASE head" & Ui.GO & "CREATE DATABASE cust")
        ' The 5000 x characters exceed one syscomments text row of 4000 characters, so spLong is
        ' stored in two chunks, as asserted below.
        Dim stLong As String = "CREATE PROCEDURE spLong AS SELECT '" & New String("x"c, 5000) & "' AS A, 'it''s' AS B"
        Ui.Script("head", "CREATE TABLE tblA (K1 int NOT NULL, K2 int NOT NULL)" & Ui.GO & "ALTER TABLE tblA ADD CONSTRAINT PK_tblA PRIMARY KEY (K1, K2)" & Ui.GO &
                  "CREATE TABLE tblB (ID int NOT NULL, A1 int NULL, A2 int NULL)" & Ui.GO &
                  "ALTER TABLE tblB ADD CONSTRAINT FK_tblB_tblA FOREIGN KEY (A1, A2) REFERENCES tblA (K1, K2)" & Ui.GO & stLong & Ui.GO &
                  "CREATE INDEX IX_Same ON tblB (A2)" & Ui.GO & "CREATE TABLE tblC (X int NULL)" & Ui.GO & "CREATE INDEX IX_Same ON tblC (X)")
        Dim stOut As String = Path.Combine(ui.Dir, "out")
        Grab(stOut)
        ' spLong is the only object with text in head, so exactly two rows means it is split in
        ' two.
        Assert.Equal(2, Ui.Rows("head", "SELECT text FROM syscomments").Count)
        Update(stOut)
        Assert.Equal({"Update data completed successfully!"}, ui.Messages)
        ' A1 and A2 are columns 2 and 3 of tblB, after ID. They point at K1 and K2, columns 1 and
        ' 2 of tblA, under one constraint with keyno 1 and 2.
        Assert.Equal({"FK_tblB_tblA|2|1|1", "FK_tblB_tblA|3|2|2"}, Ui.Rows("cust", "SELECT o.name, k.fkey, k.rkey, k.keyno FROM sysforeignkeys k INNER JOIN sysobjects o ON o.id = k.constid ORDER BY k.keyno"))
        ' Joining the chunks in colid order must give back stLong exactly, including the doubled
        ' quote in 'it''s'.
        Assert.Equal(stLong, String.Join("", Ui.Rows("cust", "SELECT c.text FROM syscomments c INNER JOIN sysobjects o ON o.id = c.id WHERE o.name = 'spLong' ORDER BY c.colid")))
        ' Each table keeps its own IX_Same on its own column, rather than one index taking the
        ' place of the other.
        Assert.Equal({"tblB|A2", "tblC|X"}, Ui.Rows("cust", "SELECT o.name, c.name FROM sysindexes x INNER JOIN sysobjects o ON o.id = x.id INNER JOIN sysindexkeys k ON k.id = x.id AND k.indid = x.indid " &
                                                   "INNER JOIN syscolumns c ON c.id = k.id AND c.colid = k.colid WHERE x.name = 'IX_Same' ORDER BY o.name"))
    End Sub
End Class
