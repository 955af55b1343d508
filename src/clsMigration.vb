' Generates and runs a SQL Server schema migration from a template database and, separately,
' copies table data out of an Access file. MigrateToSQL connects and backs up, then compares the
' DataStruct template tables with the live sysobjects, syscolumns and sysindexes catalog. It
' queues T-SQL on m_Execution in a fixed order (drop triggers, relations and indexes; rebuild
' tables; recreate indexes, relations, triggers, views and procedures), then calls ExecPlan. The
' scratch tables DataStruct..tbl_tmpTables and tbl_tmpIndexes carry the diff between methods, so
' markTablesSQL must run before MarkIndexesSQL, and both before UpdateTables and CreateIndexes.
' TransferData queues one INSERT...SELECT per Access table through the linked server VistaACCESS;
' memo columns are filled afterwards by UpdateMemoFields through the exeSpecialStep event. Both
' entry points write ExecLines to C:\Vista.LOG and depend on the connection properties being set
' first.
Option Compare Text
Option Explicit On
Public Class clsMigration

#Region "Constants, Global variables and Objects"
    ''' <summary>
    ''' WithEvents so that the exeNextStep and exeSpecialStep handlers at the end of the class
    ''' receive this object's events; every generated statement goes to its AddPlan rather than
    ''' being run directly.
    ''' </summary>
    Dim WithEvents m_Execution As New clsExecution
    ''' <summary>
    ''' Created by each entry point and set to Nothing only after ExecPlan returns, because
    ''' exeNextStep and UpdateMemoFields call it while the plan is running.
    ''' </summary>
    Dim m_frmProgress As frmProgress

    ''' <summary>
    ''' Opened by each entry point and closed in its cleanup block; every diff query, scratch-table
    ''' write and ADO recordset in the class uses it.
    ''' </summary>
    Dim m_cnn As ADODB.Connection
    Dim m_stServer As String
    Dim m_stDatabase As String
    Dim m_stUser As String
    Dim m_stPassword As String
    ''' <summary>
    ''' Access file path, used both for the VistaACCESS link and for the DAO database in m_db.
    ''' </summary>
    Dim m_stVistaDataPath As String
    ''' <summary>
    ''' Template source passed to utlImportDatabase; the DataStruct.. queries below expect its
    ''' tables to be present.
    ''' </summary>
    Dim m_stDataStructPath As String
    ''' <summary>
    ''' Opened in TransferData and kept open through ExecPlan, because UpdateMemoFields reads
    ''' TableDefs and rows from it during execution.
    ''' </summary>
    Dim m_db As DAO.Database
#End Region

#Region "Properties"
    ''' <summary>
    ''' The connection properties are stored as given, with no checks; ConnectLine and MigrateToSQL
    ''' read them only when a run starts.
    ''' </summary>
    Public Property Server() As String
        Get
            Return m_stServer
        End Get
        Set(ByVal Value As String)
            m_stServer = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return m_stDatabase
        End Get
        Set(ByVal Value As String)
            m_stDatabase = Value
        End Set
    End Property

    Public Property User() As String
        Get
            Return m_stUser
        End Get
        Set(ByVal Value As String)
            m_stUser = Value
        End Set
    End Property

    Public Property VistaDataPath() As String
        Get
            Return m_stVistaDataPath
        End Get
        Set(ByVal Value As String)
            m_stVistaDataPath = Value
        End Set
    End Property

    Public Property DataStructPath() As String
        Get
            Return m_stDataStructPath
        End Get
        Set(ByVal Value As String)
            m_stDataStructPath = Value
        End Set
    End Property


    Public Property Password() As String
        Get
            Return m_stPassword
        End Get
        Set(ByVal Value As String)
            m_stPassword = Value
        End Set
    End Property
#End Region

#Region "Initialization functions"

    ''' <summary>
    ''' Rebuilds the string from the current fields on every call, so property changes made before a
    ''' run take effect; ExecPlan receives this value.
    ''' </summary>
    Private Function ConnectLine() As String
        Return utlConnectLine(m_stServer, m_stDatabase, m_stUser, m_stPassword, True)
    End Function


    ''' <summary>
    ''' Does not query or lock anything itself: it only adds one xp_cmdshell step, and returns False
    ''' only if AddPlan raises. In MigrateToSQL it is called before the USE step, so this step comes
    ''' first in the plan.
    ''' </summary>
    Private Function LockDatabase() As Boolean
        On Error GoTo L1

        ' The single ">" redirect overwrites C:\errors.log on the machine that runs SQL Server, so
        ' each run starts a fresh log; Now is rendered in the local date format.
        m_Execution.AddPlan("exec master..xp_cmdshell 'echo Start logging on: " & Now & " >C:\errors.log'", "", False, 0)
        LockDatabase = True
L0:
        Exit Function
L1:
        LockDatabase = False
        Resume L0
    End Function


    Private Sub UnlockDatabase()

    End Sub

#End Region

#Region "Add indexes"

    ''' <summary>
    ''' Refills tbl_tmpIndexes in three passes. The first pass FULL OUTER JOINs template indexes
    ''' with live ones by name and table: NewIndex=1 means template-only, OldIndex=1 means
    ''' live-only, and rows are kept where Unique or Primary differ. Each &lt;&gt; is paired with
    ''' explicit IS NULL checks, because &lt;&gt; with a NULL side is unknown and would silently
    ''' drop one-sided rows. AND binds tighter than OR, so each "x IS NULL AND NOT y IS NULL" acts
    ''' as one term.
    ''' </summary>
    Private Sub MarkIndexesSQL()
        ' Create temporary table tmpIndexes with help of SQL
        ' command
        m_cnn.Execute("DELETE FROM DataStruct..tbl_tmpIndexes ")
        '   update records
        m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpIndexes (IndexName,TableName,NewIndex,OldIndex,[Primary]) " & _
                "SELECT " & _
                "c.IndexName,c.TableName,c.NewIndex,c.OldIndex,c.[Primary] " & _
                "FROM (SELECT ISNULL(SOURCE.Name,TARGET.IndexName) AS IndexName, ISNULL(SOURCE.TableName,TARGET.TableName) AS TableName, " & _
                "ISNULL(SOURCE.[Primary],TARGET.PrimaryKey) AS [Primary], " & _
                "CASE isnull(TARGET.IndexName,'NULL VALUE')WHEN 'NULL VALUE' " & _
                "THEN 1 ELSE 0 End AS NewIndex, " & _
                "CASE isnull(SOURCE.Name,'NULL VALUE')WHEN 'NULL VALUE' " & _
                "THEN 1 ELSE 0 End AS OldIndex " & _
                "FROM " & _
                "(SELECT i.*,t.TableName FROM DataStruct..tblIndexes AS i LEFT JOIN DataStruct..tblTables AS t ON i.TableID=t.ID) AS SOURCE" & _
                " FULL OUTER JOIN " & _
                "(" & _
                    "SELECT sysIndexes.name As IndexName, sysObjects.name as TableName " & _
                        ",convert(bit,(sysIndexes.status & 1)) As IgnoreDups, " & _
                        "convert(bit,(sysIndexes.status & 2048)) As PrimaryKey,INDEXPROPERTY(sysIndexes.id,sysIndexes.name ,'IsUnique') " & _
                        "As IsUnique FROM (sysIndexes LEFT JOIN sysObjects ON sysIndexes.ID=sysObjects.ID) " & _
                        "WHERE sysIndexes.indID<>0 AND sysIndexes.indID<>255 AND sysIndexes.Name NOT LIKE '_WA_SYS%' " & _
                            "AND sysObjects.Name LIKE 'tbl%'" & _
                ") AS TARGET" & _
                " ON TARGET.IndexName=SOURCE.Name COLLATE database_default AND TARGET.TableName=SOURCE.TableName COLLATE database_default" & _
                " WHERE SOURCE.[Unique]<>TARGET.IsUnique" & _
                    " OR SOURCE.[Unique] IS NULL AND NOT TARGET.IsUnique IS NULL" & _
                    " OR NOT SOURCE.[Unique] IS NULL AND TARGET.IsUnique IS NULL" & _
                    " OR SOURCE.[Primary]<>TARGET.PrimaryKey" & _
                    " OR SOURCE.[Primary] IS NULL AND NOT TARGET.PrimaryKey IS NULL" & _
                    " OR NOT SOURCE.[Primary] IS NULL AND TARGET.PrimaryKey IS NULL /*AND SOURCE.[IgnoreDups]<>TARGET.[IgnoreDups]*/" & _
                ") AS c ")
        ' Second pass: compares key columns of template tblIndexDetails with live sysindexkeys,
        ' including key position (SerNum against KeyNo). The trailing LEFT JOIN to e with
        ' e.IndexName IS NULL adds only indexes the first pass did not already list; these rows
        ' get no NewIndex or OldIndex value here.
        m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpIndexes (IndexName, TableName,[Primary]) " & _
                "SELECT " & _
                    "c.IndexName, c.TableName,c.[Primary] " & _
                        "FROM (" & _
                        " SELECT DISTINCT ISNULL(SOURCE.IndexName,TARGET.Name) AS IndexName" & _
                            ",ISNULL(SOURCE.TableName,TARGET.TableName) AS TableName, ISNULL(SOURCE.[Primary],TARGET.PrimaryKey) AS [Primary] " & _
                        "FROM " & _
                        "(SELECT d.*,t.TableName,i.Name As IndexName,i.[Primary] FROM DataStruct..tblIndexDetails AS d " & _
                            "LEFT JOIN DataStruct..tblIndexes AS i ON d.IndexID=i.ID AND d.TableID=i.TableID LEFT JOIN DataStruct..tblTables AS t " & _
                            "ON d.TableID=t.ID) AS SOURCE" & _
                        " FULL OUTER JOIN " & _
                            "(SELECT sysIndexes.name, sysObjects.Name AS TableName, sysindexkeys.*,convert(bit,(sysIndexes.status & 2048)) As PrimaryKey " & _
                                "FROM  sysIndexes LEFT JOIN sysindexkeys ON sysIndexes.id=sysindexkeys.ID AND sysIndexes.IndID=sysindexkeys.IndID " & _
                                "LEFT JOIN sysObjects ON sysIndexes.ID=sysObjects.ID " & _
                                "WHERE sysIndexes.indID<>0 AND sysIndexes.indID<>255 AND sysIndexes.Name NOT LIKE '_WA_SYS%' " & _
                                "AND sysObjects.Name LIKE 'tbl%'" & _
                             ") AS TARGET" & _
                        " ON TARGET.Name=SOURCE.IndexName COLLATE database_default AND TARGET.TableName=SOURCE.TableName COLLATE database_default AND " & _
                        "TARGET.ColID=SOURCE.ColumnID" & _
                            " WHERE TARGET.Name IS NULL OR SOURCE.IndexName IS NULL OR SOURCE.SerNum<>TARGET.KeyNo) AS c LEFT JOIN " & _
                        "DataStruct..tbl_tmpIndexes AS e " & _
                            "ON c.IndexName=e.IndexName COLLATE database_default AND c.TableName=e.TableName COLLATE database_default WHERE e.IndexName IS NULL")

        ' Third pass: every live index on a table that markTablesSQL marked for rebuild
        ' (NewTable=0 and OldTable=0) is listed. UpdateTables replaces such tables with a tmp_
        ' copy, so their indexes are dropped and recreated as well; this pass reads tbl_tmpTables
        ' and therefore needs markTablesSQL to have run first.
        m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpIndexes (IndexName, TableName,[Primary]) " & _
                "SELECT " & _
                    "c.IndexName, c.TableName,c.[Primary]FROM ( SELECT TBL.TableName,IND.IndexName as IndexName,IND.PrimaryKey AS [Primary] " & _
                        "FROM DataStruct..tbl_tmpTables as TBL " & _
                            "INNER JOIN (SELECT sysIndexes.name As IndexName, sysObjects.name as TableName " & _
                                ",convert(bit,(sysIndexes.status & 1)) As IgnoreDups, " & _
                                    "convert(bit,(sysIndexes.status & 2048)) As PrimaryKey,INDEXPROPERTY(sysIndexes.id,sysIndexes.name ,'IsUnique') " & _
                                    "As IsUnique FROM (sysIndexes LEFT JOIN sysObjects ON sysIndexes.ID=sysObjects.ID) " & _
                                    "WHERE sysIndexes.indID<>0 AND sysIndexes.indID<>255 AND sysIndexes.Name NOT LIKE '_WA_SYS%' " & _
                                        "AND sysObjects.Name LIKE 'tbl%') " & _
                            "AS IND ON IND.TableName =TBL.TableName COLLATE database_default WHERE TBL.NewTable=0 AND TBL.OldTable=0 ) AS c LEFT JOIN " & _
                    "DataStruct..tbl_tmpIndexes AS e ON c.IndexName=e.IndexName COLLATE database_default AND c.TableName=e.TableName COLLATE database_default WHERE e.IndexName IS NULL")


        ' Resolves template TableID by name for rows that exist in the template; the LEFT JOIN
        ' leaves TableID NULL when no template table matches.
        m_cnn.Execute("UPDATE mark SET mark.TableID = t.ID " & _
        "FROM DataStruct..tbl_tmpIndexes AS mark LEFT JOIN " & _
        " DataStruct..tblTables AS t ON mark.TableName=t.TableName WHERE mark.OldIndex=0")



        ' Must follow the TableID update because it joins on mark.TableID; CreateIndexes later
        ' joins on both IDs to reach the template definition and columns.
        m_cnn.Execute("UPDATE mark SET mark.IndexID=i.ID " & _
        "FROM DataStruct..tbl_tmpIndexes AS mark LEFT JOIN " & _
        " DataStruct..tblIndexes AS i ON mark.TableID=i.TableID AND mark.IndexName=i.Name WHERE(mark.OldIndex = 0)")
    End Sub

    ''' <summary>
    ''' Computes both scratch tables, then queues a drop for each marked index that exists live.
    ''' Primary keys are constraints in SQL Server, so they need ALTER TABLE ... DROP CONSTRAINT
    ''' instead of DROP INDEX.
    ''' </summary>
    Private Sub DropIndexes()
        Dim rs As ADODB.Recordset

        markTablesSQL()
        MarkIndexesSQL()

        ' NewIndex=0 keeps indexes present in the live database; template-only indexes have
        ' nothing to drop.
        rs = m_cnn.Execute("SELECT * FROM DataStruct..tbl_tmpIndexes WHERE NewIndex=0")

        ' In ADO, BOF and EOF are both true only for an empty recordset, so the "Drop indexes"
        ' heading step is added only when there is at least one row.
        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Drop indexes", "", True, 0)
            rs.MoveFirst()
        End If

        While Not rs.EOF
            ' Lets the progress form repaint between rows while the script is being generated.
            System.Windows.Forms.Application.DoEvents()
            If Not rs.Fields("Primary").Value Then
                m_Execution.AddPlan("DROP INDEX [" & rs.Fields("TableName").Value & "].[" & rs.Fields("IndexName").Value & "]", _
                                    "Drop index " & rs.Fields("TableName").Value & "." & rs.Fields("IndexName").Value, False, 0)
            Else 'primary key
                m_Execution.AddPlan("ALTER TABLE [" & rs.Fields("TableName").Value & "] DROP CONSTRAINT [" & rs.Fields("IndexName").Value & "]", _
                     "Drop primary key " & rs.Fields("TableName").Value & "." & rs.Fields("IndexName").Value, False, 0)
            End If
            rs.MoveNext()

        End While

    End Sub

    ''' <summary>
    ''' Reads the marked indexes with OldIndex=0, one row per key column, ordered by table, index
    ''' and column position, and merges consecutive rows into one statement. Example: rows (tblA,
    ''' IX1, colX), (tblA, IX1, colY), (tblA, PK_A primary, id) give "CREATE INDEX IX1 ON
    ''' tblA([colX],[colY])" and then "ALTER TABLE tblA ADD CONSTRAINT PK_A PRIMARY KEY ([id])".
    ''' Unlike the other sections, the heading step is added even when nothing is marked.
    ''' </summary>
    Private Sub CreateIndexes()
        ' The handler at L0 re-raises with the same number and description, so the error reaches
        ' MigrateToSQL's own handler.
        On Error GoTo L0
        Dim rs As New ADODB.Recordset, fPrimary As Boolean
        Dim stSQL As String, stIndex As String, stFields As String, stName As String, stTable As String

        rs.Open("SELECT m.IndexName,m.TableName,i.[Primary],i.[Unique],i.IgnoreDups,f.FieldName FROM DataStruct..tbl_tmpIndexes m " &
          "LEFT JOIN DataStruct..tblIndexes i ON m.IndexID=i.ID AND m.TableID=i.TableID LEFT JOIN DataStruct..tblIndexDetails d ON " &
          "m.IndexID=d.IndexID AND m.TableID=d.TableID LEFT JOIN DataStruct..tblFields f ON d.TableID=f.TableID AND d.ColumnID=f.ID WHERE " &
          "m.OldIndex=0 ORDER BY d.TableID, d.IndexID,d.SerNum ", m_cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

        m_Execution.AddPlan("Create indexes", "", True, 0)

        If Not (rs.EOF And rs.BOF) Then
            rs.MoveFirst()
            stName = ""
            stIndex = ""
        End If

        While Not rs.EOF
            System.Windows.Forms.Application.DoEvents()
            ' Under Option Compare Text this comparison ignores case. Index names belong to their
            ' table, so the same name on the next table starts a new index.
            If stName <> rs.Fields("IndexName").Value Or stTable <> rs.Fields("TableName").Value Then
                ' the index name is changed so save index settings
                ' and prepare for analize new index settings
                If stIndex <> "" Then
                    ' Removes the trailing comma left by the field accumulation below.
                    stFields = Left(stFields, Len(stFields) - 1)
                    stIndex = stIndex & "(" & stFields & ")"
                    m_Execution.AddPlan(stIndex, "Create index " & stName, False, 0)
                    stIndex = ""
                    stFields = ""
                End If

                ' A primary key is added as a table constraint; UNIQUE is skipped for it below
                ' because PRIMARY KEY already enforces uniqueness.
                If rs.Fields("Primary").Value Then
                    stIndex = "ALTER TABLE " & rs.Fields("TableName").Value & " ADD CONSTRAINT " & rs.Fields("IndexName").Value & " PRIMARY KEY "
                Else
                    stIndex = "CREATE"
                End If

                If rs.Fields("Unique").Value And Not rs.Fields("Primary").Value Then
                    stIndex = stIndex & " UNIQUE"
                End If

                If Not rs.Fields("Primary").Value Then
                    stIndex = stIndex & " INDEX " & rs.Fields("IndexName").Value
                    stIndex = stIndex & " ON " & rs.Fields("TableName").Value
                End If
                stName = rs.Fields("IndexName").Value
                stTable = rs.Fields("TableName").Value
                fPrimary = rs.Fields("Primary").Value
            End If

            ' Runs after the break check, so the first column of a new index is collected together
            ' with its statement header.
            stFields = stFields & "[" & rs.Fields("FieldName").Value & "],"
            rs.MoveNext()
        End While

        ' Flushes the last index, which the loop cannot emit because no later row triggers the
        ' break; MoveLast moves off EOF so the name can be read again.
        If stIndex <> "" Then
            rs.MoveLast()
            stFields = Left(stFields, Len(stFields) - 1)
            stIndex = stIndex & "(" & stFields & ")"

            m_Execution.AddPlan(stIndex, "Create index " & rs.Fields("IndexName").Value, False, 0)
        End If
        Exit Sub
L0:
        ' Passes the error up to the caller unchanged, apart from its source.
        Err.Raise(Err.Number, , Err.Description)
    End Sub

#End Region

#Region "Add triggers"

    ''' <summary>
    ''' Collects every trigger whose parent table name starts with "tbl". CreateTriggers re-adds
    ''' only triggers listed in DataStruct..tblTriggers, so a live trigger that is absent from the
    ''' template stays dropped.
    ''' </summary>
    Private Sub DropTriggers()
        Dim rs As ADODB.Recordset

        rs = m_cnn.Execute("SELECT o.id,o.name FROM sysobjects o left join sysobjects t on o.parent_obj=t.id WHERE o.type='TR' AND t.name LIKE 'tbl%'")

        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Drop triggers", "", True, 0)
            rs.MoveFirst()
        End If

        While Not rs.EOF
            System.Windows.Forms.Application.DoEvents()
            m_Execution.AddPlan("DROP TRIGGER " & rs.Fields("Name").Value, "Drop trigger " & rs.Fields("Name").Value, False, 0)
            rs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Each stored trigger text is queued inside EXEC('...'). CREATE TRIGGER must start its own
    ''' batch, and EXEC gives it one inside the larger script.
    ''' </summary>
    Private Sub CreateTriggers()
        Dim rs As ADODB.Recordset, stSQL As String

        rs = m_cnn.Execute("SELECT * FROM DataStruct..tblTriggers")

        If Not (rs.EOF And rs.BOF) Then
            rs.MoveFirst()
            m_Execution.AddPlan("Add triggers", "", True, 0)
        End If

        While Not rs.EOF
            System.Windows.Forms.Application.DoEvents()
            stSQL = rs.Fields("SQL").Value
            ' Doubles single quotes so the text stays one string literal, e.g. PRINT 'x' becomes
            ' EXEC ('PRINT ''x''').
            stSQL = Replace(stSQL, "'", "''", , , CompareMethod.Text)
            m_Execution.AddPlan("EXEC ('" & stSQL & "')", "Add trigger " & rs.Fields("Name").Value, False, 0)
            rs.MoveNext()
        End While

    End Sub

#End Region

#Region "Add views"
    ''' <summary>
    ''' Views are not dropped in an earlier section, so each one gets a conditional DROP VIEW
    ''' immediately before it is recreated from the template text.
    ''' </summary>
    Private Sub CreateViews()
        Dim rs As ADODB.Recordset, stSQL As String

        rs = m_cnn.Execute("SELECT * FROM DataStruct..tblViews")

        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Add views", "", True, 0)
            rs.MoveFirst()
        End If

        While Not rs.EOF
            System.Windows.Forms.Application.DoEvents()
            stSQL = rs.Fields("SQL").Value
            stSQL = Replace(stSQL, "'", "''", , , CompareMethod.Text)
            m_Execution.AddPlan("IF EXISTS (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = '" & _
            rs.Fields("Name").Value & "') DROP VIEW " & rs.Fields("Name").Value, "Drop view " & rs.Fields("Name").Value, False, 0)
            m_Execution.AddPlan("EXEC ('" & stSQL & "')", "Add view " & rs.Fields("Name").Value, False, 0)
            rs.MoveNext()
        End While
    End Sub
#End Region

#Region "Check most of SPs"

    ''' <summary>
    ''' tblProcedures may hold one procedure's text in several rows with the same Name; rows are
    ''' read in ID order and joined until the name changes. Example: ID1 sp_a "CREATE PROC sp_a AS
    ''' ", ID2 sp_a "SELECT 1", ID3 sp_b give sp_a the text "CREATE PROC sp_a AS SELECT 1", which is
    ''' queued when the sp_b row arrives. A procedure's rows must have adjacent IDs to be joined
    ''' into one text.
    ''' </summary>
    Private Sub CreateStoredProcedures()
        Dim rs As ADODB.Recordset, stSQL As String = ""
        Dim stSPName As String

        rs = m_cnn.Execute("SELECT * FROM DataStruct..tblProcedures ORDER BY ID")

        ' An empty template table adds neither the heading nor any step.
        If rs.EOF And rs.BOF Then Exit Sub

        rs.MoveFirst()

        m_Execution.AddPlan("Add Stored procedures", "", True, 0)

        rs.MoveFirst()
        ' Seeds the current name with the first row, so that row is collected and does not trigger
        ' a flush.
        stSPName = rs.Fields("Name").Value

        While Not rs.EOF
            ' Under Option Compare Text, names that differ only in case count as the same
            ' procedure.
            If stSPName <> rs.Fields("Name").Value Then
                System.Windows.Forms.Application.DoEvents()
                m_Execution.AddPlan("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & stSPName & "' AND type = 'P') " & _
                    "DROP PROCEDURE " & stSPName, "Drop procedure " & stSPName, False, 0)
                If stSQL <> "" Then
                    stSQL = Replace(stSQL, "'", "''", , , CompareMethod.Text)
                    m_Execution.AddPlan("EXEC ('" & stSQL & "')", "Add procedure " & stSPName, False, 0)
                    stSQL = ""
                End If
                stSPName = rs.Fields("Name").Value
            End If

            ' Chunks are joined with no separator, so each row boundary must fall where plain
            ' concatenation still gives valid SQL.
            stSQL = stSQL & rs.Fields("SQL").Value

            rs.MoveNext()
        End While

        ' Flushes the last procedure, which the loop leaves pending.
        If stSPName <> "" Then
            m_Execution.AddPlan("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & stSPName & "' AND type = 'P') " & _
                    "DROP PROCEDURE " & stSPName, "Drop procedure " & stSPName, False, 0)
            stSQL = Replace(stSQL, "'", "''", , , CompareMethod.Text)
            m_Execution.AddPlan("EXEC ('" & stSQL & "')", "Add procedure " & stSPName, False, 0)
        End If
    End Sub
#End Region

#Region "Check tables and columns"

    ''' <summary>
    ''' Rebuilds tbl_tmpTables: NewTable=1 for template-only tables, OldTable=1 for live-only
    ''' tables, and 0/0 for tables present on both sides whose columns differ. Tables with a "tbl"
    ''' name and type 'U' in sysobjects count as live.
    ''' </summary>
    Private Sub markTablesSQL()
        Dim stQuery As String
        ' Template fields are inner-joined to existing live tables, then live columns are LEFT
        ' JOINed. A template column missing live therefore shows up with NULL live values and
        ' counts as a change; a live column absent from the template is not seen by this query.
        ' Defaults are cut to nvarchar(10) before comparing, so "('abcdefghij')" and
        ' "('abcdefghXY')" both become "('abcdefgh" and match. DISTINCT keeps one row per table
        ' however many columns differ.
        Dim stSubQuery As String = "SELECT DISTINCT ISNULL(STRUCT.TableName,LOC.TABLE_NAME) AS TableName " & _
         "FROM " & _
        "(SELECT f.*, convert(nvarchar(10),f.[Default]) AS FIELD_DEFAULT,f.IdentityIncr AS IdentIncr ," & _
         "t.TableName  FROM DataStruct..tblFields f LEFT JOIN DataStruct..tblTables t ON t.ID=f.TableID" & _
         " INNER JOIN (SELECT sysobjects.id as TableID, sysobjects.name as TABLE_NAME" & _
        " FROM sysobjects WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U') AS lt" & _
        " ON t.TableName=lt.TABLE_NAME COLLATE DATABASE_DEFAULT) AS STRUCT" & _
        " LEFT JOIN (SELECT CLM.*, IDT.*" & _
        " FROM (SELECT sysobjects.id as TableID, sysobjects.name as TABLE_NAME, syscolumns.name As COLUMN_NAME,syscolumns.colid" & _
            " ,stypes.name as DATA_TYPE,syscolumns.isnullable AS IS_NULLABLE, syscolumns.prec As LEN, convert(nvarchar(10),i.COLUMN_DEFAULT) AS FIELD_DEFAULT" & _
            " FROM ((syscolumns LEFT JOIN sysobjects on syscolumns.id=sysobjects.id) LEFT JOIN (SELECT systypes .xtype" & _
            ", Min(systypes.name) as name FROM systypes GROUP BY xtype) as stypes ON syscolumns.xtype=stypes.xtype) LEFT JOIN INFORMATION_SCHEMA.COLUMNS i ON syscolumns.name=i.COLUMN_NAME AND sysobjects.name=i.TABLE_NAME" & _
        " WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U') CLM LEFT JOIN (SELECT TABLE_NAME AS T_NAME,COLUMN_NAME AS C_NAME,IDENT_INCR(TABLE_NAME) As IDENT_INCR" & _
        ",IDENT_SEED(TABLE_NAME) As IDENT_SEED FROM INFORMATION_SCHEMA.[Columns] WHERE TABLE_SCHEMA = 'dbo' AND COLUMNPROPERTY (OBJECT_ID(TABLE_NAME), COLUMN_NAME , 'IsIdentity') =1 AND TABLE_NAME LIKE 'tbl%') IDT ON  CLM.TABLE_NAME=IDT.T_NAME AND CLM.COLUMN_NAME=IDT.C_NAME) AS LOC ON" & _
         " LOC.TABLE_NAME=STRUCT.TableName COLLATE database_default AND LOC.COLUMN_NAME=STRUCT.FieldName COLLATE database_default" & _
        " WHERE  LOC.DATA_TYPE<>STRUCT.FieldType COLLATE database_default OR LOC.DATA_TYPE is null AND NOT STRUCT.FieldType IS NULL" & _
            " OR LOC.[LEN]<>STRUCT.[LEN] OR LOC.[LEN] IS NULL AND NOT STRUCT.[LEN] IS NULL OR NOT LOC.[LEN] IS NULL AND  STRUCT.[LEN] IS NULL" & _
            " OR LOC.IS_NULLABLE<>STRUCT.AllowNulls OR LOC.IS_NULLABLE IS NULL AND NOT STRUCT.AllowNulls IS NULL" & _
            " OR NOT LOC.IS_NULLABLE IS NULL AND STRUCT.AllowNulls IS NULL OR LOC.FIELD_DEFAULT <>STRUCT.FIELD_DEFAULT COLLATE database_default" & _
            " OR LOC.FIELD_DEFAULT IS NULL AND NOT STRUCT.FIELD_DEFAULT IS NULL OR NOT LOC.FIELD_DEFAULT IS NULL AND STRUCT.FIELD_DEFAULT IS NULL" & _
            " OR LOC.IDENT_INCR<>STRUCT.IdentIncr OR LOC.IDENT_INCR IS NULL AND NOT STRUCT.IdentIncr IS NULL" & _
            " OR NOT LOC.IDENT_INCR IS NULL AND  STRUCT.IdentIncr IS NULL OR LOC.IDENT_SEED<>STRUCT.IdentitySeed" & _
            " OR LOC.IDENT_SEED IS NULL AND NOT STRUCT.IdentitySeed IS NULL OR  NOT LOC.IDENT_SEED IS NULL AND STRUCT.IdentitySeed IS NULL "


        ' Changed tables go in with both flags 0, which UpdateTables treats as "rebuild through a
        ' tmp_ copy".
        stQuery = "INSERT INTO DataStruct..tbl_tmpTables (TableName,NewTable,OldTable)" & _
            "SELECT END_DATA.TableName,0 AS NewTable,0 AS OldTable FROM (" & stSubQuery & ") END_DATA"


        ' Clears the marks left by any previous run before the three inserts.
        m_cnn.Execute("DELETE t FROM DataStruct..tbl_tmpTables t")  'delete old temp table
        ' Template tables with no matching live table become NewTable=1, which UpdateTables
        ' creates directly.
        m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpTables (TableName,NewTable,OldTable) SELECT s.TableName, 1 AS NewTable, 0 AS OldTable FROM " & _
                "DataStruct..tblTables s LEFT JOIN (SELECT sysobjects.id as TableID, sysobjects.name as TABLE_NAME" & _
                " FROM sysobjects WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U') as l " & _
                "ON s.TableName=l.TABLE_NAME COLLATE database_default WHERE l.TABLE_NAME IS NULL")
        ' The RIGHT JOIN keeps live tables that have no template row; they become OldTable=1,
        ' which UpdateTables drops.
        m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpTables (TableName,NewTable,OldTable) SELECT l.TABLE_NAME" & _
                ", 0 AS NewTable, 1 AS OldTable " & _
                "FROM DataStruct..tblTables s RIGHT JOIN (SELECT sysobjects.id as TableID, sysobjects.name as TABLE_NAME" & _
                " FROM sysobjects WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U') as l " & _
                "ON s.TableName=l.TABLE_NAME COLLATE database_default WHERE s.TableName IS NULL")
        ' The diff subquery only covers tables that exist on both sides, so no table is inserted
        ' under two different flags.
        m_cnn.Execute(stQuery)

    End Sub

    ''' <summary>
    ''' Does the table comparison row by row instead of through one SQL diff. It walks live columns
    ''' (rs3, ordered by table id and colid) against template fields (rs1), then merges the live
    ''' identity columns (rs4) with the template rows, and inserts each table it judges changed into
    ''' tbl_tmpTables with only TableName set.
    ''' </summary>
    Private Sub MarkTables()
        Dim fChangeTable As Boolean, fChangeField As Boolean, rs1 As ADODB.Recordset, rs3 As ADODB.Recordset

        Dim stTable As String
        Dim stSQL As String, fMarked As Boolean


        rs1 = New ADODB.Recordset
        fMarked = False

        m_cnn.Execute("DELETE t FROM DataStruct..tbl_tmpTables t")  'delete old temp table

        'Open current table description
        stSQL = "SELECT sysobjects.id as TableID, sysobjects.name as TABLE_NAME, syscolumns.name As COLUMN_NAME,syscolumns.colid" & _
            " ,stypes.name as DATA_TYPE,syscolumns.isnullable AS IS_NULLABLE, syscolumns.prec As LEN, i.COLUMN_DEFAULT" & _
            " FROM ((syscolumns LEFT JOIN sysobjects on syscolumns.id=sysobjects.id) LEFT JOIN (SELECT systypes .xtype" & _
            ", Min(systypes.name) as name FROM systypes GROUP BY xtype) as stypes ON syscolumns.xtype=stypes.xtype)" & _
                " LEFT JOIN INFORMATION_SCHEMA.COLUMNS i ON syscolumns.name=i.COLUMN_NAME AND sysobjects.name=i.TABLE_NAME" & _
        " WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U'" & _
            "ORDER BY sysobjects.id,syscolumns.colid"
        rs3 = m_cnn.Execute(stSQL)
        'Open template structure for tables and fields
        stSQL = "SELECT f.*,t.TableName FROM DataStruct..tblFields f LEFT JOIN DataStruct..tblTables t ON t.ID=f.TableID Order BY TableID,f.ID"
        ' Opened dynamic and optimistic so that Find and MoveFirst can reposition it; ADO Find
        ' with start 0 begins its search at the current row.
        rs1.Open(stSQL, m_cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not (rs3.BOF And rs3.EOF) Then rs3.MoveFirst()
        While Not rs3.EOF
            System.Windows.Forms.Application.DoEvents()
            ' On the first column of a new table, positions the template cursor on the matching
            ' table and column.
            If rs3.Fields("TABLE_NAME").Value <> stTable Then
                fChangeField = False
                stTable = rs3.Fields("TABLE_NAME").Value
                rs1.Find("TableName='" & rs3.Fields("TABLE_NAME").Value & "' AND FieldName='" & _
                        rs3.Fields("COLUMN_NAME").Value & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
            Else
                If Not rs1.EOF Then
                    rs1.Find("TableName='" & stTable & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
                    If rs1.Fields("FieldName").Value <> rs3.Fields("COLUMN_NAME").Value Then fChangeField = True
                End If
            End If
            If rs1.EOF Then
                fChangeField = True
            Else
                fMarked = False

                ' Length counts as changed when exactly one side is NULL, or both are set and
                ' unequal; e.g. 50 against NULL marks the field, NULL against NULL does not.
                If (IsDBNull(rs1.Fields("Len").Value) Xor IsDBNull(rs3.Fields("Len").Value)) Then fMarked = True _
                        Else If Not IsDBNull(rs1.Fields("Len").Value) And Not IsDBNull(rs3.Fields("Len").Value) Then _
                        fMarked = (rs1.Fields("Len").Value <> rs3.Fields("Len").Value)

                ' IS_NULLABLE is the integer 1 or 0 from syscolumns, so it is compared to 1 to get
                ' a Boolean matching AllowNulls.
                If rs3.Fields("colid").Value <> rs1.Fields("ID").Value _
                    Or rs1.Fields("FieldType").Value <> rs3.Fields("DATA_TYPE").Value _
                    Or rs1.Fields("AllowNulls").Value <> (rs3.Fields("IS_NULLABLE").Value = 1) _
                    Or fMarked Then fChangeField = True
                If (IsDBNull(rs1.Fields("Default").Value) Xor IsDBNull(rs3.Fields("COLUMN_DEFAULT").Value)) Then fChangeField = True _
                        Else If Not IsDBNull(rs1.Fields("Default").Value) And Not IsDBNull(rs3.Fields("COLUMN_DEFAULT").Value) Then _
                        If rs1.Fields("Default").Value <> rs3.Fields("COLUMN_DEFAULT").Value Then fChangeField = True
            End If

            fChangeTable = False
            rs3.MoveNext()
            ' Looks ahead one row: the table is finished when the next live column is EOF or
            ' belongs to another table, and only then is a mark written.
            If rs3.EOF Then
                fChangeTable = True
            Else
                If rs3.Fields("TABLE_NAME").Value <> stTable Then
                    fChangeTable = True
                End If
            End If

            If fChangeTable Then
                rs1.Find("TableName='" & stTable & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
                If Not rs1.EOF Then fChangeField = True
                ' Apostrophes in the table name are doubled so the name stays a valid string
                ' literal in the INSERT.
                If fChangeField Then m_cnn.Execute("INSERT INTO DataStruct..tbl_tmpTables (TableName) VALUES ('" & Replace(stTable, "'", "''") & "')")
            End If
        End While

        ' With no live tables there is nothing to compare identities against, so the second pass
        ' is skipped.
        If rs3.BOF And rs3.EOF Then Exit Sub
        rs3.MoveFirst()

        Dim rs4 As ADODB.Recordset

        rs4 = m_cnn.Execute("SELECT TABLE_NAME,COLUMN_NAME,IDENT_INCR(TABLE_NAME) As IDENT_INCR,IDENT_SEED(TABLE_NAME) As IDENT_SEED FROM INFORMATION_SCHEMA.Columns WHERE TABLE_SCHEMA = 'dbo' AND COLUMNPROPERTY (OBJECT_ID(TABLE_NAME), COLUMN_NAME , 'IsIdentity') =1 AND TABLE_NAME LIKE 'tbl%'")
        If Not (rs4.EOF And rs4.BOF) Then rs4.MoveFirst()
        If Not (rs1.EOF And rs1.BOF) Then rs1.MoveFirst()
        ' Merges two lists keyed by table name: the side with the lower name (case-insensitive
        ' under Option Compare Text) advances alone and is marked, and equal names advance
        ' together.
        While Not rs4.EOF Or Not rs1.EOF
            System.Windows.Forms.Application.DoEvents()
            If rs4.EOF Or rs1.EOF Then
                If Not rs4.EOF Then
                    stTable = rs4.Fields("TABLE_NAME").Value
                    rs4.MoveNext()
                    fChangeField = True
                End If

                If Not rs1.EOF Then
                    rs3.Find("TABLE_NAME='" & rs1.Fields("TableName").Value & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
                    If Not rs3.EOF Then fChangeField = True
                    stTable = rs1.Fields("TableName").Value
                    rs1.MoveNext()
                End If
            ElseIf rs4.Fields("TABLE_NAME").Value < rs1.Fields("TableName").Value Then 'new table
                stTable = rs4.Fields("TABLE_NAME").Value
                rs4.MoveNext()
                fChangeField = True
            ElseIf rs4.Fields("TABLE_NAME").Value > rs1.Fields("TableName").Value Then 'deleted table
                If Not rs1.EOF Then stTable = rs1.Fields("TableName").Value
                stTable = rs1.Fields("TableName").Value
                rs1.MoveNext()
                fChangeField = True
            Else
                ' Same table on both sides: marked only when the identity seed or the identity
                ' increment differs.
                fChangeField = (rs1.Fields("IdentitySeed").Value <> rs4.Fields("IDENT_SEED").Value) Or (rs1.Fields("IdentityIncr").Value <> rs4.Fields("IDENT_INCR").Value)
                stTable = rs4.Fields("TABLE_NAME").Value
                rs4.MoveNext()
                rs1.MoveNext()
            End If
            If fChangeField Then m_cnn.Execute("INSERT INTO tbl_tmpTables (TableName) VALUES ('" & Replace(stTable, "'", "''") & "')")
        End While

    End Sub

    ''' <summary>
    ''' Runs after CopyTableData in the plan, so the old table is dropped only once its rows are in
    ''' the tmp_ copy; sp_rename then gives the copy the original name.
    ''' </summary>
    Private Sub ReplaceTable(ByVal stSource As String, ByVal stTarget As String)
        m_Execution.AddPlan("DROP TABLE " & stSource, "Drop table " & stSource, False, 0)
        m_Execution.AddPlan("EXEC sp_rename @objname='" & stTarget & "' , @newname='" & stSource & "'", "Rename table " & stTarget & " to " & stSource, False, 0)

    End Sub

    ''' <summary>
    ''' Queues a copy of the columns that exist both in the live table and in the template field
    ''' list, apart from one named "ts". Example: live (id, name, ts, oldcol), template (id, name,
    ''' ts, newcol), with id the identity column, gives IDENTITY_INSERT ON, "INSERT INTO tmp_tblX
    ''' ([id],[name]) SELECT [id],[name] FROM tblX", then OFF. The column lists are read from the
    ''' catalog and the template when the script is generated, not when it executes.
    ''' </summary>
    Private Sub CopyTableData(ByVal stSource As String, ByVal stTarget As String)
        Dim rsSource As New ADODB.Recordset, rsTarget As New ADODB.Recordset, fIdentity As Boolean
        Dim stFields As String, stSQL As String
        Dim stTargetTable As String

        fIdentity = False


        stSQL = "SELECT t1.name FROM syscolumns t1 WHERE ID=OBJECT_ID('" & Replace(stSource, "'", "''") & "')"
        stTargetTable = "SELECT f.FieldName,t.TableName,f.[identity] FROM DataStruct..tblFields As f LEFT JOIN DataStruct" & _
                "..tblTables As t ON f.TableID=t.ID WHERE t.TableName='" & Replace(stSource, "'", "''") & "'"

        rsSource.Open(stSQL, m_cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockBatchOptimistic)
        rsTarget.Open(stTargetTable, m_cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockBatchOptimistic)

        If Not (rsSource.EOF And rsSource.BOF) Then
            rsSource.MoveFirst()
            stFields = ""
            While Not rsSource.EOF
                System.Windows.Forms.Application.DoEvents()
                If Not (rsTarget.BOF And rsTarget.EOF) Then
                    rsTarget.MoveFirst()
                    ' Restarts from the first template row each time, because Find only searches
                    ' forward from the current row.
                    rsTarget.Find("FieldName='" & rsSource.Fields("Name").Value & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
                End If
                ' A live column with no template field is left out of the copy, since the rebuilt
                ' table has no place for it.
                If rsTarget.EOF Then
                Else
                    ' Under Option Compare Text this also excludes "TS" or "Ts".
                    If rsSource.Fields("Name").Value <> "ts" Then stFields = stFields & "[" & rsSource.Fields("Name").Value & "],"
                End If
                rsSource.MoveNext()
            End While

            If stFields <> "" Then
                stFields = Left(stFields, Len(stFields) - 1)

                rsTarget.MoveFirst()

                ' Looks for the first template field flagged as identity.
                rsTarget.Find("[Identity]=1", 0, ADODB.SearchDirectionEnum.adSearchForward)


                If Not rsTarget.EOF Then

                    rsSource.MoveFirst()

                    rsSource.Find("Name='" & rsTarget.Fields("FieldName").Value & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
                    ' Identity insert is needed only if that identity column also exists in the
                    ' live table being copied.
                    fIdentity = Not rsSource.EOF

                End If

                ' SQL Server rejects explicit values for an identity column unless IDENTITY_INSERT
                ' is ON for that table, and allows it for one table at a time, hence the OFF right
                ' after.
                If fIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTarget & " ON", "", False, 0)
                m_Execution.AddPlan("INSERT INTO " & stTarget & " (" & stFields & ") SELECT " & stFields & " FROM " & stSource, "Copy data to new table " & stSource, False, 0)
                If fIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTarget & " OFF", "", False, 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies tbl_tmpTables: OldTable rows are dropped, NewTable rows go to utlCreateTable under
    ''' their own name, and changed tables get a tmp_ table, a data copy and a drop-and-rename, in
    ''' that order.
    ''' </summary>
    Private Sub UpdateTables()
        Dim rs As ADODB.Recordset

        rs = m_cnn.Execute("SELECT * FROM DataStruct..tbl_tmpTables")

        If Not (rs.EOF And rs.BOF) Then
            m_Execution.AddPlan("Update tables", "", True, 0)
            rs.MoveFirst()
        End If

        While Not rs.EOF
            System.Windows.Forms.Application.DoEvents()
            If rs.Fields("OLDTable").Value Then
                m_Execution.AddPlan("DROP TABLE " & rs.Fields("TableName").Value, "Drop table" & rs.Fields("TableName").Value, False, 0)
            ElseIf rs.Fields("NewTable").Value Then
                utlCreateTable(rs.Fields("TableName").Value, rs.Fields("TableName").Value, m_cnn, m_Execution)
            Else
                utlCreateTable(rs.Fields("TableName").Value, "tmp_" & rs.Fields("TableName").Value, m_cnn, m_Execution)
                CopyTableData(rs.Fields("TableName").Value, "tmp_" & rs.Fields("TableName").Value)
                ReplaceTable(rs.Fields("TableName").Value, "tmp_" & rs.Fields("TableName").Value)
            End If

            rs.MoveNext()
        End While

    End Sub

    ''' <summary>
    ''' Runs the whole migration and returns True only when VerType() is not "Primary", no error was
    ''' trapped and ExecPlan reported success. Every exit through L0 writes C:\Vista.LOG and closes
    ''' the form and the connection.
    ''' </summary>
    Public Function MigrateToSQL() As Boolean
        Dim fError As Boolean = False, fSuccess As Boolean = False
        Dim stError As String

        ' Any runtime error goes to L3, which writes the log, sets fError and resumes at the
        ' shared cleanup in L0.
        On Error GoTo L3

        m_frmProgress = New frmProgress
        m_frmProgress.Visible = True

        ' With no connection, control goes straight to cleanup; fSuccess stays False, so neither
        ' message box is shown.
        m_cnn = utlConnectDatabase(utlConnectLine(m_stServer, m_stDatabase, m_stUser, m_stPassword, True))
        If m_cnn Is Nothing Then GoTo L0

        ' If LockDatabase fails, script generation is skipped but ExecPlan still runs whatever is
        ' already queued.
        If (Not LockDatabase()) Then GoTo L1

        ' The backup folder name joins day, month and year with no zero padding, so runs on the
        ' same day reuse the same path.
        Dim stPath As String = Application.StartupPath & "\Vista-BackUp" & DatePart(DateInterval.Day, Now) & "_" & _
            DatePart(DateInterval.Month, Now) & "_" & DatePart(DateInterval.Year, Now)

        m_frmProgress.SetStatus("Make database backup...")
        System.Windows.Forms.Application.DoEvents()
        utlExportDatabase(m_cnn, m_stDatabase, stPath, False)

        m_frmProgress.SetStatus("Import template database...")
        System.Windows.Forms.Application.DoEvents()
        ' A failed template import closes the connection and leaves the function returning False
        ' without writing the log.
        If (Not utlImportDatabase(m_cnn, "DataStruct", m_stDataStructPath)) Then m_cnn.Close() : Exit Function

        ' Switching the default database makes the unqualified sysobjects, syscolumns and
        ' sysindexes queries in the diff methods read the target database, while template tables
        ' are reached as DataStruct..; the queued USE step does the same for the executed script.
        m_cnn.DefaultDatabase = m_stDatabase
        m_Execution.AddPlan("USE [" & m_stDatabase & "]", "", False, 0)

        ' Drops come before rebuilds because SQL Server refuses DROP TABLE while a foreign key
        ' still references the table, and dependent triggers and indexes would otherwise be lost
        ' or block the tmp_ swap.
        m_frmProgress.SetStatus("Generating script: Drop triggers...")
        DropTriggers()

        m_frmProgress.SetStatus("Generating script: Drop relations...")
        utlDropRelations(m_cnn, m_Execution)

        m_frmProgress.SetStatus("Generating script: Drop indexes...")
        ' Besides queuing index drops, this fills both scratch tables that UpdateTables and
        ' CreateIndexes read, so it must stay before them.
        DropIndexes()

        m_frmProgress.SetStatus("Generating script: Create/Update tables...")
        UpdateTables()


        m_frmProgress.SetStatus("Generating script: Create indexes...")
        CreateIndexes()

        m_frmProgress.SetStatus("Generating script: Create relations...")
        utlCreateRelations(m_cnn, m_Execution)

        m_frmProgress.SetStatus("Generating script: Create triggers...")
        CreateTriggers()

        m_frmProgress.SetStatus("Generating script: Create views...")
        CreateViews()

        m_frmProgress.SetStatus("Generating script: Create SPs...")
        CreateStoredProcedures()
' Reached both after normal generation and straight from a LockDatabase failure.
L1:
        m_frmProgress.SetStatus("Executing the script")

        ' The second argument is True here and False in TransferData.
        fError = Not m_Execution.ExecPlan(ConnectLine(), True)

        fSuccess = True
' Resume Next lets each cleanup step run even if an earlier one fails, e.g. closing a connection
' that was never opened.
L0:
        On Error Resume Next

        ' Deletes the previous log so that Output mode starts an empty file holding only this
        ' run's ExecLines.
        If Dir("C:\Vista.LOG") <> "" Then Kill("C:\Vista.LOG")

        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)

        m_frmProgress.Close()
        m_frmProgress = Nothing
        FileClose(1)
        m_cnn.Close()

        ' In "Primary" mode both logs are opened in Notepad instead of showing a message box, and
        ' the function keeps returning False.
        If VerType() = "Primary" Then
            Shell("notepad ""C:\Vista.LOG""", AppWinStyle.MaximizedFocus)
            Shell("notepad ""C:\errors.LOG""", AppWinStyle.MaximizedFocus)
        Else
            If fError Then
                MessageBox.Show("There were errors on updating your data-file" & _
                    " recorded in C:\errors.LOG", _
                "Update Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf fSuccess Then
                MessageBox.Show("Update data completed successfully!", _
                    "Update data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                MigrateToSQL = True
            End If
        End If


        Exit Function
L3:
        ' The error text is appended after ExecLines in the log; fError = True makes cleanup show
        ' the error message rather than the success one.
        stError = "ERROR - " & Err.Number & ":" & Err.Description

        MsgBox(Err.Description)
        Err.Clear()

        On Error Resume Next

        If Dir("C:\Vista.LOG") <> "" Then Kill("C:\Vista.LOG")

        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        Print(1, "") : Print(1, stError)
        FileClose(1)
        fError = True

        ' Clears the error state and continues with the shared cleanup at L0.
        Resume L0
        MsgBox(Err.Description)
        fError = True
        Resume L0
    End Function
#End Region

#Region "Transfer Data"

    ''' <summary>
    ''' Copies data from the Access file into existing SQL Server tables. It passes the file to
    ''' utlLinkServer as VistaACCESS and opens it with DAO. It then queues a relation drop, one copy
    ''' per "tbl" table and a relation rebuild, and runs the plan; memo columns are filled during
    ''' execution by UpdateMemoFields.
    ''' </summary>
    Public Sub TransferData()
        Dim stError As String
        Dim fError As Boolean = False


        On Error GoTo L2

        m_cnn = utlConnectDatabase(ConnectLine)
        If m_cnn Is Nothing Then Exit Sub

        ' The queued INSERTs read VistaACCESS...table, the four-part linked-server form with
        ' catalog and schema left empty, so without the link there is nothing to copy.
        If (Not utlLinkServer(m_cnn, "VistaACCESS", m_stVistaDataPath)) Then m_cnn.Close() : Exit Sub

        m_frmProgress = New frmProgress

        DBEng = New DAO.DBEngine
        ' Kept open until cleanup because UpdateMemoFields reads this database while ExecPlan
        ' runs.
        m_db = DBEng.OpenDatabase(m_stVistaDataPath)


        m_frmProgress.Visible = True

        ' If LockDatabase fails, nothing is queued, but ExecPlan below still runs.
        If LockDatabase() Then

            m_frmProgress.SetStatus("Generating script: Transfer data...")

            Dim tdf As DAO.TableDef


            ' Dropping relations first means the per-table DELETE and INSERT steps can run in
            ' TableDefs order without being blocked by foreign keys.
            utlDropRelations(m_cnn, m_Execution)

            m_Execution.AddPlan("Copy Tables", "", True, 0)

            ' The "tbl" prefix test is case-insensitive under Option Compare Text, and it also
            ' leaves out Access system tables such as MSys ones.
            For Each tdf In m_db.TableDefs
                If Left(tdf.Name, 3) = "tbl" Then
                    TransferTableData(tdf)
                End If
            Next

            utlCreateRelations(m_cnn, m_Execution)

        End If

        m_frmProgress.SetStatus("Executing the script")

        fError = Not m_Execution.ExecPlan(ConnectLine, False)
L0:
        On Error Resume Next

        If Dir("C:\Vista.LOG") <> "" Then Kill("C:\Vista.LOG")

        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)

        m_frmProgress.Close()
        m_frmProgress = Nothing
        FileClose(1)
        m_cnn.Close()
        m_db.Close()

        If VerType() = "Primary" Then
            Shell("notepad ""C:\Vista.LOG""", AppWinStyle.MaximizedFocus)
            Shell("notepad ""C:\errors.LOG""", AppWinStyle.MaximizedFocus)
        End If
        ' Shown whenever no error was trapped, in both modes.
        If Not fError Then MessageBox.Show("Copy data from Access to SQL server completed successfully!", _
                "Copy data", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Exit Sub
L2:
        stError = "ERROR - " & Err.Number & ":" & Err.Description

        MsgBox(Err.Description)
        Err.Clear()

        On Error Resume Next

        If Dir("C:\Vista.LOG") <> "" Then Kill("C:\Vista.LOG")

        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        Print(1, "") : Print(1, stError)
        FileClose(1)
        fError = True

        Resume L0
        MsgBox(Err.Description)
        fError = True
        Resume L0
    End Sub

    ''' <summary>
    ''' Builds the column list from the SQL Server table and keeps only columns that also exist in
    ''' the Access TableDef. Memo columns are inserted as Null and marked for a second pass.
    ''' Example: SQL columns id (identity), name, notes (memo in Access) and extra (not in Access)
    ''' give "DELETE tblX", IDENTITY_INSERT ON, "INSERT INTO tblX ([id],[name],[notes]) SELECT
    ''' [id],[name],Null FROM VistaACCESS...tblX", a "~tblX~..." step, then OFF.
    ''' </summary>
    Private Sub TransferTableData(ByRef tdf As DAO.TableDef)
        Dim fIdentity As Boolean, fText As Boolean = False
        Dim rs As ADODB.Recordset
        Dim stTable As String, stSQL As String, stFields As String, stValues As String
        Dim stField As String, stIdentity As String = ""

        stTable = tdf.Name
        ' Bit 128 of syscolumns.status is read as the identity flag.
        rs = m_cnn.Execute("SELECT t1.name,convert(bit,status & 128) IsIdentity FROM syscolumns t1 WHERE ID=OBJECT_ID('" & Replace(stTable, "'", "''") & "')")
        If Not (rs.BOF And rs.EOF) Then rs.MoveFirst()
        stFields = ""
        stValues = ""
        fIdentity = False

        While Not rs.EOF
            stField = ""
            ' TableDef.Fields raises for an unknown name; Resume Next leaves stField empty, which
            ' means "skip this column". GoTo 0 then sends later errors on to TransferData's
            ' handler.
            On Error Resume Next
            stField = tdf.Fields(rs.Fields("Name").Value).Name
            On Error GoTo 0
            System.Windows.Forms.Application.DoEvents()
            If stField <> "" Then
                stFields = stFields & "[" & rs.Fields("Name").Value & "],"
                If tdf.Fields(stField).Type = DAO.DataTypeEnum.dbMemo Then
                    fText = True
                    stValues = stValues & "Null,"
                Else
                    stValues = stValues & "[" & rs.Fields("Name").Value & "],"
                End If

            End If

            ' Identity is taken from the SQL side here, and checked again below against the Access
            ' fields.
            If rs.Fields("IsIdentity").Value Then fIdentity = True : stIdentity = rs.Fields("Name").Value
            rs.MoveNext()
        End While

        If stFields <> "" Then
            ' The DELETE is queued only when at least one column matches, so repeated runs replace
            ' rows instead of duplicating them.
            m_Execution.AddPlan("DELETE " & stTable, "Delete old data from table from  " & stTable, False, 0)
            stFields = Left(stFields, Len(stFields) - 1)
            stValues = Left(stValues, Len(stValues) - 1)
            stSQL = "INSERT INTO " & stTable & " (" & stFields & ") SELECT " & _
                stValues & " FROM VistaACCESS..." & stTable
            ' IDENTITY_INSERT is switched on only when the identity column is actually part of the
            ' copied list.
            If fIdentity Then
                stField = ""
                On Error Resume Next
                stField = tdf.Fields(stIdentity).Name
                On Error GoTo 0
                fIdentity = (stField <> "")
            End If
            If fIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTable & " ON", "", False, 0)
            m_Execution.AddPlan(stSQL, "Copy data to table " & stTable, False, 0)
            ' This step carries the table and column list after a leading "~"; the exeSpecialStep
            ' handler below takes a table name from such a command string and calls
            ' UpdateMemoFields.
            If fText Then m_Execution.AddPlan("~" & stTable & "~" & stFields, "Copy data to table " & stTable, False, 0)
            If fIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTable & " OFF", "", False, 0)
        End If


    End Sub


#End Region

    ''' <summary>
    ''' Runs once for each exeNextStep event; m_frmProgress is still open at that point because both
    ''' entry points close it only after ExecPlan returns.
    ''' </summary>
    Private Sub m_Execution_exeNextStep() Handles m_Execution.exeNextStep
        m_frmProgress.StepNext("")
    End Sub

    ''' <summary>
    ''' Returns True if any element equals stTable, compared case-insensitively under Option Compare
    ''' Text; with an empty ParamArray the loop does not run and the result is False.
    ''' </summary>
    Private Function fTableInList(ByVal stTable As String, ByVal ParamArray List() As String) As Boolean
        Dim i As Integer
        For i = LBound(List) To UBound(List)
            If List(i) = stTable Then fTableInList = True
        Next
    End Function

    Private Sub m_Execution_exeSpecialStep(ByRef cnn As ADODB.Connection, ByVal stCommand As String) Handles m_Execution.exeSpecialStep
        ' Uses the text before the first "~" in the command as the table name.
        UpdateMemoFields(Left(stCommand, InStr(stCommand, "~") - 1))
    End Sub

    ''' <summary>
    ''' Fills memo columns that the bulk INSERT left Null. It pairs Access rows with SQL Server rows
    ''' by ordering both sides on the Access primary key columns and walking the two cursors in
    ''' step, so both engines must sort those key values the same way. Tables without a primary key
    ''' are skipped, and the update is refused when the row counts differ.
    ''' </summary>
    Private Sub UpdateMemoFields(ByVal stTable As String)
        On Error GoTo L0
        Dim col As New Collection
        Dim fld As DAO.Field
        Dim ind As DAO.Index
        Dim stJoin As String, stUpdate As String, stOrder As String, stWhere As String, fUpdate As Boolean
        Dim i As Integer
        Dim rs1 As DAO.Recordset, rs2 As ADODB.Recordset

        m_frmProgress.StepNext(stTable)

        Dim tdf As DAO.TableDef

        tdf = m_db.TableDefs.Item(stTable)

        ' After this loop ind is Nothing when the table has no indexes, or the last non-primary
        ' index when none is primary; both cases end the method below.
        For Each ind In tdf.Indexes
            If ind.Primary Then Exit For
        Next

        If ind Is Nothing OrElse Not ind.Primary Then Exit Sub

        ' Builds the ORDER BY list from the primary key fields, e.g. key (id, line) gives
        ' "[id],[line]".
        For Each fld In ind.Fields
            stJoin = stJoin & "t.[" & fld.Name & "]=s.[" & fld.Name & "] AND "
            stOrder = stOrder & "[" & fld.Name & "],"
        Next

        ' Removes the trailing comma from the ORDER BY list.
        stOrder = Left(stOrder, Len(stOrder) - 1)

        stJoin = Left(stJoin, Len(stJoin) - 5)


        For Each fld In tdf.Fields
            If fld.Type = DAO.DataTypeEnum.dbMemo Then
                col.Add(fld.Name)
                stUpdate = stUpdate & "t.[" & fld.Name & "] as t_" & fld.Name & ",s.[" & fld.Name & "] as s_" & fld.Name & ","
                stWhere = stWhere & "NOT s.[" & fld.Name & "] IS NULL OR "
            End If
        Next


        stUpdate = Left(stUpdate, Len(stUpdate) - 1)

        stWhere = Left(stWhere, Len(stWhere) - 4)

        Dim stSQL As String = "SELECT " & stUpdate & " FROM " & stTable & " AS t INNER JOIN " & _
            " VistaACCESS..." & stTable & "  AS s ON (" & stJoin & ") WHERE " & stWhere

        ' DAO recordset over the Access table, in primary key order.
        rs1 = m_db.OpenRecordset("SELECT * FROM " & stTable & " ORDER BY " & stOrder)
        rs2 = New ADODB.Recordset
        ' Keyset with optimistic locking so the SQL Server rows can be updated in place and
        ' RecordCount is available.
        rs2.Open("SELECT * FROM " & stTable & " ORDER BY " & stOrder, m_cnn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

        ' In DAO, RecordCount only counts rows already visited, so MoveLast is needed before
        ' comparing the two counts.
        If Not (rs1.BOF And rs1.EOF) Then rs1.MoveLast()
        If Not (rs2.BOF And rs2.EOF) Then rs2.MoveLast()
        If rs1.RecordCount <> rs2.RecordCount Then
            MsgBox("Problem in datatransfer query")
            Exit Sub
        End If
        If Not (rs1.BOF And rs1.EOF) Then rs1.MoveFirst()
        If Not (rs2.BOF And rs2.EOF) Then rs2.MoveFirst()

        While Not rs1.EOF
            fUpdate = False
            For i = 1 To col.Count
                ' Only non-null Access values are written; a Null memo leaves the Null already
                ' inserted.
                If rs1.Fields(col.Item(i)).Value IsNot System.DBNull.Value Then
                    rs2.Fields(col.Item(i)).Value = rs1.Fields(col.Item(i)).Value
                    fUpdate = True
                End If
            Next

            ' Writes the row only when at least one memo field was assigned.
            If fUpdate Then rs2.Update()

            rs1.MoveNext()
            rs2.MoveNext()
        End While

        rs1 = Nothing
        rs2 = Nothing
        Exit Sub
L0:
        ' Re-raises with the same number and description so the failure reaches the caller.
        Err.Raise(Err.Number, , Err.Description)
    End Sub
End Class
