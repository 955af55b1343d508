''' <summary>
''' Builds and runs SQL Server administration commands over an ADO connection: connection strings,
''' Jet linked servers, logins, and database create, drop, backup and restore. The database-level
''' routines switch the connection to master and look up the server's data directory through
''' GetServerDir. They then issue their statements, close and reopen the connection, and restore the
''' previous default database. The table and relation routines only read schema descriptions and
''' queue statements on a clsExecution plan, leaving execution to the caller. Most quoted values
''' pass through SqlText, identifiers through SqlName and shell paths through ShellPath before being
''' concatenated.
''' </summary>
Module mdlUtils
    ''' <summary>
    ''' Registers stLink as a Jet linked server called stName and returns True only when both add
    ''' steps succeed.
    ''' </summary>
    Public Function utlLinkServer(ByRef m_cnn As ADODB.Connection, ByVal stName As String, ByVal stLink As String) As Boolean
        ' Any existing login mapping and linked server with the same name are dropped first, with
        ' errors ignored, so first-time linking and relinking both work.
        On Error Resume Next
        Dim stSQL As String
        stSQL = "sp_droplinkedsrvlogin '" & SqlText(stName) & "',null"
        Debug.Write(stSQL)
        m_cnn.Execute(stSQL)
        stSQL = "sp_dropserver  '" & SqlText(stName) & "'"
        Debug.Write(stSQL)
        m_cnn.Execute(stSQL)
        ' From here any failure jumps to L0 and the function returns False.
        On Error GoTo L0

        stSQL = "sp_addlinkedserver  @server =  '" & SqlText(stName) & "', @srvproduct ='" & SqlText(stName)
        stSQL = stSQL & "',@provider =  'Microsoft.Jet.OLEDB.4.0',@datasrc = '" & SqlText(stLink) & "'"

        Debug.Write(stSQL)
        m_cnn.Execute(stSQL)

        ' Passing NULL as the local login maps every local login to the remote user Admin with no
        ' password.
        stSQL = "sp_addlinkedsrvlogin '" & SqlText(stName) & "',  'false', NULL, 'Admin',Null "
        Debug.Write(stSQL)
        m_cnn.Execute(stSQL)
        utlLinkServer = True
        Exit Function
L0:
        utlLinkServer = False
    End Function

    ''' <summary>
    ''' Uses SQL Server authentication when a user is given and fLogged is True. Otherwise,
    ''' including when the user is empty, it uses Windows integrated security and ignores the user
    ''' and password.
    ''' </summary>
    Public Function utlConnectLine(ByVal stServer As String, ByVal stDatabase As String, ByVal stUser As String, ByVal stPassword As String, Optional ByVal fLogged As Boolean = True) As String
        If stUser <> "" And fLogged Then
            utlConnectLine = "Provider=SQLOLEDB;Data Source=" & stServer & ";Initial Catalog=" & stDatabase & _
                ";User ID=" & stUser & " ;Password=" & stPassword & _
                ";Persist Security Info=True; Initial Catalog=" & stDatabase & _
                ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=HTML;Use Encryption for Data=False;Tag with column collation when possible=False"
        Else
            utlConnectLine = "Provider=SQLOLEDB;Data Source=" & stServer & ";Initial Catalog=" & stDatabase & _
                ";Persist Security Info=False;Integrated Security=SSPI"
        End If
    End Function

    ''' <summary>
    ''' Returns an open connection, or Nothing when creating or opening it fails for any reason.
    ''' </summary>
    Public Function utlConnectDatabase(ByVal stConnectLink As String) As ADODB.Connection
        On Error GoTo L0
        utlConnectDatabase = New ADODB.Connection
        ' Zero timeouts make ADO wait without limit for the connection and for each command.
        utlConnectDatabase.ConnectionTimeout = 0
        utlConnectDatabase.CommandTimeout = 0
        utlConnectDatabase.Open(stConnectLink)

        Exit Function

L0:
        utlConnectDatabase = Nothing
    End Function

    ''' <summary>
    ''' Builds a CREATE TABLE from the column descriptions stored for stSource in DataStruct and
    ''' queues it on Execution under the name stTarget; nothing runs here.
    ''' </summary>
    Public Sub utlCreateTable(ByVal stSource As String, ByVal stTarget As String, ByRef cnn As ADODB.Connection, ByRef Execution As clsExecution)

        Dim rs As ADODB.Recordset

        Dim stCreateTab As String
        rs = cnn.Execute("SELECT f.*,t.TableName FROM DataStruct..tblFields As f LEFT JOIN DataStruct..tblTables As t ON f.TableID=t.ID WHERE t.TableName='" & SqlText(stSource) & "' ORDER BY f.ID")
        rs.MoveFirst()

        While Not rs.EOF
            Application.DoEvents()
            ' For a row with FieldName=Code, FieldType=varchar, Len=10 and AllowNulls=False, this
            ' step and the following ones append "[Code] varchar(10) NOT NULL ,".
            stCreateTab = stCreateTab & "[" & rs.Fields("FieldName").Value & "] " & rs.Fields("FieldType").Value
            ' InStr returns a nonzero position for char, varchar, nchar and nvarchar, so only
            ' those types get a length.
            If InStr(rs.Fields("FieldType").Value, "char") Then
                stCreateTab = stCreateTab & "(" & rs.Fields("Len").Value & ")"
            End If
            If Not rs.Fields("AllowNulls").Value Then
                stCreateTab = stCreateTab & " NOT"
            End If
            stCreateTab = stCreateTab & " NULL "
            ' The Default value is inserted as-is, so it must already be valid SQL expression
            ' text.
            If Not IsDBNull(rs.Fields("Default").Value) Then
                stCreateTab = stCreateTab & "DEFAULT " & rs.Fields("Default").Value & " "
            End If

            If rs.Fields("Identity").Value Then
                stCreateTab = stCreateTab & "IDENTITY (" & rs.Fields("IdentitySeed").Value & "," & rs.Fields("IdentityIncr").Value & ")"
            End If

            stCreateTab = stCreateTab & ","
            rs.MoveNext()
        End While

        ' Removes the trailing comma left by the last column.
        stCreateTab = Left(stCreateTab, Len(stCreateTab) - 1)
        Execution.AddPlan("CREATE TABLE " & stTarget & " (" & stCreateTab & ")", "Create new table " & stSource, False, 0)
    End Sub

    ''' <summary>
    ''' Queues an ALTER TABLE ... DROP CONSTRAINT for every foreign key (sysobjects type F) in the
    ''' current database, taking the table name from the parent object.
    ''' </summary>
    Public Sub utlDropRelations(ByRef m_cnn As ADODB.Connection, ByRef m_Execution As clsExecution)

        Dim rs As ADODB.Recordset
        rs = m_cnn.Execute("SELECT o.id,o.name,t.name as TableName FROM sysobjects o LEFT JOIN sysobjects t ON o.parent_obj=t.id WHERE o.type='F'")

        ' The True-flagged heading entry is added only when at least one foreign key exists.
        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Drop relations", "", True, 0)
            rs.MoveFirst()
        End If
        While Not rs.EOF

            Dim stName, stTable As String
            Application.DoEvents()
            stName = rs.Fields("Name").Value
            stTable = rs.Fields("TableName").Value
            m_Execution.AddPlan("ALTER TABLE " & stTable & " DROP CONSTRAINT " & stName, "Dropring relation " & stName, False, 0)
            rs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds foreign keys from DataStruct..qryRelationsDetails, where each row holds one column
    ''' pair; consecutive rows sharing a RelationID are merged into one multi-column constraint.
    ''' </summary>
    Public Sub utlCreateRelations(ByRef m_cnn As ADODB.Connection, ByRef m_Execution As clsExecution)

        Dim rs As ADODB.Recordset
        Dim Cascade, CascUp, LastRelation As Boolean
        Dim l_stName, l_stPTable, l_stFTable, l_stPField, l_stFField As String
        Dim RelationID As Long

        On Error GoTo L0

        ' Ordering by RelationID then SerNum keeps each relation's rows together and its column
        ' pairs in order, which the grouping below depends on.
        rs = m_cnn.Execute("SELECT * FROM DataStruct..qryRelationsDetails ORDER BY RelationID,SerNum")

        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Create Relations", "", True, 0)
            rs.MoveFirst()
        End If
        While Not rs.EOF
            Application.DoEvents()

            ' A new RelationID resets the name, tables, cascade flags and column lists for the
            ' next group.
            If RelationID <> rs.Fields("RelationID").Value Then
                l_stName = rs.Fields("Name").Value
                l_stPTable = rs.Fields("PTable").Value
                l_stFTable = rs.Fields("FTable").Value
                l_stPField = ""
                l_stFField = ""
                Cascade = rs.Fields("CascadeDelete").Value
                CascUp = rs.Fields("CascadeUpdate").Value
                RelationID = CLng(rs.Fields("RelationID").Value)
            End If
            l_stPField = l_stPField & "[" & rs.Fields("PField").Value & "],"
            l_stFField = l_stFField & "[" & rs.Fields("FField").Value & "],"
            rs.MoveNext()
            ' Checking the next row after MoveNext shows whether the current group has ended; EOF
            ' ends the last group.
            If rs.EOF Then
                LastRelation = True
            Else
                If RelationID <> rs.Fields("RelationID").Value Then
                    LastRelation = True
                End If
            End If
            ' For example, two rows of relation 5 with PField A and B and FField X and Y yield
            ' "[A],[B]" and "[X],[Y]" once the trailing commas are cut.
            If LastRelation Then
                l_stPField = Left(l_stPField, Len(l_stPField) - 1)
                l_stFField = Left(l_stFField, Len(l_stFField) - 1)
                m_Execution.AddPlan("ALTER TABLE " & l_stPTable & " WITH NOCHECK ADD CONSTRAINT " & l_stName & " FOREIGN KEY (" & l_stPField & _
                    ") REFERENCES " & l_stFTable & " (" & l_stFField & _
                    ") ON DELETE " & IIf(Cascade, "CASCADE ", "NO ACTION ") & "ON UPDATE " & IIf(CascUp, "CASCADE ", "NO ACTION "), _
                    "Add relation " & l_stName, False, 0)
                ' Cleared so the next group accumulates its columns before it is emitted.
                LastRelation = False
            End If
        End While
        Exit Sub
L0:
        ' Any error is raised again to the caller with its original number and description.
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Drops stDatabase and deletes its .mdf and .ldf files from the directory of the first file
    ''' that sp_helpfile reports in master.
    ''' </summary>
    Public Sub utlDropDatabase(ByRef m_cnn As ADODB.Connection, ByVal stDatabase As String)
        Dim stDefaultDB As String
        Dim stDir As String

        stDefaultDB = m_cnn.DefaultDatabase
        ' Switching to master lets the drop proceed even when stDatabase is the current database,
        ' and makes GetServerDir report master's directory.
        m_cnn.DefaultDatabase = "master"
        stDir = GetServerDir(m_cnn)

        ' Failures of the drop and the file deletions are ignored, so a missing database or file
        ' does not stop the reconnect.
        On Error Resume Next

        m_cnn.Execute("DROP DATABASE " & SqlName(stDatabase))

        Kill(stDir & "\" & stDatabase & ".mdf")
        Kill(stDir & "\" & stDatabase & ".ldf")

        On Error GoTo 0

        ' Open with an empty string reconnects using the connection's existing connection string;
        ' the saved default database is then restored if it differs.
        m_cnn.Close()
        m_cnn.Open("")
        If m_cnn.DefaultDatabase <> stDefaultDB Then
            m_cnn.DefaultDatabase = stDefaultDB
        End If

    End Sub

    ''' <summary>
    ''' Creates stDatabase with its data and log files in a folder named after it, under Location or
    ''' the server directory, and returns True on success.
    ''' </summary>
    Public Function utlCreateDatabase(ByRef m_cnn As ADODB.Connection, ByVal stDatabase As String, ByVal Overwrite As Boolean, Optional ByVal Location As String = "") As Boolean
        Dim stCreateDB As String
        Dim stCreateDir As String
        Dim stDefaultDB As String
        Dim stDir As String

        On Error GoTo L0
        stDefaultDB = m_cnn.DefaultDatabase
        m_cnn.DefaultDatabase = "master"

        If Location <> "" Then
            stDir = Location
        Else
            stDir = GetServerDir(m_cnn)
        End If
        ' With no directory the function returns False without creating anything.
        If stDir = "" Then Exit Function

        ' Overwrite drops any existing database first, ignoring the error when there is none.
        If Overwrite Then
            On Error Resume Next
            m_cnn.Execute("DROP DATABASE " & SqlName(stDatabase))
            On Error GoTo L0
        End If

        ' For example, directory C:\Data and name Sales give the files C:\Data\Sales\Sales.mdf and
        ' C:\Data\Sales\Sales.ldf.
        stDir = stDir & "\" & stDatabase

        ' xp_cmdshell runs mkdir on the server machine, so the folder is created where SQL Server
        ' will write the files.
        stCreateDir = "xp_cmdshell 'mkdir """ & ShellPath(stDir) & """'"
        stCreateDB = "CREATE DATABASE " & SqlName(stDatabase) & " ON ( NAME = " & SqlName(stDatabase & "_dat") & _
            ", FILENAME = '" & SqlText(stDir) & "\" & SqlText(stDatabase) & ".mdf') LOG ON ( NAME = " & SqlName(stDatabase & "_log") & _
            ", FILENAME = '" & SqlText(stDir) & "\" & SqlText(stDatabase) & ".ldf') "

        m_cnn.Execute(stCreateDir)

        m_cnn.Execute(stCreateDB)

        m_cnn.Close()

        m_cnn.Open("")

        If m_cnn.DefaultDatabase <> stDefaultDB Then
            m_cnn.DefaultDatabase = stDefaultDB
        End If
        utlCreateDatabase = True
        Exit Function

L0:
        utlCreateDatabase = False
    End Function

    ''' <summary>
    ''' Backs up stDatabase to stLocation\stDatabase.dat; when that file exists and Overwrite is
    ''' False, it returns False at once without touching the server.
    ''' </summary>
    Public Function utlExportDatabase(ByRef m_cnn As ADODB.Connection, ByVal stDatabase As String, ByVal stLocation As String, Optional ByVal Overwrite As Boolean = True) As Boolean
        On Error GoTo L1

        Dim stDefaultDB As String
        Dim stFileName As String
        If Dir(stLocation & "\" & stDatabase & ".dat") <> "" And Not Overwrite Then
            Exit Function
        End If
        stDefaultDB = m_cnn.DefaultDatabase

        m_cnn.DefaultDatabase = "master"
        Dim cmdCreateDir As String
        cmdCreateDir = "xp_cmdshell 'mkdir """ & ShellPath(stLocation) & """'"

        Dim cmdDelete As String

        cmdDelete = "xp_cmdshell 'DEL """ & ShellPath(stLocation & "\" & stDatabase & ".dat") & """'"

        stFileName = stLocation & "\" & stDatabase & ".dat"

        Dim l_stBackupDB As String

        l_stBackupDB = "BACKUP DATABASE " & SqlName(stDatabase) & " TO DISK ='" & SqlText(stFileName) & "'"

        ' The old backup file is deleted first so BACKUP writes a fresh file rather than appending
        ' another backup set.
        m_cnn.Execute(cmdDelete)

        m_cnn.Execute(cmdCreateDir)

        m_cnn.Execute(l_stBackupDB)

        m_cnn.Close()

        m_cnn.Open("")
        m_cnn.DefaultDatabase = stDefaultDB
        utlExportDatabase = True

' The success path also falls through here; on an error a message is shown and execution resumes
' here with the result left False.
L0:
        m_cnn.DefaultDatabase = stDefaultDB
        Exit Function
L1:
        MsgBox(Err.Description & "(utlImportDatabase)", MsgBoxStyle.Critical)
        Resume L0

    End Function

    ''' <summary>
    ''' Restores the backup file stDataPath as stDatabase, moving every file in the backup into a
    ''' folder named after the database under the server directory.
    ''' </summary>
    Public Function utlImportDatabase(ByRef m_cnn As ADODB.Connection, ByVal stDatabase As String, ByVal stDataPath As String) As Boolean
        On Error GoTo L2
        Dim l_stDefaultData, stSqlCommand As String
        Dim rs As ADODB.Recordset
        Dim stData As String
        l_stDefaultData = m_cnn.DefaultDatabase
        Dim lDirName As String

        m_cnn.DefaultDatabase = "master"
        ' RESTORE FILELISTONLY returns one row per file in the backup; an empty list or an unknown
        ' server directory ends the restore with False.
        rs = m_cnn.Execute("RESTORE FILELISTONLY FROM DISK = '" & SqlText(stDataPath) & "'")
        If rs.BOF And rs.EOF Then
            GoTo L1
        End If
        lDirName = GetServerDir(m_cnn)
        If lDirName = "" Then GoTo L1
        If lDirName <> "" Then lDirName = lDirName & "\" & stDatabase
        rs.MoveFirst()
        While Not rs.EOF
            ' For example, LogicalName Sales_dat, PhysicalName D:\Old\Sales.mdf, server directory
            ' C:\Data and database New give "MOVE 'Sales_dat' TO 'C:\Data\New\Sales.mdf'".
            stData = stData & "MOVE '" & rs.Fields("LogicalName").Value & "' TO '" & SqlText(lDirName) & "\" & ExtractFile(rs.Fields("PhysicalName").Value) & "',"
            rs.MoveNext()
        End While

        stData = Left(stData, Len(stData) - 1)
        Dim stCreateDir, stDeleteDB As String

        stCreateDir = "xp_cmdshell 'mkdir """ & ShellPath(lDirName) & """'"
        ' An existing database with the same name is dropped so the restore can replace it.
        stDeleteDB = "IF EXISTS (SELECT * FROM sysdatabases WHERE  Name='" & SqlText(stDatabase) & "') DROP DATABASE " & SqlName(stDatabase)

        stSqlCommand = "RESTORE DATABASE " & SqlName(stDatabase) & "FROM DISK = '" & SqlText(stDataPath) & "' WITH " & stData
        m_cnn.Execute(stCreateDir)
        m_cnn.Execute(stDeleteDB)
        m_cnn.Execute(stSqlCommand)
        utlImportDatabase = True
' Every exit reconnects and restores the previous default database.
L1:
        m_cnn.Close()
        m_cnn.Open("")
        m_cnn.DefaultDatabase = l_stDefaultData
        Exit Function
L2:
        MsgBox(Err.Description & "(utlImportDatabase)", MsgBoxStyle.Critical)
        Resume L1
    End Function

    ''' <summary>
    ''' Returns the folder of the first file that sp_helpfile lists for the current database, or an
    ''' empty string when it lists none.
    ''' </summary>
    Private Function GetServerDir(ByRef cnn As ADODB.Connection) As String
        Dim rs As ADODB.Recordset
        rs = cnn.Execute("EXEC sp_helpfile")

        If Not (rs.BOF And rs.EOF) Then
            rs.MoveFirst()
            GetServerDir = ExtractDir(rs.Fields("FileName").Value)
        End If
    End Function

    ''' <summary>
    ''' For example, C:\Data\x.mdf gives C:\Data, and ExtractFile below gives x.mdf.
    ''' </summary>
    Private Function ExtractDir(ByVal FilePath As Object) As String
        ExtractDir = Left(FilePath, InStrRev(FilePath, "\") - 1)
    End Function

    Private Function ExtractFile(ByVal FilePath As Object) As String
        ExtractFile = Right(FilePath, Len(FilePath) - InStrRev(FilePath, "\"))
    End Function

    ''' <summary>
    ''' Returns True when master..sysdatabases has a row with this name.
    ''' </summary>
    Public Function utlDBExist(ByRef cnn As ADODB.Connection, ByVal Database As String) As Boolean
        Dim rs As ADODB.Recordset

        rs = cnn.Execute("SELECT * FROM master..sysdatabases WHERE  Name='" & SqlText(Database) & "'")
        utlDBExist = Not (rs.BOF And rs.EOF)

    End Function

    ''' <summary>
    ''' Creates a server login with sysadmin rights, then adds it to stDatabase as user stUserName
    ''' in db_owner.
    ''' </summary>
    Public Function utlCreateLogin(ByRef cnn As ADODB.Connection, ByVal stLoginName As String, ByVal stPassword As String, ByVal stDatabase As String, ByVal stUserName As String) As Boolean
        ' Errors from adding the login and the sysadmin role are ignored, so an existing login
        ' does not stop the database steps.
        On Error Resume Next
        Dim stCreateString, stAddSysAdmin, l_stAddRole, l_stAddUser

        stCreateString = "sp_addlogin  @loginame = '" & SqlText(stLoginName) & "',@passwd = '" & SqlText(stPassword) & "'"

        stAddSysAdmin = "sp_addsrvrolemember '" & SqlText(stLoginName) & "','sysadmin'"

        l_stAddUser = "sp_grantdbaccess '" & SqlText(stLoginName) & "','" & SqlText(stUserName) & "'"

        l_stAddRole = "sp_addrolemember 'db_owner','" & SqlText(stUserName) & "'"
        On Error Resume Next

        cnn.Execute(stCreateString)

        cnn.Execute(stAddSysAdmin)

        ' From here on, errors go to the caller instead of being skipped.
        On Error GoTo 0

        cnn.DefaultDatabase = stDatabase

        cnn.Execute(l_stAddUser)

        cnn.Execute(l_stAddRole)

        utlCreateLogin = (Err.Number = 0)
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a quoted SQL literal, so O'Brien becomes O''Brien.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Brackets an identifier and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Private Function SqlName(ByVal value As String) As String
        Return "[" & Replace(value, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Removes double quotes, which would end the quoted mkdir or DEL argument, then doubles single
    ''' quotes because the command sits inside an xp_cmdshell string literal.
    ''' </summary>
    Private Function ShellPath(ByVal value As String) As String
        Return SqlText(Replace(value, """", ""))
    End Function
End Module
