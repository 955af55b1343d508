''' <summary>
''' Moves a selected slice of data between a working SQL Server database and a staging database
''' named Updatedata, which travels as an exported file. GrabData creates Updatedata, queues
''' INSERT…SELECT copies from the working database into it, runs them and exports the result to
''' ExternDataPath. UpdateData imports that file, asks for a distributor, backs up the working
''' database, queues deletes and copies in the opposite direction, and then drops Updatedata. Most
''' steps only append SQL to the shared m_Execution plan through CopyTable or AddPlan, so the order
''' of the Grab and Update calls is the order in which the statements run when ExecPlan executes
''' them. A few lookups (contacts, price list IDs, the new-products table) run at once on m_cnn
''' while the plan is being built.
''' </summary>
Public Class clsUpdateData
    ''' <summary>
    ''' Marker value for CopyTable's name/value pairs: a column paired with it is left out of both
    ''' the INSERT column list and the SELECT list, so the destination fills it itself, for example
    ''' by generating a new identity value.
    ''' </summary>
    Const DATA_NO_CHANGE = "Data no change"

    ''' <summary>
    ''' Log of the executed plan lines; both entry points delete and rewrite it during cleanup, so
    ''' it holds only the latest run.
    ''' </summary>
    Const LogFile = "C:\Vista.LOG"
    ''' <summary>
    ''' Log that LockDatabase's queued shell command restarts with a timestamp; after a run it is
    ''' opened in Notepad or named in a message.
    ''' </summary>
    Const ErrorFile = "C:\errors.LOG"

    ''' <summary>
    ''' Progress window, created by each entry point before the plan runs, because
    ''' m_Execution_exeNextStep advances it on every executed step.
    ''' </summary>
    Private m_frmProgress As frmProgress

    ''' <summary>
    ''' Used both for immediate lookups while the plan is built and for DefaultDatabase before
    ''' ExecPlan; each entry point opens it from ConnectLine, and the cleanup closes it.
    ''' </summary>
    Private m_cnn As ADODB.Connection
    Private m_db As DAO.Database

    Private m_stServer As String
    Private m_stDatabase As String
    Private m_stUser As String
    Private m_stPassword As String
    Private m_stExternDataPath As String

    ''' <summary>
    ''' CodeNo of the distributor chosen in UpdateData; UpdatePriceList uses it to find that
    ''' distributor's price list in Updatedata.
    ''' </summary>
    Private m_stDistributer As String

    ''' <summary>
    ''' Accumulates the SQL plan that every Grab and Update step appends to; its ExecLines are what
    ''' the cleanup writes to the log.
    ''' </summary>
    Private WithEvents m_Execution As New clsExecution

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

    ''' <summary>
    ''' Path of the exported staging database: GrabData writes it and UpdateData reads it back.
    ''' </summary>
    Public Property ExternDataPath() As String
        Get
            Return m_stExternDataPath
        End Get
        Set(ByVal Value As String)
            m_stExternDataPath = Value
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

    Private Function ConnectLine() As String
        ' Connection string for the configured server and database; it is also passed to ExecPlan,
        ' so the plan runs against the same target.
        Return utlConnectLine(m_stServer, m_stDatabase, m_stUser, m_stPassword, True)
    End Function

    ''' <summary>
    ''' Copies only active items (DELETED=0), leaving Cost and UnitCost out so that Updatedata gets
    ''' their defaults instead of local costs, then copies the separation and common product tables
    ''' whole.
    ''' </summary>
    Private Sub GrabItems()
        Dim i As Long
        ' Here for Items
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcItems", "DELETED=0", _
            "Cost", DATA_NO_CHANGE, "UnitCost", DATA_NO_CHANGE)
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcSeperation", "")
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcCommon", "")
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcCommonItems", "")

        ' Must run before the item-supplier copy: GrabSupplier returns 1 once it has queued the
        ' supplier contact renumbered to SerNum 1, or 0 when that contact is not found.
        i = GrabSupplier()

        ' Every item-supplier link is rewritten to point at that supplier number, with UnitCost
        ' forced to 0.
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcItemsSuppliers", "", _
            "ContactID", CStr(i), "UnitCost", "0")
    End Sub

    ''' <summary>
    ''' All three finish tables are copied whole, with their IDs kept.
    ''' </summary>
    Private Sub GrabFinishes()
        ' Take care of the Finish tables
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcFinishList", "")
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcFinish", "")
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcFinishItemMap", "")
    End Sub

    ''' <summary>
    ''' Looks up one fixed contact by company, first name and last name, then copies it with its
    ''' addresses, phones and e-mails into Updatedata under SerNum 1, with Client 0 on the contact
    ''' row; this is the SerNum=1 data that UpdateVistaCard reads back. With no match it exits early
    ''' and returns the Long default of 0.
    ''' </summary>
    Private Function GrabSupplier() As Long
        Dim rs As ADODB.Recordset, i As Long

        rs = m_cnn.Execute("SELECT * FROM tbl_cntContacts WHERE Company='Northwind Displays Inc.' AND " & _
            "FirstName='Alex' AND LastName='Sample' AND DELETED=0")
        If rs.BOF And rs.EOF Then
            Exit Function
        End If
        rs.MoveFirst()
        ' If several contacts match, only the first row is used.
        i = rs.Fields("SerNum").Value
        rs = Nothing
        CopyTable("Updatedata", m_stDatabase, "tbl_cntContacts", "SerNum=" & CStr(i), _
            "SerNum", "1", "Client", "0")
        CopyTable("Updatedata", m_stDatabase, "tbl_cntAddresses", "SerNum=" & CStr(i), "SerNum", "1")
        CopyTable("Updatedata", m_stDatabase, "tbl_cntPhones", "SerNum=" & CStr(i), "SerNum", "1")
        CopyTable("Updatedata", m_stDatabase, "tbl_cntEMail", "SerNum=" & CStr(i), "SerNum", "1")
        GrabSupplier = 1
    End Function


    ''' <summary>
    ''' Copies all distributors; GrabData calls this before GrabDistPriceList because that method's
    ''' subquery reads the distributors already in Updatedata.
    ''' </summary>
    Public Sub GrabDistributers()
        CopyTable("Updatedata", m_stDatabase, "tbl_cntDistributors", "")
    End Sub

    Private Sub GrabUnits()
        CopyTable("Updatedata", m_stDatabase, "tbl_pdcLengthUnits", "")
    End Sub

    ''' <summary>
    ''' Copies one price list, found by name in the working database, together with its items and
    ''' products. Without pclID the rows keep their source ID; with a pclID they are renumbered to
    ''' it and the index row is renamed Recommended. GrabData calls this twice for DEFAULT, first
    ''' with 0 and then without, so Updatedata holds a Recommended list with ID 0 and the default
    ''' list under its own ID, both findable by name in UpdatePriceList.
    ''' </summary>
    Private Sub GrabPriceList(ByVal stPriceList As String, Optional ByVal pclID As Long = -1)
        Dim i As Long
        Dim rs As ADODB.Recordset

        rs = m_cnn.Execute("SELECT * FROM tbl_pclIndex WHERE Name='" & Replace(stPriceList, "'", "''") & "'")
        ' No list with that name means nothing is queued.
        If rs.BOF And rs.EOF Then
            Exit Sub
        End If
        i = rs.Fields("ID").Value

        If pclID = -1 Then
            CopyTable("Updatedata", m_stDatabase, "tbl_pclIndex", "ID=" & CStr(i))
            CopyTable("Updatedata", m_stDatabase, "tbl_pclItems", "pclID=" & CStr(i))
            CopyTable("Updatedata", m_stDatabase, "tbl_pclProducts", "pclID=" & CStr(i))
        Else
            CopyTable("Updatedata", m_stDatabase, "tbl_pclIndex", "ID=" & CStr(i), "ID", CStr(pclID), "Name", "Recommended")
            CopyTable("Updatedata", m_stDatabase, "tbl_pclItems", "pclID=" & CStr(i), "pclID", CStr(pclID))
            CopyTable("Updatedata", m_stDatabase, "tbl_pclProducts", "pclID=" & CStr(i), "pclID", CStr(pclID))
        End If
        rs = Nothing
    End Sub

    Private Sub GrabDistPriceList()
        ' The unqualified tbl_cntDistributors in the criteria is resolved when the plan runs after
        ' USE [Updatedata], so it selects the price lists of the distributors that
        ' GrabDistributers copied.
        CopyTable("Updatedata", m_stDatabase, "tbl_pclIndex", "ID IN (SELECT pclID FROM tbl_cntDistributors)")
        CopyTable("Updatedata", m_stDatabase, "tbl_pclItems", "pclID IN (SELECT pclID FROM tbl_cntDistributors)")
        CopyTable("Updatedata", m_stDatabase, "tbl_pclProducts", "pclID IN (SELECT pclID FROM tbl_cntDistributors)")
    End Sub

    Private Sub GrabLogo()
        ' Only the icon row with Key 0 is transferred.
        CopyTable("Updatedata", m_stDatabase, "tblIcons", "[Key]=0")
    End Sub

    Private Sub GrabTerms()
        ' The Special-D payment term is copied with its Hide column forced to -1.
        CopyTable("Updatedata", m_stDatabase, "tblPayment", "PayMent='Special-D'", "Hide", "-1")
    End Sub

    Private Sub GrabProperties()
        CopyTable("Updatedata", m_stDatabase, "tblProperties", "prpName='SECRET1'")
    End Sub

    ''' <summary>
    ''' Queues one INSERT…SELECT that copies the rows of stTable from stSDatabase to stTDatabase,
    ''' filtered by stCriteria. Args holds name/value pairs: a named column gets the literal value
    ''' instead of the source column, DATA_NO_CHANGE drops the column, all other columns are copied
    ''' unchanged, and a column named ts is always skipped. For example, Args
    ''' ("SerNum","1","Client","0") produces 1 AS [SerNum] and 0 AS [Client] in the SELECT list.
    ''' </summary>
    Private Sub CopyTable(ByVal stTDatabase As String, ByVal stSDatabase As String, _
            ByRef stTable As String, ByVal stCriteria As String, ByVal ParamArray Args() As String)
        Dim rs As ADODB.Recordset
        Dim i As Integer
        Dim stR() As String, stSQL As String
        Dim stField As String, stFields As String, stValues As String
        Dim bValueField As Boolean, bIdField As Boolean, bAnyIdentity As Boolean

        ' The metadata is read immediately through m_cnn, so OBJECT_ID resolves stTable in the
        ' connection's current database rather than in either database argument; status bit 128
        ' flags identity columns, and t.name gives the column's type name.
        rs = m_cnn.Execute("SELECT c.name,convert(bit,status & 128) IsIdentity, t.name as FieldType " & _
            "FROM syscolumns c " & _
                "LEFT JOIN  (SELECT systypes.xtype, Min(systypes.name) as name FROM systypes GROUP BY xtype) as t ON c.xtype=t.xtype " & _
            "WHERE ID=OBJECT_ID('" & stTable & "')")
        If Not (rs.BOF And rs.EOF) Then
            rs.MoveFirst()
        End If

        stFields = ""
        stValues = ""
        bAnyIdentity = False
        While Not rs.EOF
            bValueField = True
            stField = ""
            ' A column whose name cannot be read leaves stField empty and is skipped below.
            On Error Resume Next
            stField = rs.Fields("Name").Value
            On Error GoTo 0
            ' Keeps the progress window responsive while the columns are scanned.
            System.Windows.Forms.Application.DoEvents()

            If stField <> "" And stField <> "ts" Then
                bIdField = False
                If IsArray(Args) Then
                    i = LBound(Args)
                    ' Only even positions are compared as names; with four Args, i takes 0 and
                    ' then 2, and with an empty Args UBound is -1, so the loop never runs and
                    ' every column is copied as is.
                    While i < UBound(Args) And Not bIdField
                        bIdField = (stField = Args(i))
                        If Not bIdField Then i += 2
                    End While
                    If bIdField Then
                        ' This is a custom value for the destination table
                        If Args(i + 1) <> DATA_NO_CHANGE Then
                            If rs.Fields("FieldType").Value = "nvarchar" Or rs.Fields("FieldType").Value = "ntext" Then
                                stValues &= "'" & Args(i + 1) & "' AS [" & rs.Fields("Name").Value & "],"
                            Else
                                stValues &= Args(i + 1) & " AS [" & rs.Fields("Name").Value & "],"
                            End If
                        Else
                            ' Dropping the column from both lists lets the destination supply its
                            ' value.
                            bValueField = False
                        End If
                    Else
                        stValues &= "[" & rs.Fields("Name").Value & "],"
                    End If
                End If

                If bValueField Then
                    stFields &= "[" & rs.Fields("Name").Value & "],"
                End If

                ' An identity column counts only when its value is copied, so omitting it with
                ' DATA_NO_CHANGE lets the server number the rows without IDENTITY_INSERT.
                If bValueField And rs.Fields("IsIdentity").Value Then
                    bAnyIdentity = True
                End If
            End If

            rs.MoveNext()
        End While

        ' A table with no readable columns, for example one missing from the connection's
        ' database, queues nothing.
        If stFields <> "" Then
            ' Strips the trailing commas, so "[A],[B]," becomes "[A],[B]".
            stFields = Left(stFields, Len(stFields) - 1)
            stValues = Left(stValues, Len(stValues) - 1)
            ' Builds three-part names with an empty schema, such as Updatedata..tblIcons, on both
            ' sides.
            stR = New String() {"INSERT INTO ", stTDatabase, "..", stTable, " (", stFields, ") SELECT ", stValues, " FROM ", stSDatabase, "..", stTable}
            stSQL = Join(stR, "")
            If stCriteria <> "" Then
                stSQL &= " WHERE " & stCriteria
            End If

            ' IDENTITY_INSERT is switched on only around this insert so that explicit identity
            ' values are accepted, and switched off again because SQL Server allows it for one
            ' table at a time per session.
            If bAnyIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTDatabase & ".." & stTable & " ON", "", False, 0)
            m_Execution.AddPlan(stSQL, "Copy data to table " & stTable, False, 0)
            If bAnyIdentity Then m_Execution.AddPlan("SET IDENTITY_INSERT " & stTDatabase & ".." & stTable & " OFF", "", False, 0)
        End If
    End Sub

    ''' <summary>
    ''' Queues a command, run through xp_cmdshell when the plan executes, that overwrites the error
    ''' log with a start line and the current time. It returns True unless AddPlan raises, in which
    ''' case the handler returns False.
    ''' </summary>
    Private Function LockDatabase() As Boolean
        On Error GoTo ErrL
        m_Execution.AddPlan("exec master..xp_cmdshell 'echo Start logging on: " & Now() & " >C:\errors.log'", "", False, 0)
        LockDatabase = True
ExitL:
        Exit Function
ErrL:
        LockDatabase = False
        Resume ExitL
    End Function

    ''' <summary>
    ''' Hands each table name listed in DataStruct..tblUpdatingList to utlCreateTable, together with
    ''' the connection and the plan; GrabData calls it before any Grab step queues copies.
    ''' </summary>
    Private Sub FillUpdateDatabase()
        Dim rs As ADODB.Recordset

        rs = m_cnn.Execute("SELECT * FROM DataStruct..tblUpdatingList")
        If Not (rs.BOF And rs.EOF) Then rs.MoveFirst()
        While Not rs.EOF
            utlCreateTable(rs.Fields("UpdateTable").Value, rs.Fields("UpdateTable").Value, m_cnn, m_Execution)
            rs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Raised by the executor as the plan runs; it advances the progress form, which must still be
    ''' open at that point.
    ''' </summary>
    Private Sub m_Execution_exeNextStep() Handles m_Execution.exeNextStep
        m_frmProgress.StepNext("")
    End Sub

    ''' <summary>
    ''' Builds and exports the staging database. Connection, lock and database-creation failures
    ''' jump to ErrL, which still writes the log and closes the form.
    ''' </summary>
    Public Sub GrabData()
        On Error GoTo ErrH
        Dim stErr As String

        m_frmProgress = New frmProgress
        m_frmProgress.Visible = True
        m_cnn = utlConnectDatabase(ConnectLine())
        ' A failed connection goes straight to cleanup, where the close runs under Resume Next.
        If m_cnn Is Nothing Then GoTo ErrL

        If Not LockDatabase() Then
            GoTo ErrL
        End If

        m_frmProgress.SetStatus("Generating script: create database...")
        If Not utlCreateDatabase(m_cnn, "Updatedata", True, "") Then GoTo ErrL

        ' Makes Updatedata the current database for every later statement in the plan, which is
        ' how unqualified names such as GrabDistPriceList's subquery resolve.
        m_Execution.AddPlan("USE [Updatedata]", "", False, 0)

        FillUpdateDatabase()

        ' Distributors come first because GrabDistPriceList reads them from Updatedata.
        m_frmProgress.SetStatus("Grab data: Ddistributers...")
        GrabDistributers()
        m_frmProgress.SetStatus("Grab data: Items...")
        GrabItems()
        m_frmProgress.SetStatus("Grab data: Finishes...")
        GrabFinishes()
        m_frmProgress.SetStatus("Grab data: Units...")
        GrabUnits()
        m_frmProgress.SetStatus("Grab data: Price lists...")
        ' The default list is grabbed twice: once renumbered to 0 and renamed Recommended, and
        ' once unchanged.
        GrabPriceList("DEFAULT", 0)
        GrabPriceList("DEFAULT")
        GrabDistPriceList()
        m_frmProgress.SetStatus("Grab data: Logo...")
        GrabLogo()
        m_frmProgress.SetStatus("Grab data: Terms...")
        GrabTerms()
        m_frmProgress.SetStatus("Grab data: Properies...")
        GrabProperties()

        m_frmProgress.SetStatus("Executing the script")
        System.Windows.Forms.Application.DoEvents()
        ' The switch to Updatedata happens only after every CopyTable metadata lookup has run on
        ' the connection's original database.
        m_cnn.DefaultDatabase = "Updatedata"
        m_Execution.ExecPlan(ConnectLine(), False)
        System.Windows.Forms.Application.DoEvents()
        ' Reached only if nothing above raised an error.
        utlExportDatabase(m_cnn, "Updatedata", m_stExternDataPath, True)
' Shared cleanup for success, early jumps and ErrH; Resume Next lets each step run even when an
' object was never set.
ErrL:

        ' Write the Execution lines to a log file
        On Error Resume Next
        m_cnn.Close()
        ' Deleting the old log first means the Append writes a fresh file holding only this run's
        ' plan lines.
        If Dir(LogFile) <> "" Then Kill(LogFile)
        FileOpen(1, LogFile, OpenMode.Append, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        m_frmProgress.Close()
        m_frmProgress = Nothing

        FileClose(1)

        ' - NOT FOR DISTRIBUTION
        Shell("notepad " & ControlChars.Quote & LogFile & ControlChars.Quote, AppWinStyle.MaximizedFocus)
        Shell("notepad " & ControlChars.Quote & ErrorFile & ControlChars.Quote, AppWinStyle.MaximizedFocus)
        Exit Sub

' Shows and logs the error text, then resumes into the shared cleanup.
ErrH:
        stErr = "ERROR - " & CStr(Err.Number) & ":" & Err.Description
        MsgBox(Err.Description)
        Err.Clear()
        On Error Resume Next
        If Dir(LogFile) <> "" Then Kill(LogFile)
        FileOpen(1, LogFile, OpenMode.Append, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        Print(1, "")
        Print(1, stErr)
        FileClose(1)

        Resume ErrL

        MsgBox(Err.Description)
        Resume ErrL
    End Sub

    ''' <summary>
    ''' Empties the item, separation, item-supplier and part-number-supplier tables, then refills
    ''' the first three from Updatedata with their IDs kept. The unqualified DELETE targets resolve
    ''' to the database the plan runs in, which UpdateData sets to the working database.
    ''' </summary>
    Private Sub UpdateItems()
        m_Execution.AddPlan("DELETE tbl_pdcItems FROM tbl_pdcItems", "", False, 0)
        m_Execution.AddPlan("DELETE tbl_pdcSeperation FROM tbl_pdcSeperation", "", False, 0)
        m_Execution.AddPlan("DELETE tbl_pdcItemsSuppliers FROM tbl_pdcItemsSuppliers", "", False, 0)
        m_Execution.AddPlan("DELETE tbl_pdcPartNoSupplier FROM tbl_pdcPartNoSupplier", "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcItems", "")
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcSeperation", "")
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcItemsSuppliers", "")
    End Sub

    ''' <summary>
    ''' Unlike most steps, this runs at once: it rebuilds Updatedata..tbl_tmpNewProducts with the
    ''' product numbers that exist in Updatedata but not locally, then queues copies of only those
    ''' products and their common-item rows, leaving ID to the server. UpdatePriceList filters on
    ''' the same table, so this step must come first.
    ''' </summary>
    Private Sub UpdateProducts()
        Dim stSQL As String

        stSQL = "INSERT INTO Updatedata..tbl_tmpNewProducts (CProductNo) SELECT s.CProductNo FROM Updatedata..tbl_pdcCommon " & _
            "AS s LEFT JOIN " & m_stDatabase & "..tbl_pdcCommon AS l ON s.CProductNo=l.CProductNo COLLATE DATABASE_DEFAULT " & _
            "WHERE l.CProductNo IS NULL"

        ' The drop fails when the table does not exist yet, and that error is ignored.
        On Error Resume Next
        m_cnn.Execute("DROP TABLE Updatedata..tbl_tmpNewProducts")
        On Error GoTo 0

        m_cnn.Execute("CREATE TABLE Updatedata..tbl_tmpNewProducts (CProductNo nvarchar(255) PRIMARY KEY)")

        ' Filled from the current local data, before any queued delete or insert has run.
        m_cnn.Execute(stSQL)

        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcCommon", _
            "CProductNo IN (SELECT CProductNo FROM Updatedata..tbl_tmpNewProducts)")
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcCommonItems", _
            "CProductNo IN (SELECT CProductNo FROM Updatedata..tbl_tmpNewProducts)", "ID", DATA_NO_CHANGE)
    End Sub

    ''' <summary>
    ''' Replaces all three finish tables wholesale with the Updatedata rows, IDs included.
    ''' </summary>
    Private Sub UpdateFinishes()
        m_Execution.AddPlan("DELETE tbl_pdcFinishList FROM tbl_pdcFinishList", "", False, 0)
        m_Execution.AddPlan("DELETE tbl_pdcFinish FROM tbl_pdcFinish", "", False, 0)
        m_Execution.AddPlan("DELETE tbl_pdcFinishItemMap FROM tbl_pdcFinishItemMap", "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcFinishList", "")
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcFinish", "")
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcFinishItemMap", "")
    End Sub

    ''' <summary>
    ''' The length-unit table is emptied and refilled from Updatedata.
    ''' </summary>
    Private Sub UpdateUnits()
        m_Execution.AddPlan("DELETE tbl_pdcLengthUnits FROM tbl_pdcLengthUnits", "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tbl_pdcLengthUnits", "")
    End Sub

    ''' <summary>
    ''' Brings one price list from Updatedata into the working database. For "Distributers" the
    ''' source ID is the chosen distributor's pclID; otherwise it is found by list name. The local
    ''' list is then looked up by stPriceList itself. With no source the method does nothing; an
    ''' existing local Default list is left untouched, and a list missing locally is copied with its
    ''' source IDs.
    ''' </summary>
    Private Sub UpdatePriceList(ByVal stPriceList As String)
        Dim lID As Long, lSrcID As Long
        Dim rs As ADODB.Recordset
        Dim bExists As Boolean

        ' For example, a chosen CodeNo of X7 returns the pclID stored for X7 in Updatedata.
        If stPriceList = "Distributers" Then
            rs = m_cnn.Execute("SELECT pclID FROM Updatedata..tbl_cntDistributors WHERE CodeNo='" & Replace(m_stDistributer, "'", "''") & "'")
        Else
            rs = m_cnn.Execute("SELECT ID FROM Updatedata..tbl_pclIndex WHERE Name='" & Replace(stPriceList, "'", "''") & "'")
        End If
        If rs.BOF And rs.EOF Then
            Exit Sub
        End If
        lSrcID = rs.Fields(0).Value

        bExists = False
        ' Runs on m_cnn's current database and searches for the literal stPriceList, so in the
        ' distributor case it looks for a list named Distributers.
        rs = m_cnn.Execute("SELECT ID FROM tbl_pclIndex WHERE Name='" & Replace(stPriceList, "'", "''") & "'")
        If Not (rs.BOF And rs.EOF) Then
            'The default price list exists and never deleted
            If stPriceList = "Default" Then Exit Sub

            bExists = True
            lID = rs.Fields("ID").Value
        End If

        If bExists Then
            ' An existing list keeps its local ID. Its index and item rows are replaced under lID;
            ' its product prices are kept, and only new products get theirs from the transfer.
            m_Execution.AddPlan("DELETE tbl_pclIndex FROM tbl_pclIndex WHERE ID=" & CStr(lID), "", False, 0)
            m_Execution.AddPlan("DELETE tbl_pclItems FROM tbl_pclItems WHERE pclID=" & CStr(lID), "", False, 0)
            m_Execution.AddPlan("DELETE tbl_pclProducts FROM tbl_pclProducts WHERE pclID=" & CStr(lID) & " AND ProductNo IN (SELECT CProductNo FROM Updatedata..tbl_tmpNewProducts)", "", False, 0)
            ' For example, Recommended arrived with ID 0; if the local Recommended list has ID 7,
            ' its rows are deleted under 7 and reinserted from source ID 0, renumbered to 7.
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclIndex", "ID=" & CStr(lSrcID), "ID", CStr(lID))
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclItems", "pclID=" & CStr(lSrcID), "pclID", CStr(lID))
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclProducts", "pclID=" & CStr(lSrcID) & " AND ProductNo IN (SELECT CProductNo FROM Updatedata..tbl_tmpNewProducts)", "pclID", CStr(lID))
        Else
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclIndex", "ID=" & CStr(lSrcID))
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclItems", "pclID=" & CStr(lSrcID))
            CopyTable(m_stDatabase, "Updatedata", "tbl_pclProducts", "pclID=" & CStr(lSrcID))
        End If
        rs = Nothing
    End Sub

    ''' <summary>
    ''' The queued UPDATE refreshes icon rows whose Key exists on both sides, writing the incoming
    ''' CompanyTitle1 and CompanyAddress1 into the local Title2 and Address2 columns and leaving the
    ''' local first pair as it is. The following copy inserts only keys missing locally, so each
    ''' incoming Key is applied once.
    ''' </summary>
    Private Sub UpdateLogo()
        m_Execution.AddPlan("UPDATE t SET t.Ico1=s.Ico1,t.Ico2=s.Ico2,t.Ico3=s.Ico3,t.Ico4=s.Ico4,t.Ico5=s.Ico5,t.Ico6=s.Ico6,t.Ico7 = s.Ico7,t.Logo=s.Logo,t.CompanyTitle2=s.CompanyTitle1,t.CompanyAddress2=s.CompanyAddress1 " & _
            "FROM Updatedata..tblIcons as s INNER JOIN tblIcons as t ON t.[Key]=s.[Key] ", "Update Vista logo", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tblIcons", "[Key] IN ( " & _
            "SELECT s.[Key] FROM Updatedata..tblIcons AS s LEFT JOIN tblIcons as t ON t.[Key]=s.[Key] WHERE t.[Key] IS NULL )")
    End Sub

    ''' <summary>
    ''' The local Special-D term is replaced by the incoming one; only incoming rows with Hide=1 are
    ''' copied, and Hide is written as 1.
    ''' </summary>
    Private Sub UpdateTerms()
        m_Execution.AddPlan("DELETE tblPayment FROM tblPayment WHERE PayMent='Special-D'", "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tblPayment", "PayMent='Special-D' AND Hide=1", "Hide", "1")
    End Sub

    ''' <summary>
    ''' The one named property row is deleted locally and then recopied from Updatedata.
    ''' </summary>
    Private Sub UpdateProperties()
        m_Execution.AddPlan("DELETE tblProperties FROM tblProperties WHERE prpName='SECRET1'", "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tblProperties", "prpName='SECRET1'")
    End Sub

    ''' <summary>
    ''' Finds the local SerNum of the fixed supplier contact, or picks a new one, then replaces that
    ''' contact's rows in four tables with the SerNum=1 rows that GrabSupplier put into Updatedata,
    ''' renumbered to this SerNum. The child rows get server-generated IDs.
    ''' </summary>
    Private Sub UpdateVistaCard()
        Dim rs As ADODB.Recordset
        Dim i As Long

        rs = m_cnn.Execute("SELECT SerNum FROM tbl_cntContacts WHERE Company='Northwind Displays Inc.' AND " & _
            "FirstName='Alex' AND LastName='Sample' AND DELETED=0")
        If rs.BOF And rs.EOF Then
            ' With no such contact it takes the next number after the highest SerNum, so 41 gives
            ' 42, and an empty table gives 1.
            rs = m_cnn.Execute("SELECT SerNum FROM tbl_cntContacts ORDER BY SerNum DESC")
            If rs.BOF And rs.EOF Then
                i = 1
            Else
                i = rs.Fields("SerNum").Value + 1
            End If
        Else
            i = rs.Fields("SerNum").Value
        End If

        m_Execution.AddPlan("DELETE tbl_cntContacts FROM tbl_cntContacts WHERE SerNum=" & CStr(i), "", False, 0)
        m_Execution.AddPlan("DELETE tbl_cntAddresses FROM tbl_cntAddresses WHERE SerNum=" & CStr(i), "", False, 0)
        m_Execution.AddPlan("DELETE tbl_cntPhones FROM tbl_cntPhones WHERE SerNum=" & CStr(i), "", False, 0)
        m_Execution.AddPlan("DELETE tbl_cntEMail FROM tbl_cntEMail WHERE SerNum=" & CStr(i), "", False, 0)
        CopyTable(m_stDatabase, "Updatedata", "tbl_cntContacts", "SerNum=1", "SerNum", CStr(i))
        CopyTable(m_stDatabase, "Updatedata", "tbl_cntAddresses", "SerNum=1", "SerNum", CStr(i), "ID", DATA_NO_CHANGE)
        CopyTable(m_stDatabase, "Updatedata", "tbl_cntPhones", "SerNum=1", "SerNum", CStr(i), "ID", DATA_NO_CHANGE)
        CopyTable(m_stDatabase, "Updatedata", "tbl_cntEMail", "SerNum=1", "SerNum", CStr(i), "ID", DATA_NO_CHANGE)
    End Sub

    ''' <summary>
    ''' Applies a staging file to the working database in one plan. fError marks a failed plan or a
    ''' raised error, and bOK marks a run that reached the end; the cleanup at ErrL drops Updatedata
    ''' and writes the log.
    ''' </summary>
    Public Sub UpdateData()
        Dim fError As Boolean = False, bOK As Boolean = False
        Dim stErr As String, stBackUpPath As String

        On Error GoTo ErrH
        m_cnn = utlConnectDatabase(ConnectLine())
        ' Unlike GrabData, a failed connection returns without cleanup or logging.
        If m_cnn Is Nothing Then Exit Sub

        m_frmProgress = New frmProgress
        m_frmProgress.Visible = True
        m_frmProgress.SetStatus("Extract temporary file...")
        System.Windows.Forms.Application.DoEvents()

        If Not utlImportDatabase(m_cnn, "Updatedata", m_stExternDataPath) Then
            GoTo ErrL
        End If

        ' The progress form is hidden while the distributor dialog is shown.
        m_frmProgress.Visible = False
        m_stDistributer = GetDistributer()
        If m_stDistributer = "" Then
            MessageBox.Show("Update data was canceled!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo ErrL
        End If
        ' CodeNo is the text before " - " in the chosen entry, so "AB1 - Spain" gives "AB1".
        m_stDistributer = Trim(Left(m_stDistributer, InStr(m_stDistributer, " - ") - 1))

        ' The backup name ends in day_month_year without zero padding, so day 5 of month 3 gives
        ' Vista-BackUp5_3_ followed by the year.
        stBackUpPath = Application.StartupPath & "\Vista-BackUp" & _
            CStr(DatePart(DateInterval.Day, Now())) & "_" & _
            CStr(DatePart(DateInterval.Month, Now())) & "_" & _
            CStr(DatePart(DateInterval.Year, Now()))

        m_frmProgress.SetStatus("Make database backup...")
        ' The backup is taken directly, outside the plan, before anything is queued.
        utlExportDatabase(m_cnn, m_stDatabase, stBackUpPath, False)
        System.Windows.Forms.Application.DoEvents()

        If Not LockDatabase() Then GoTo ErrL

        m_frmProgress.Visible = True
        m_frmProgress.SetStatus("Generating script: Drop relations...")
        ' The statements from utlDropRelations come first in the plan and those from
        ' utlCreateRelations come last, bracketing every data step.
        utlDropRelations(m_cnn, m_Execution)
        m_frmProgress.SetStatus("Update data: Vista card...")
        UpdateVistaCard()
        m_frmProgress.SetStatus("Update data: Items...")
        UpdateItems()
        m_frmProgress.SetStatus("Update data: Products...")
        ' Must stay before UpdatePriceList, whose queued statements filter on the new-products
        ' table filled here.
        UpdateProducts()
        m_frmProgress.SetStatus("Update data: Finishes...")
        UpdateFinishes()
        m_frmProgress.SetStatus("Update data: Units...")
        UpdateUnits()
        m_frmProgress.SetStatus("Update data: Price lists...")
        ' Default is only copied when no local list has that name.
        UpdatePriceList("Default")
        UpdatePriceList("Recommended")
        UpdatePriceList("Distributers")
        m_frmProgress.SetStatus("Update data: Logo...")
        UpdateLogo()
        m_frmProgress.SetStatus("Update data: Terms...")
        UpdateTerms()
        m_frmProgress.SetStatus("Update data: Properies...")
        UpdateProperties()
        m_frmProgress.SetStatus("Executing the script")
        utlCreateRelations(m_cnn, m_Execution)
        ' Points the connection at the working database, so unqualified table names in the plan
        ' resolve there.
        m_cnn.DefaultDatabase = m_stDatabase
        fError = Not m_Execution.ExecPlan(ConnectLine(), True)
        System.Windows.Forms.Application.DoEvents()

        m_frmProgress.SetStatus("Deleting temporary file...")
        bOK = True
ErrL:

        On Error Resume Next
        ' The staging database is removed on every path that reaches cleanup, whether or not the
        ' run succeeded.
        utlDropDatabase(m_cnn, "Updatedata")
        m_cnn.Close()

        If Dir(LogFile) <> "" Then Kill(LogFile)
        FileOpen(1, LogFile, OpenMode.Append, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        System.Windows.Forms.Application.DoEvents()
        m_frmProgress.Close()
        m_frmProgress = Nothing

        FileClose(1)

        ' The Primary build opens both logs in Notepad; other builds show only a result message,
        ' and none after a cancel, because neither flag is set then.
        If VerType() = "Primary" Then
            ' - NOT FOR DISTRIBUTION
            Shell("notepad " & ControlChars.Quote & LogFile & ControlChars.Quote, AppWinStyle.MaximizedFocus)
            Shell("notepad " & ControlChars.Quote & ErrorFile & ControlChars.Quote, AppWinStyle.MaximizedFocus)
        Else
            If fError Then
                MessageBox.Show("There were errors on updating your data-file recorded in " & _
                    "C:\errors.LOG", "Update Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf bOK Then
                MessageBox.Show("Update data completed successfully!", "Update data", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        Exit Sub

ErrH:
        stErr = "ERROR - " & CStr(Err.Number) & ":" & Err.Description
        MsgBox(Err.Description)
        Err.Clear()
        On Error Resume Next
        If Dir(LogFile) <> "" Then Kill(LogFile)
        FileOpen(1, LogFile, OpenMode.Append, OpenAccess.Write)
        Print(1, m_Execution.ExecLines)
        Print(1, "")
        Print(1, stErr)
        FileClose(1)
        fError = True

        Resume ErrL

        MsgBox(Err.Description)
        fError = True
        Resume ErrL
    End Sub

    ''' <summary>
    ''' Lists every distributor in Updatedata for the login dialog and returns the entry the dialog
    ''' reports on OK, or an empty result on cancel. Entries are joined as "CodeNo -
    ''' Country;SerialNo;", for example "X7 - Chile;900;Z2 - Peru;456", and UpdateData cuts the
    ''' CodeNo out of the chosen entry.
    ''' </summary>
    Private Function GetDistributer() As String
        Dim fTmp As frmDistributerLogin, rs As ADODB.Recordset, stDist As String

        fTmp = New frmDistributerLogin
        rs = m_cnn.Execute("SELECT * FROM Updatedata..tbl_cntDistributors")
        If Not (rs.BOF And rs.EOF) Then rs.MoveFirst()

        While Not rs.EOF
            stDist = stDist & rs.Fields("CodeNo").Value & " - " & rs.Fields("Country").Value & ";" & rs.Fields("SerialNo").Value & ";"
            rs.MoveNext()
        End While

        ' Drops the last separator; an empty table leaves the string empty.
        If stDist <> "" Then stDist = Left(stDist, Len(stDist) - 1)
        fTmp.SetDistData(stDist)
        If fTmp.ShowDialog() = DialogResult.OK Then GetDistributer = fTmp.GetDistributer()
    End Function
End Class
