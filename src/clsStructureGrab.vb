' Copies the schema of one SQL Server database into the DataStruct catalog tables and exports that
' catalog to StructLocation. GrabStructure connects and checks that DataStruct exists. Each Grab
' method then queues DELETE-then-INSERT statements into a clsExecution plan, which ExecPlan runs
' on its own connection; relations are instead written straight through m_cnn after the plan
' finishes. Each AddPlan and each executed step raises exeNextStep, which advances the progress
' form, so the form must exist before planning begins. The generated script text ends up in
' C:\Vista.LOG on both the normal and the error path.
Option Strict Off
Option Explicit On 
Imports ADODB
Public Class clsStructureGrab
    ''' <summary>
    ''' WithEvents routes exeNextStep to m_Execution_exeNextStep; GrabStructure creates a fresh
    ''' instance, and so an empty plan, on each run that finds DataStruct.
    ''' </summary>
    Private WithEvents m_Execution As clsExecution
    ''' <summary>
    ''' Opened by GrabStructure, used directly by GrabRelations and the export, and closed during
    ''' cleanup at theend.
    ''' </summary>
    Dim m_cnn As ADODB.Connection
    Private m_stServer As String
    Private m_stDatabase As String
    Private m_stUser As String
    Private m_stPassword As String
    Private m_stStructLocation As String
    Dim m_frmProgress As frmProgress
    Public Property Server() As String
        Get
            Server = m_stServer
        End Get
        Set(ByVal Value As String)
            m_stServer = Value
        End Set
    End Property
    Public Property Database() As String
        Get
            Database = m_stDatabase
        End Get
        Set(ByVal Value As String)
            m_stDatabase = Value
        End Set
    End Property
    Public Property User() As String
        Get
            User = m_stUser
        End Get
        Set(ByVal Value As String)
            m_stUser = Value
        End Set
    End Property
    Public Property StructLocation() As String
        Get
            StructLocation = m_stStructLocation
        End Get
        Set(ByVal Value As String)
            m_stStructLocation = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Password = m_stPassword
        End Get
        Set(ByVal Value As String)
            m_stPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' The same string is used for the connection GrabStructure opens and for the separate one
    ''' ExecPlan opens, so both reach the same server, database and credentials.
    ''' </summary>
    Private Function ConnectLine() As String
        ConnectLine = utlConnectLine(m_stServer, m_stDatabase, m_stUser, m_stPassword, True)
    End Function

    ''' <summary>
    ''' The DELETE is queued before the INSERT so a repeated run replaces earlier rows instead of
    ''' adding to them. Only user tables (xtype 'U') named with the 'tbl' prefix are kept; every
    ''' other Grab method except GrabProcs also filters on this prefix.
    ''' </summary>
    Private Sub GrabTables()
        Dim stSQL As String
        stSQL = "DELETE DataStruct..tblTables"
        m_Execution.AddPlan(stSQL)
        stSQL = "INSERT INTO DataStruct..tblTables ([ID],[TableName]) " & _
                 "SELECT [id],[name] FROM sysobjects WHERE xtype='U' AND name LIKE 'tbl%'"
        m_Execution.AddPlan(stSQL)
    End Sub
    Private Sub GrabFields()
        Dim stSQL As String
        stSQL = "DELETE DataStruct..tblFields"
        m_Execution.AddPlan(stSQL)
        stSQL = "INSERT INTO DataStruct..tblFields ([TableID],[ID],[FieldName],[FieldType],[Default],[AllowNulls],[Len],[Identity],[IdentitySeed],[IdentityIncr])" & _
                 "SELECT C.TableID,C.colid,C.COLUMN_NAME,C.DATA_TYPE,C.COLUMN_DEFAULT,C.IS_NULLABLE,C.LEN,C.IsIdentity, I.IDENT_SEED,I.IDENT_INCR FROM " & _
                 "(SELECT  sysobjects.id as TableID, sysobjects.name as TABLE_NAME,Convert(Bit, (syscolumns.status & 128)) as IsIdentity, syscolumns.name As COLUMN_NAME,syscolumns.colid ,stypes.name as DATA_TYPE,CASE syscolumns.isnullable WHEN 1 THEN 1 ELSE 0 END AS IS_NULLABLE, syscolumns.prec As LEN,syscolumns.Length As LENGTH, i.COLUMN_DEFAULT " & _
                 "FROM ((syscolumns LEFT JOIN sysobjects on syscolumns.id=sysobjects.id) LEFT JOIN " & _
                 "(SELECT systypes.xtype, Min(systypes.name) as name FROM systypes GROUP BY xtype) as stypes ON syscolumns.xtype=stypes.xtype) LEFT JOIN INFORMATION_SCHEMA.COLUMNS i ON syscolumns.name=i.COLUMN_NAME AND sysobjects.name=i.TABLE_NAME WHERE sysobjects.name LIKE 'tbl%' AND sysobjects.xtype='U' ) as C LEFT JOIN (SELECT TABLE_NAME,COLUMN_NAME,IDENT_INCR(TABLE_NAME) As IDENT_INCR,IDENT_SEED(TABLE_NAME) As IDENT_SEED FROM INFORMATION_SCHEMA.Columns WHERE TABLE_SCHEMA = 'dbo' AND COLUMNPROPERTY (OBJECT_ID(TABLE_NAME), COLUMN_NAME , 'IsIdentity') =1) as I ON C.TABLE_NAME=I.TABLE_NAME AND C.COLUMN_NAME=I.COLUMN_NAME "

        m_Execution.AddPlan(stSQL)
    End Sub
    Private Sub GrabIndexes()
        Dim stSQL As String
        ' Both index tables are cleared before either is refilled.
        m_Execution.AddPlan("DELETE DataStruct..tblIndexes")
        m_Execution.AddPlan("DELETE DataStruct..tblIndexDetails")
        ' Rows with indid 0 or 255 and names matching '_WA_SYS%' are excluded here and in the
        ' details query alike. Status bit 1 becomes IgnoreDups and bit 2048 becomes Primary.
        stSQL = "INSERT INTO DataStruct..tblIndexes ([ID],[Name],[TableID],[IgnoreDups],[Primary],[Unique]) " & _
                 "SELECT  sysIndexes.indid, sysIndexes.name As IndexName,sysObjects.[ID] as TableID,convert(bit,(sysIndexes.status & 1)) As IgnoreDups,convert(bit,(sysIndexes.status & 2048)) As PrimaryKey,INDEXPROPERTY(sysIndexes.id,sysIndexes.name ,'IsUnique') As IsUnique FROM sysIndexes LEFT JOIN sysObjects ON sysIndexes.ID=sysObjects.ID WHERE sysIndexes.indID<>0 AND sysIndexes.indID<>255 AND sysIndexes.Name NOT LIKE '_WA_SYS%' AND sysObjects.Name LIKE 'tbl%' "
        m_Execution.AddPlan(stSQL)
        ' One row per key column per index; KeyNo becomes SerNum, the column's position within the
        ' index key.
        stSQL = "INSERT INTO DataStruct..tblIndexDetails ([IndexID],[TableID],[ColumnID],[SerNum]) " & _
                 "SELECT  sysIndexes.indid,sysObjects.[ID] as TableID, qryFields.colid, qryFields.KeyNo " & _
                 "FROM (sysIndexes LEFT JOIN sysObjects ON sysIndexes.ID=sysObjects.ID) LEFT JOIN " & _
                 "(SELECT sysindexkeys.*, sysColumns.Name As ColumnName FROM sysindexkeys LEFT JOIN sysColumns ON sysindexkeys.id=syscolumns.id and sysindexkeys.colid=syscolumns.colid) as qryFields  ON sysindexes.id=qryFields.id and sysindexes.indid=qryFields.indid " & _
                "WHERE sysIndexes.indID<>0 AND sysIndexes.indID<>255 AND sysIndexes.Name NOT LIKE '_WA_SYS%' AND sysObjects.Name LIKE 'tbl%' "
        m_Execution.AddPlan(stSQL)
    End Sub
    Private Sub GrabProcs()
        Dim stSQL As String
        stSQL = "DELETE DataStruct..tblProcedures"
        m_Execution.AddPlan(stSQL)
        ' Procedures are chosen by an 'sp' name prefix rather than 'tbl'. A definition that
        ' syscomments stores in several rows is inserted as several rows sharing one ID.
        stSQL = "INSERT INTO DataStruct..tblProcedures(ID,Name,[SQL]) SELECT sysObjects.id,sysobjects.name, syscomments.text as SQL_Statement " & _
                 "FROM sysObjects LEFT JOIN sysComments ON sysObjects.id=sysComments.id WHERE xtype='P' and name LIKE 'sp%'"
        m_Execution.AddPlan(stSQL)
    End Sub
    Private Sub GrabTrigs()
        Dim stSQL As String
        stSQL = "DELETE DataStruct..tblTriggers"
        m_Execution.AddPlan(stSQL)
        ' Triggers are chosen through their parent table (parent_obj joined back to sysobjects),
        ' so a trigger is kept when its table has the 'tbl' prefix, whatever the trigger's own
        ' name.
        stSQL = "INSERT INTO DataStruct..tblTriggers (ID,Name,[SQL]) SELECT sysobjects.id,sysobjects.name, syscomments.Text As SQL_Statement " & _
                 "FROM (sysobjects LEFT JOIN sysobjects AS sysTables ON sysobjects.parent_obj=sysTables.id)  LEFT JOIN syscomments ON sysobjects.id=syscomments.id WHERE sysobjects.xtype='TR' AND sysTables.Name LIKE 'tbl%'"
        m_Execution.AddPlan(stSQL)
    End Sub

    Private Sub GrabViews()
        Dim stSQL As String
        stSQL = "DELETE DataStruct..tblViews"
        m_Execution.AddPlan(stSQL)
        stSQL = "INSERT INTO DataStruct..tblViews(ID,Name,[SQL])" & _
                 "SELECT sysobjects.id,sysobjects.name, syscomments.Text  As SQL_Statement " & _
                 "FROM sysobjects   LEFT JOIN syscomments ON sysobjects.id=syscomments.id WHERE sysobjects.xtype='V' AND name LIKE 'tbl%'"
        m_Execution.AddPlan(stSQL)
    End Sub
    ''' <summary>
    ''' Unlike the other Grab methods, these statements run at once on m_cnn rather than being
    ''' queued. They never appear in ExecLines, and a failure jumps straight to GrabStructure's
    ''' error handler.
    ''' </summary>
    Private Sub GrabRelations()
        Dim stSQL As String
        m_cnn.Execute("DELETE t FROM DataStruct..tblRelations AS t ")
        m_cnn.Execute("DELETE t FROM DataStruct..tblRelationDetails AS t ")
        ' Foreign keys (type 'F') on 'tbl' tables are matched by constraint name to
        ' REFERENTIAL_CONSTRAINTS. A CASCADE rule becomes 1 and any other rule becomes 0.
        stSQL = "INSERT INTO DataStruct..tblRelations ([ID],TableID,Name,CascadeUpdate,CascadeDelete) " & _
                "SELECT r.ID,r.TableID,r.Name,r.UPDATE_RULE,r.DELETE_RULE " & _
                "FROM (SELECT o.id,o.name,o.parent_obj as TableID,r.UPDATE_RULE,r.DELETE_RULE FROM sysobjects o LEFT JOIN sysobjects t ON o.parent_obj=t.id LEFT JOIN (SELECT CONSTRAINT_NAME, CASE UPDATE_RULE WHEN 'CASCADE' THEN 1 ELSE 0 END AS UPDATE_RULE, CASE DELETE_RULE WHEN 'CASCADE' THEN 1 ELSE 0 END AS DELETE_RULE FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS ) r ON o.Name=r.CONSTRAINT_NAME WHERE o.type='F' AND t.name LIKE 'tbl%') as r"
        m_cnn.Execute(stSQL)
        ' Only constraint IDs already present in tblRelations are copied, so this must run after
        ' the previous INSERT. keyno keeps the column order of multi-column keys.
        stSQL = "INSERT INTO DataStruct..tblRelationDetails (RelationID,FieldID,ForeignFieldID,ForeignTableID,SerNum) " & _
        "SELECT f.ID,f.FieldID,f.ForeignFieldID,f.ForeignTableID,f.KeyNo " & _
        "FROM (SELECT k.keyno,k.constid as id,k.fkeyid As TableID,k.rkeyid as ForeignTableID, k.fkey as FieldID,k.rkey as ForeignFieldID FROM sysforeignkeys k) as f " & _
        "WHERE f.ID IN (SELECT ID FROM DataStruct..tblRelations)"
        m_cnn.Execute(stSQL)
    End Sub
    ''' <summary>
    ''' Queues, as the first plan step, an xp_cmdshell echo whose single '&gt;' overwrites
    ''' C:\errors.log at the start of each run; ExecPlan later appends to that file. The handler
    ''' covers only failures while queuing, because the command itself runs later inside ExecPlan.
    ''' </summary>
    Private Function LockDatabase() As Boolean
        On Error GoTo Lkerror
        m_Execution.AddPlan("exec master..xp_cmdshell 'echo Start logging on: " & Now & " >C:\errors.log'")
        LockDatabase = True
        Exit Function
Lkerror:
        LockDatabase = False
    End Function
    ''' <summary>
    ''' Raised once per queued command and once per executed step, so the progress form advances
    ''' during both planning and execution.
    ''' </summary>
    Private Sub m_Execution_exeNextStep() Handles m_Execution.exeNextStep
        m_frmProgress.StepNext("")
    End Sub
    Public Sub GrabStructure()
        On Error GoTo choke
        m_cnn = utlConnectDatabase(ConnectLine())
        If m_cnn Is Nothing Then
            Exit Sub
        End If
        ' When DataStruct is missing, nothing is planned or run and control falls through to the
        ' cleanup at theend.
        If utlDBExist(m_cnn, "DataStruct") = False Then
        Else
            m_frmProgress = New frmProgress
            m_Execution = New clsExecution
            m_frmProgress.Visible = True
            If LockDatabase() = False Then
            Else
                ' Brackets, with any ']' doubled, let a database name containing spaces or ']' be
                ' used in the USE statement.
                m_Execution.AddPlan("USE [" & Replace(m_stDatabase, "]", "]]") & "]")
                m_frmProgress.SetStatus("Generating script: Grab tables structure...")
                GrabTables()
                m_frmProgress.SetStatus("Generating script: Grab field structure...")
                GrabFields()
                m_frmProgress.SetStatus("Generating script: Grab indexes structure...")
                GrabIndexes()
                m_frmProgress.SetStatus("Generating script: Grab trigers structure...")
                GrabTrigs()
                m_frmProgress.SetStatus("Generating script: Grab store rocedures structure...")
                GrabProcs()
                m_frmProgress.SetStatus("Generating script: Grab views structure...")
                GrabViews()
                m_frmProgress.SetStatus("Executing the script")
                ' TransactOn is False, so each step takes effect as it runs and a failed step does
                ' not undo earlier ones. ExecPlan logs step errors itself, so they do not reach
                ' choke.
                m_Execution.ExecPlan(ConnectLine(), False)
                m_frmProgress.SetStatus("Generating script: Grab relations structure...")
                GrabRelations()
                ' Processes pending window messages, such as progress form updates, before the
                ' export starts.
                System.Windows.Forms.Application.DoEvents()
                utlExportDatabase(m_cnn, "DataStruct", m_stStructLocation, True)
            End If
        End If

theend:
        ' Resume Next makes each cleanup step best-effort: when the form, plan or connection was
        ' never created, as when DataStruct was missing, that step is skipped and the rest still
        ' run.
        On Error Resume Next
        ' The file is deleted and reopened for Output, so each run replaces the previous script
        ' text.
        If Dir("C:\Vista.LOG") <> "" Then
            Kill("C:\Vista.LOG")
        End If
        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)

        Print(1, m_Execution.ExecLines)
        m_frmProgress.Close()
        m_frmProgress = Nothing
        FileClose(1)
        m_cnn.Close()
        ' Opens both the script and the error log in Notepad only when VerType returns "Primary".
        If VerType() = "Primary" Then
            Shell("notepad ""C:\Vista.LOG""", AppWinStyle.NormalFocus)
            Shell("notepad ""C:\errors.LOG""", AppWinStyle.NormalFocus)
        End If
        Exit Sub
' Reports the error and writes the script so far plus the error text to C:\Vista.LOG, then resumes
' at theend, which deletes that file and rewrites it with the script alone.
choke:
        Dim stEr As String
        stEr = "ERROR - " & Err.Number & ":" & Err.Description

        MsgBox(Err.Description)
        Err.Clear()
        On Error Resume Next
        If Dir("C:\Vista.LOG") <> "" Then
            Kill("C:\Vista.LOG")
        End If
        FileOpen(1, "C:\Vista.LOG", OpenMode.Output, OpenAccess.Write)

        Print(1, m_Execution.ExecLines)
        Print(1, "")
        Print(1, stEr)
        FileClose(1)

        Resume theend
        MsgBox(Err.Description)
        Resume

    End Sub

End Class
