''' <summary>Copy access data, from a real Access file (the npm package mdb's test/fruit.mdb, its tables renamed to tbl names).</summary>
<Collection("ui")>
Public Class AccessTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test drives its own Ui and
    ''' writes into its own Dir.
    ''' </summary>
    Private ReadOnly ui As New Ui

    ''' <summary>
    ''' Runs a command in stDir and fails the test unless the exit code is 0. Standard output is
    ''' read to its end before WaitForExit, so a child that writes a lot cannot block on a full
    ''' pipe.
    ''' </summary>
    Private Sub Shell(ByVal stCommand As String, ByVal stArgs As String, ByVal stDir As String)
        Dim psi As New ProcessStartInfo(stCommand, stArgs) With {.WorkingDirectory = stDir, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>fruit.mdb with "Fruit Salad", "Muffin/Bread" and the table Fruit renamed, in place, to names of the same length.</summary>
    Private Function AccessFile() As String
        Dim stPackage As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mdb-0.1.0.tgz")
        ' The packed tarball is kept beside the test binaries, so npm runs only when it is
        ' missing. tar then unpacks it into ui.Dir, where the file sits at package/test/fruit.mdb.
        If Not File.Exists(stPackage) Then Shell("npm", "pack mdb@0.1.0 --silent", AppDomain.CurrentDomain.BaseDirectory)
        Shell("tar", "xzf """ & stPackage & """", ui.Dir)
        ' Code page 28591 maps each byte to one char and back unchanged. The string edits below
        ' therefore act on the raw file bytes, and every byte they don't touch is written back as
        ' it was read.
        Dim latin As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Dim stBytes As String = latin.GetString(File.ReadAllBytes(Path.Combine(ui.Dir, "package", "test", "fruit.mdb")))
        ' Each new name has the length of the old one (11 chars for the salad table, 12 for the
        ' muffin one, 5 for Fruit), so no offset inside the file moves.
        For Each pair As String() In {New String() {"Fruit Salad", "tblFrtSalad"}, New String() {"Muffin/Bread", "tblMuffinBrd"}}
            stBytes = stBytes.Replace(pair(0), pair(1))
            ' Each name is replaced in its one-byte form and in its UTF-16LE form, the latter
            ' turned into a Latin-1 string of the same bytes, so a copy stored either way is
            ' caught.
            stBytes = stBytes.Replace(latin.GetString(Text.Encoding.Unicode.GetBytes(pair(0))), latin.GetString(Text.Encoding.Unicode.GetBytes(pair(1))))
        Next
        ' &HEA2A: the name in table Fruit's row of MSysObjects; its column Fruit keeps its name.
        stBytes = stBytes.Remove(&HEA2A, 10).Insert(&HEA2A, latin.GetString(Text.Encoding.Unicode.GetBytes("tblFr")))
        Dim stFile As String = Path.Combine(ui.Dir, "Vistadata.mdb")
        File.WriteAllBytes(stFile, latin.GetBytes(stBytes))
        Return stFile
    End Function

    <Fact>
    Public Sub CopyAccessData_RefillsTheTblTablesBothSidesHave_AfterTheWarning()
        Dim stFile As String = AccessFile()
        Ui.MakeCatalog()
        Ui.Script("master", "CREATE DATABASE shop")
        ' shop mirrors Access tables with the differences the copy must handle: tblFrtSalad has an
        ' extra column Extra with default 7 and an old row, and tblFr has the identity column
        ' Fiber. Fruit lacks the tbl prefix, and tblServings holds a foreign key onto tblBowls.
        Ui.Script("shop", "CREATE TABLE tblFrtSalad (Fruit nvarchar (50) NULL, Extra int NULL DEFAULT (7))" & Ui.GO & "INSERT INTO tblFrtSalad VALUES ('Durian', 1)" & Ui.GO &
                  "CREATE TABLE tblFr (Fruit nvarchar (50) NOT NULL, Fiber int IDENTITY (1,1) NOT NULL, Sugar int NULL)" & Ui.GO & "INSERT INTO tblFr (Fruit, Sugar) VALUES ('Durian', 5)" & Ui.GO &
                  "CREATE TABLE Fruit (Fruit nvarchar (50) NULL)" & Ui.GO & "INSERT INTO Fruit VALUES ('Mango')" & Ui.GO &
                  "CREATE TABLE tblBowls (ID int NOT NULL)" & Ui.GO & "ALTER TABLE tblBowls ADD CONSTRAINT PK_tblBowls PRIMARY KEY (ID)" & Ui.GO &
                  "CREATE TABLE tblServings (BowlID int NULL)" & Ui.GO & "ALTER TABLE tblServings ADD CONSTRAINT FK_tblServings_tblBowls FOREIGN KEY (BowlID) REFERENCES tblBowls (ID)")
        ' A file that exists but is not a database, for the failure at the fifth click.
        File.WriteAllText(Path.Combine(ui.Dir, "x.mdb"), "not an Access file")
        ' One answer is queued per warning, in order. The first click is refused and the next four
        ' are accepted, which matches the five warnings expected below.
        ui.Answer(Ui.Press(DialogResult.No), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.Yes))
        Dim stLog As String = ""
        ui.Run(Sub()
                   ui.GrabStructure("shop", Path.Combine(ui.Dir, "out"))
                   ui.Tab("tabCopyData")
                   ui.Type("txt_cpyDataPath", stFile)
                   ui.Click("cmdCopyData")
                   ' The refused first click must leave shop's old row in place.
                   Assert.Equal({"Durian|1"}, Ui.Rows("shop", "SELECT * FROM tblFrtSalad"))
                   ui.Click("cmdCopyData")
                   ' The log is read right after the one run that completes, before later clicks
                   ' add to it, for the order checks at the end.
                   stLog = File.ReadAllText("C:\Vista.LOG")
                   ' A table that only shop has, with a NOT NULL column. The third click then
                   ' shows the warning and nothing else, and the table is still listed at the end.
                   Ui.Script("shop", "CREATE TABLE tblMuffinBrd (fruit nvarchar (50) NULL, Must int NOT NULL)")
                   ui.Click("cmdCopyData")
                   ui.Type("txt_cpyDataPath", Path.Combine(ui.Dir, "none.mdb"))
                   ui.Click("cmdCopyData")
                   ui.Type("txt_cpyDataPath", Path.Combine(ui.Dir, "x.mdb"))
                   ui.Click("cmdCopyData")
                   ' The connection test shows the program still works after the failed copies.
                   ui.Click("cmdTestConnection")
               End Sub)
        Dim stWarning As String = "Warning!" & vbCrLf & "Old data will be lost!" & vbCrLf & "Would you wish to continue?"
        ' Messages in click order: a refused warning; a warning and the success message; a warning
        ' alone for the third click; a warning, then the missing file; a warning, then the tool's
        ' error for x.mdb; finally the connection test.
        Assert.Equal({stWarning, stWarning, "Copy data from Access to SQL server completed successfully!", stWarning, stWarning,
                      "Couldn't find data file: '" & Path.Combine(ui.Dir, "none.mdb") & "'", stWarning, "mdb-tables: Couldn't open database." & vbLf, "Connected successfully"}, ui.Messages)
        Dim fruit As List(Of String) = Ui.Rows("shop", "SELECT Fruit, Extra FROM tblFrtSalad ORDER BY Fruit")
        ' The 18 rows all come from Access and Durian is gone. Extra is 7 in every row because the
        ' copy leaves that column to its default, and a value holding a comma, such as the red
        ' grapefruit, survives whole.
        Assert.Equal(18, fruit.Count)
        Assert.Equal("Apple|7", fruit(0))
        Assert.Contains("Grapefruit, Red|7", fruit)
        ' Access values land in the identity column Fiber (2 for Apple), which needs the
        ' IDENTITY_INSERT switch checked at the end; there are 37 rows in all.
        Assert.Equal({"Apple|2|12", "Apricot|2|8"}, Ui.Rows("shop", "SELECT * FROM tblFr ORDER BY Fruit").Take(2))
        Assert.Equal(37, Ui.Rows("shop", "SELECT * FROM tblFr").Count)
        ' Fruit lacks the tbl prefix, so its row survives.
        Assert.Equal({"Mango"}, Ui.Rows("shop", "SELECT * FROM Fruit"))
        ' The copy neither added nor dropped any tbl table.
        Assert.Equal({"tblBowls", "tblFr", "tblFrtSalad", "tblMuffinBrd", "tblServings"}, Ui.Rows("shop", "SELECT name FROM sysobjects WHERE xtype = 'U' AND name LIKE 'tbl%' ORDER BY name"))
        Assert.Equal({"FK_tblServings_tblBowls"}, Ui.Rows("shop", "SELECT name FROM sysobjects WHERE xtype = 'F'"))
        ' The foreign key is dropped before the refill and added back after it, as the log order
        ' shows, so it still exists at the end.
        Assert.True(stLog.IndexOf("DROP CONSTRAINT FK_tblServings_tblBowls") < stLog.IndexOf("ADD CONSTRAINT FK_tblServings_tblBowls"))
        Assert.True(stLog.IndexOf("SET IDENTITY_INSERT tblFr ON") < stLog.IndexOf("INSERT INTO tblFr (") AndAlso stLog.IndexOf("INSERT INTO tblFr (") < stLog.IndexOf("SET IDENTITY_INSERT tblFr OFF"))
    End Sub
End Class
