' Stand-in for Microsoft SQL Server: one server on this machine whose databases are SQLite files
' (through Mono.Data.Sqlite). Its state lives in the folder named by STANDIN_SQLSERVER_DIR, else in
' sqlserver/ beside this assembly. The T-SQL that the program sends is rewritten for SQLite, and
' the system tables it reads are built from the SQLite schema and the stand-in's own __ss_meta table.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    ''' <summary>Rows that a statement returned, with the table and rowids when they can be updated.</summary>
    Public Class ResultSet
        Public Names As New List(Of String)
        Public Rows As New List(Of Object())
        Public RowIds As List(Of Long)
        Public Table As String
    End Class

    Public Module Server
        Public Function DataDir() As String
            Dim stDir As String = Environment.GetEnvironmentVariable("STANDIN_SQLSERVER_DIR")
            If String.IsNullOrEmpty(stDir) Then stDir = Path.Combine(Path.GetDirectoryName(GetType(Server).Assembly.Location), "sqlserver")
            Directory.CreateDirectory(stDir)
            Dim stMaster As String = Path.Combine(stDir, "master.mdf")
            If Not File.Exists(stMaster) Then
                Using cn As New SqliteConnection("Data Source=" & stMaster & ";Version=3")
                    cn.Open()
                    ' master keeps only these few columns per row; SQL Server's sysdatabases,
                    ' syslogins and sysservers carry many more, such as dbid and crdate.
                    Using cmd As New SqliteCommand("CREATE TABLE sysdatabases(name TEXT COLLATE NOCASE PRIMARY KEY, filename TEXT);" &
                            "CREATE TABLE syslogins(name TEXT COLLATE NOCASE PRIMARY KEY, password TEXT);" &
                            "CREATE TABLE sysservers(srvname TEXT COLLATE NOCASE PRIMARY KEY, datasrc TEXT);" &
                            "INSERT INTO sysdatabases VALUES ('master', @f)", cn)
                        cmd.Parameters.AddWithValue("@f", stMaster)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If
            Return stDir
        End Function

        ''' <summary>Runs one query against master with parameters @p0, @p1, ... and returns the first column of the first row.</summary>
        Friend Function Master(ByVal stSQL As String, ByVal ParamArray Values() As Object) As Object
            Using cn As New SqliteConnection("Data Source=" & Path.Combine(DataDir(), "master.mdf") & ";Version=3;Default Timeout=5")
                cn.Open()
                Using cmd As New SqliteCommand(stSQL, cn)
                    For i As Integer = 0 To Values.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
                    Next
                    Dim o As Object = cmd.ExecuteScalar()
                    Return If(o Is DBNull.Value, Nothing, o)
                End Using
            End Using
        End Function

        Friend Function FileOf(ByVal stDatabase As String) As String
            Return CStr(Master("SELECT filename FROM sysdatabases WHERE name=@p0", stDatabase))
        End Function

        ''' <summary>A server-side path: backslashes are read as slashes.</summary>
        Friend Function ServerPath(ByVal stPath As String) As String
            Return stPath.Replace("\", "/")
        End Function

        Public Function Connect(ByVal stConnection As String) As Session
            Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each stPart As String In stConnection.Split(";"c)
                Dim i As Integer = stPart.IndexOf("="c)
                If i > 0 AndAlso Not opts.ContainsKey(stPart.Substring(0, i).Trim()) Then opts(stPart.Substring(0, i).Trim()) = stPart.Substring(i + 1).Trim()
            Next
            Dim stServer As String = If(opts.ContainsKey("Data Source"), opts("Data Source"), "")
            ' Only this machine's names, (local), localhost and . are accepted as Data Source, so
            ' any other host or a named instance fails even where SQL Server would connect.
            If Array.IndexOf({Environment.MachineName.ToLowerInvariant(), "(local)", "localhost", "."}, stServer.ToLowerInvariant()) < 0 Then
                Throw New Exception("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.")
            End If
            If Not (opts.ContainsKey("Integrated Security") AndAlso opts("Integrated Security").ToUpperInvariant() = "SSPI") Then
                Dim stUser As String = If(opts.ContainsKey("User ID"), opts("User ID"), "")
                Dim stPassword As String = If(opts.ContainsKey("Password"), opts("Password"), "")
                ' The sa login passes only with an empty password, and SSPI above skips every
                ' check; SQL Server checks sa's stored password and authenticates the Windows
                ' user.
                Dim stKnown As Object = If(stUser.ToLowerInvariant() = "sa", "", Master("SELECT password FROM syslogins WHERE name=@p0", stUser))
                If stKnown Is Nothing OrElse CStr(stKnown) <> stPassword Then Throw New Exception("Login failed for user '" & stUser & "'.")
            End If
            Dim stDatabase As String = If(opts.ContainsKey("Initial Catalog") AndAlso opts("Initial Catalog") <> "", opts("Initial Catalog"), "master")
            Dim s As New Session
            s.Use(stDatabase)
            Return s
        End Function
    End Module

    ''' <summary>One connection to the server: its current database is SQLite's main, others are attached by name.</summary>
    Public Class Session
        Private Const NAME_RX As String = "(?:\[[^\]]*\]|[\w@#$]+)"
        Private Const QN_RX As String = NAME_RX & "(?:\s*\.{1,2}\s*" & NAME_RX & ")*"
        Private Shared ReadOnly CatalogRx As New Regex("\b(sysobjects|syscolumns|systypes|sysindexes|sysindexkeys|sysforeignkeys|syscomments|temp\.is_\w+)\b", RegexOptions.IgnoreCase)
        Private m_cn As SqliteConnection
        Private m_stDatabase As String
        Private m_fTrans As Boolean
        Private m_stIdentityInsert As String = ""
        Private m_lits As New List(Of String)

        Public ReadOnly Property Database As String
            Get
                Return m_stDatabase
            End Get
        End Property

        Public Sub Use(ByVal stDatabase As String)
            stDatabase = Unquote(stDatabase)
            If m_cn IsNot Nothing AndAlso String.Equals(stDatabase, m_stDatabase, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            If m_fTrans Then Throw New Exception("USE is not allowed inside a transaction by this stand-in.")
            Dim stFile As String = FileOf(stDatabase)
            If stFile Is Nothing OrElse Not File.Exists(stFile) Then Throw New Exception("Cannot open database """ & stDatabase & """ requested by the login. The login failed.")
            Close()
            m_cn = New SqliteConnection("Data Source=" & stFile & ";Version=3;Default Timeout=5")
            m_cn.Open()
            m_stDatabase = CStr(Master("SELECT name FROM sysdatabases WHERE name=@p0", stDatabase))
            Run("PRAGMA legacy_alter_table=ON")
        End Sub

        Public Sub Close()
            If m_cn IsNot Nothing Then m_cn.Dispose()
            m_cn = Nothing
            m_fTrans = False
        End Sub

        Public Sub BeginTrans()
            ' SQLite attaches no database inside a transaction, so every database is attached first.
            Dim names As New List(Of String)
            Using cn As New SqliteConnection("Data Source=" & Path.Combine(DataDir(), "master.mdf") & ";Version=3")
                cn.Open()
                Using cmd As New SqliteCommand("SELECT name FROM sysdatabases", cn), rd As SqliteDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        names.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            For Each stName As String In names
                If Not String.Equals(stName, m_stDatabase, StringComparison.OrdinalIgnoreCase) Then SchemaOf(stName)
            Next
            Run("BEGIN")
            m_fTrans = True
        End Sub

        Public Sub EndTrans(ByVal fCommit As Boolean)
            m_fTrans = False
            Run(If(fCommit, "COMMIT", "ROLLBACK"))
        End Sub

        ' ---------------------------------------------------------------- plumbing
        Private Function Run(ByVal stSQL As String, ByVal ParamArray Values() As Object) As ResultSet
            Dim rs As New ResultSet
            Using cmd As New SqliteCommand(stSQL, m_cn)
                For i As Integer = 0 To Values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
                Next
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 AndAlso rs.Names.Count = 0 Then
                            For i As Integer = 0 To rd.FieldCount - 1
                                rs.Names.Add(rd.GetName(i))
                            Next
                        End If
                        While rd.Read()
                            Dim row(rd.FieldCount - 1) As Object
                            For i As Integer = 0 To rd.FieldCount - 1
                                row(i) = ValueOf(rd, i)
                            Next
                            rs.Rows.Add(row)
                        End While
                    Loop While rd.NextResult()
                End Using
            End Using
            Return rs
        End Function

        Private Shared Function ValueOf(ByVal rd As SqliteDataReader, ByVal i As Integer) As Object
            If rd.IsDBNull(i) Then Return DBNull.Value
            Dim stType As String = rd.GetDataTypeName(i).ToLowerInvariant()
            Dim v As Object
            Try
                v = rd.GetValue(i)
            Catch
                v = rd.GetString(i)
            End Try
            If stType = "bit" AndAlso Not TypeOf v Is Boolean Then Return Convert.ToInt64(v) <> 0
            If TypeOf v Is Long AndAlso stType <> "bigint" AndAlso CLng(v) <= Integer.MaxValue AndAlso CLng(v) >= Integer.MinValue Then Return CInt(v)
            Return v
        End Function

        Private Function Scalar(ByVal stSQL As String, ByVal ParamArray Values() As Object) As Object
            Dim rs As ResultSet = Run(stSQL, Values)
            If rs.Rows.Count = 0 OrElse rs.Rows(0)(0) Is DBNull.Value Then Return Nothing
            Return rs.Rows(0)(0)
        End Function

        Private Shared Function Unquote(ByVal stName As String) As String
            stName = stName.Trim()
            If stName.StartsWith("[") AndAlso stName.EndsWith("]") Then Return stName.Substring(1, stName.Length - 2).Replace("]]", "]")
            Return stName
        End Function

        Private Shared Function Q(ByVal stName As String) As String
            Return """" & stName.Replace("""", """""") & """"
        End Function

        ''' <summary>The SQLite schema of a database: main for the current one, else it is attached under its name.</summary>
        Private Function SchemaOf(ByVal stDatabase As String) As String
            stDatabase = Unquote(stDatabase)
            If String.Equals(stDatabase, m_stDatabase, StringComparison.OrdinalIgnoreCase) Then Return "main"
            If Scalar("SELECT 1 FROM pragma_database_list WHERE name=@p0 COLLATE NOCASE", stDatabase) Is Nothing Then
                Dim stFile As String = FileOf(stDatabase)
                If stFile Is Nothing Then Throw New Exception("Database '" & stDatabase & "' does not exist. Make sure that the name is entered correctly.")
                Run("ATTACH DATABASE @p0 AS " & Q(stDatabase), stFile)
            End If
            Return Q(stDatabase)
        End Function

        ''' <summary>Splits db..table, [db].[dbo].[table] or table into the SQLite schema and the bare table name.</summary>
        Private Function Resolve(ByVal stName As String, ByRef stSchema As String) As String
            Dim parts As MatchCollection = Regex.Matches(stName, NAME_RX)
            stSchema = If(parts.Count > 1 AndAlso stName.Contains(".."), SchemaOf(parts(0).Value), If(parts.Count > 2, SchemaOf(parts(0).Value), "main"))
            Return Unquote(parts(parts.Count - 1).Value)
        End Function

        Private Function Meta(ByVal stSchema As String) As String
            Run("CREATE TABLE IF NOT EXISTS " & stSchema & ".__ss_meta(kind TEXT, tbl TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, a TEXT, b TEXT, c TEXT, d INTEGER, txt TEXT)")
            Return stSchema & ".__ss_meta"
        End Function

        ' ---------------------------------------------------------------- literals
        ''' <summary>Replaces string literals and -- comments by markers, so that rewriting never touches them.</summary>
        Private Function Protect(ByVal stSQL As String) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < stSQL.Length
                If stSQL(i) = "'"c Then
                    Dim v As New StringBuilder
                    Dim j As Integer = i + 1
                    While j < stSQL.Length AndAlso Not (stSQL(j) = "'"c AndAlso (j + 1 >= stSQL.Length OrElse stSQL(j + 1) <> "'"c))
                        v.Append(stSQL(j))
                        j += If(stSQL(j) = "'"c, 2, 1)
                    End While
                    sb.Append(ChrW(1) & m_lits.Count & ChrW(2))
                    m_lits.Add(v.ToString())
                    i = j + 1
                ElseIf stSQL(i) = "-"c AndAlso i + 1 < stSQL.Length AndAlso stSQL(i + 1) = "-"c Then
                    Dim j As Integer = stSQL.IndexOf(vbLf, i)
                    If j < 0 Then j = stSQL.Length
                    sb.Append(ChrW(3) & m_lits.Count & ChrW(2))
                    m_lits.Add(stSQL.Substring(i, j - i))
                    i = j
                Else
                    sb.Append(stSQL(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Function Restore(ByVal stText As String) As String
            Return Regex.Replace(stText, "([\x01\x03])(\d+)\x02", Function(m) If(m.Groups(1).Value = ChrW(1), "'" & m_lits(CInt(m.Groups(2).Value)).Replace("'", "''") & "'", m_lits(CInt(m.Groups(2).Value))))
        End Function

        Private Function Lit(ByVal stMarker As String) As String
            Dim m As Match = Regex.Match(stMarker, "\x01(\d+)\x02")
            If Not m.Success Then Return Unquote(stMarker)
            Return m_lits(CInt(m.Groups(1).Value))
        End Function

        ' ---------------------------------------------------------------- statements
        Public Function Execute(ByVal stSQL As String, Optional ByVal fKeyed As Boolean = False) As ResultSet
            Dim t As String = Protect(stSQL)
            ' A plan batch: DECLARE @ERROR_DESC, the command, and an IF @@ERROR tail that logs on the server.
            t = Regex.Replace(t, "^\s*DECLARE\s+@ERROR_DESC\s+char\s*\(\s*200\s*\)", "", RegexOptions.IgnoreCase)
            ' The IF @@ERROR tail is dropped, so a failing statement raises an exception to the
            ' caller instead of running the batch's own error branch as SQL Server would.
            t = Regex.Replace(t, "\bIF\s+@@ERROR\s*<>\s*0\s+BEGIN\b.*$", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            t = Regex.Replace(t, "^(\s*\x03\d+\x02)+", "").Trim().TrimEnd(";"c).Trim()
            Return Statement(t, fKeyed)
        End Function

        Private Function Statement(ByVal t As String, ByVal fKeyed As Boolean) As ResultSet
            Dim m As Match
            Dim opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            ' xp_cmdshell gives an empty result without running anything, where SQL Server runs
            ' the command in a shell and returns its output lines.
            If t = "" OrElse Regex.IsMatch(t, "^(EXEC(UTE)?\s+)?(master\s*\.\.\s*)?xp_cmdshell\b", opt) Then Return New ResultSet
            m = Regex.Match(t, "^EXEC(UTE)?\s*\(\s*(\x01\d+\x02)\s*\)$", opt)
            If m.Success Then Return Execute(Lit(m.Groups(2).Value))
            m = Regex.Match(t, "^(?:EXEC(?:UTE)?\s+)?(?:master\s*\.\.\s*)?(sp_\w+)\s*(.*)$", opt)
            If m.Success Then Return Procedure(m.Groups(1).Value.ToLowerInvariant(), m.Groups(2).Value)
            m = Regex.Match(t, "^USE\s+(" & NAME_RX & ")$", opt)
            If m.Success Then
                Use(m.Groups(1).Value)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^IF\s+EXISTS\s*\(", opt)
            If m.Success Then
                Dim iEnd As Integer = Closing(t, m.Length - 1)
                If Statement(t.Substring(m.Length, iEnd - m.Length), False).Rows.Count > 0 Then Return Statement(t.Substring(iEnd + 1).Trim(), fKeyed)
                Return New ResultSet
            End If
            If Regex.IsMatch(t, "^(CREATE|DROP)\s+DATABASE\b|^(BACKUP|RESTORE)\b", opt) Then Return Files(t)
            m = Regex.Match(t, "^SET\s+IDENTITY_INSERT\s+(" & QN_RX & ")\s+(ON|OFF)$", opt)
            If m.Success Then
                Dim stSchema As String = Nothing
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                If Identity(stSchema, stTable) Is Nothing Then Throw New Exception("Table '" & stTable & "' does not have the identity property. Cannot perform SET operation.")
                m_stIdentityInsert = If(m.Groups(2).Value.ToUpperInvariant() = "ON", (stSchema & "." & stTable).ToLowerInvariant(), "")
                Return New ResultSet
            End If
            If Regex.IsMatch(t, "^(CREATE|DROP|ALTER)\s", opt) Then Return Schema(t)
            m = Regex.Match(t, "^DELETE\s+(?!FROM\b)(" & NAME_RX & ")\s+FROM\s+(" & QN_RX & ")(?:\s+(?:AS\s+)?(?!WHERE\b)(" & NAME_RX & "))?(\s+WHERE\b.*)?$", opt)
            If m.Success Then t = "DELETE FROM " & m.Groups(2).Value & If(m.Groups(3).Success, " AS " & m.Groups(3).Value, "") & m.Groups(4).Value
            t = Regex.Replace(t, "^DELETE\s+(?!FROM\b)", "DELETE FROM ", opt)
            If Regex.IsMatch(t, "^UPDATE\s", opt) Then t = UpdateFrom(t)
            m = Regex.Match(t, "^INSERT\s+INTO\s+(" & QN_RX & ")\s*\(([^)]*)\)", opt)
            If m.Success Then
                Dim stSchema As String = Nothing
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                Dim stIdentity As String = Identity(stSchema, stTable)
                If stIdentity IsNot Nothing AndAlso m_stIdentityInsert <> (stSchema & "." & stTable).ToLowerInvariant() AndAlso
                        Array.Exists(m.Groups(2).Value.Split(","c), Function(c) String.Equals(Unquote(c), stIdentity, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New Exception("Cannot insert explicit value for identity column in table '" & stTable & "' when IDENTITY_INSERT is set to OFF.")
                End If
            End If
            Dim stRun As String = Rewrite(t)
            Dim rs As ResultSet
            m = Regex.Match(stRun, "^SELECT\s+\*\s+FROM\s+(" & QN_RX & ")", opt)
            If fKeyed AndAlso m.Success Then
                ' An updatable recordset: rowids are read too, so Update can write changed fields back.
                rs = Run(Regex.Replace(stRun, "^SELECT\s+", "SELECT rowid AS __rowid, ", opt))
                rs.RowIds = New List(Of Long)
                For Each row As Object() In rs.Rows
                    rs.RowIds.Add(Convert.ToInt64(row(0)))
                Next
                rs.Names.RemoveAt(0)
                For i As Integer = 0 To rs.Rows.Count - 1
                    Dim row(rs.Names.Count - 1) As Object
                    Array.Copy(rs.Rows(i), 1, row, 0, row.Length)
                    rs.Rows(i) = row
                Next
                rs.Table = m.Groups(1).Value
            Else
                rs = Run(stRun)
            End If
            Return rs
        End Function

        ''' <summary>Writes changed fields of one row back to its table.</summary>
        Public Sub UpdateRow(ByVal stTable As String, ByVal lRowId As Long, ByVal names As List(Of String), ByVal values As List(Of Object))
            Dim sets As New List(Of String)
            For i As Integer = 0 To names.Count - 1
                sets.Add(Q(names(i)) & "=@p" & (i + 1))
            Next
            values.Insert(0, lRowId)
            Run("UPDATE " & stTable & " SET " & String.Join(",", sets) & " WHERE rowid=@p0", values.ToArray())
        End Sub

        Private Shared Function Closing(ByVal t As String, ByVal iOpen As Integer) As Integer
            Dim iDepth As Integer = 0
            For i As Integer = iOpen To t.Length - 1
                If t(i) = "("c Then iDepth += 1
                If t(i) = ")"c Then
                    iDepth -= 1
                    If iDepth = 0 Then Return i
                End If
            Next
            Throw New Exception("Incorrect syntax: missing ')'.")
        End Function

        Private Shared Function SplitTop(ByVal t As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim iDepth As Integer = 0, iStart As Integer = 0
            For i As Integer = 0 To t.Length - 1
                If t(i) = "("c Then iDepth += 1
                If t(i) = ")"c Then iDepth -= 1
                If t(i) = ","c AndAlso iDepth = 0 Then
                    parts.Add(t.Substring(iStart, i - iStart).Trim())
                    iStart = i + 1
                End If
            Next
            parts.Add(t.Substring(iStart).Trim())
            Return parts
        End Function

        ''' <summary>T-SQL names, functions and system views rewritten for SQLite; the catalog is rebuilt when one is read.</summary>
        Private Function Rewrite(ByVal t As String) As String
            Dim opt As RegexOptions = RegexOptions.IgnoreCase
            t = Regex.Replace(t, "\s+COLLATE\s+database_default\b", "", opt)
            t = Regex.Replace(t, "\b(\w+)\s*\.\.\.\s*(" & NAME_RX & ")", Function(m) Linked(m.Groups(1).Value, Unquote(m.Groups(2).Value)))
            t = Regex.Replace(t, "(" & NAME_RX & ")\s*\.\.\s*(" & NAME_RX & ")", Function(m) SchemaOf(m.Groups(1).Value) & "." & m.Groups(2).Value)
            t = Regex.Replace(t, "\bINFORMATION_SCHEMA\s*\.\s*\[?(\w+)\]?", Function(m) "temp.is_" & m.Groups(1).Value.ToLowerInvariant(), opt)
            t = Functions(t)
            If CatalogRx.IsMatch(t) Then Catalog()
            Return Restore(t)
        End Function

        Private Function Functions(ByVal t As String) As String
            Dim rx As New Regex("\b(convert|isnull|object_id|ident_seed|ident_incr|columnproperty|indexproperty)\s*\(", RegexOptions.IgnoreCase)
            Dim m As Match = rx.Match(t)
            While m.Success
                Dim iEnd As Integer = Closing(t, m.Index + m.Length - 1)
                Dim a As List(Of String) = SplitTop(t.Substring(m.Index + m.Length, iEnd - m.Index - m.Length))
                For i As Integer = 0 To a.Count - 1
                    a(i) = Functions(a(i))
                Next
                Dim stNew As String
                Select Case m.Groups(1).Value.ToLowerInvariant()
                    Case "convert"
                        Dim mLen As Match = Regex.Match(a(0), "char\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
                        If a(0).ToLowerInvariant() = "bit" Then
                            stNew = "((" & a(1) & ")<>0)"
                        ElseIf mLen.Success Then
                            ' A third, style argument is ignored, so CONVERT(varchar(10), d, 120)
                            ' does not format a date as SQL Server's styles do; char(n) only cuts
                            ' the text to its first n characters.
                            stNew = "substr(CAST((" & a(1) & ") AS TEXT),1," & mLen.Groups(1).Value & ")"
                        Else
                            stNew = "CAST((" & a(1) & ") AS " & a(0) & ")"
                        End If
                    Case "isnull" : stNew = "ifnull(" & a(0) & "," & a(1) & ")"
                    ' The argument must equal a bare object name of the current database:
                    ' OBJECT_ID('dbo.T') or a three-part name gives NULL here, though SQL Server
                    ' resolves it.
                    Case "object_id" : stNew = "(SELECT o__.id FROM temp.sysobjects o__ WHERE o__.name=(" & a(0) & "))"
                    Case "ident_seed" : stNew = "(SELECT c__.__seed FROM temp.syscolumns c__ WHERE c__.__tbl=(" & a(0) & ") AND c__.__seed IS NOT NULL)"
                    Case "ident_incr" : stNew = "(SELECT c__.__incr FROM temp.syscolumns c__ WHERE c__.__tbl=(" & a(0) & ") AND c__.__incr IS NOT NULL)"
                    ' The property name is ignored and the identity flag is always returned, where
                    ' SQL Server answers for the property asked, such as AllowsNull or Precision.
                    Case "columnproperty" : stNew = "(SELECT (p__.status & 128)/128 FROM temp.syscolumns p__ WHERE p__.id=(" & a(0) & ") AND p__.name=(" & a(1) & "))"
                    ' Here too the property is ignored and the index's unique flag comes back; SQL
                    ' Server returns the property named, such as IsClustered.
                    Case Else : stNew = "(SELECT i__.__unique FROM temp.sysindexes i__ WHERE i__.id=(" & a(0) & ") AND i__.name=(" & a(1) & "))"
                End Select
                t = t.Substring(0, m.Index) & stNew & t.Substring(iEnd + 1)
                m = rx.Match(t, m.Index + stNew.Length)
            End While
            Return t
        End Function

        ''' <summary>UPDATE a SET a.c=... FROM x AS a {LEFT|INNER} JOIN y AS b ON ... [WHERE ...] in SQLite's forms.</summary>
        Private Function UpdateFrom(ByVal t As String) As String
            Dim opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim m As Match = Regex.Match(t, "^UPDATE\s+(" & NAME_RX & ")\s+SET\s+(.*?)\s+FROM\s+(" & QN_RX & ")\s+(?:AS\s+)?(" & NAME_RX & ")\s+(LEFT|INNER)\s+(?:OUTER\s+)?JOIN\s+(" & QN_RX & ")\s+(?:AS\s+)?(" & NAME_RX & ")\s+ON\s+(.*?)(?:\bWHERE\b(.*))?$", opt)
            If Not m.Success Then
                m = Regex.Match(t, "^UPDATE\s+(" & QN_RX & ")\s+SET\s+(.*?)(\s+WHERE\b.*)?$", opt)
                If Not m.Success Then Return t
                Return "UPDATE " & m.Groups(1).Value & " SET " & String.Join(",", SplitTop(m.Groups(2).Value).ConvertAll(Function(s) Regex.Replace(s, "^" & NAME_RX & "\s*\.\s*", ""))) & m.Groups(3).Value
            End If
            Dim stAlias As String = Unquote(m.Groups(1).Value)
            Dim fFirst As Boolean = String.Equals(stAlias, Unquote(m.Groups(4).Value), StringComparison.OrdinalIgnoreCase)
            Dim stTarget As String = m.Groups(If(fFirst, 3, 6)).Value & " AS " & m.Groups(If(fFirst, 4, 7)).Value
            Dim stOther As String = m.Groups(If(fFirst, 6, 3)).Value & " AS " & m.Groups(If(fFirst, 7, 4)).Value
            Dim stOn As String = m.Groups(8).Value
            Dim stWhere As String = If(m.Groups(9).Success, m.Groups(9).Value.Trim(), "")
            Dim sets As List(Of String) = SplitTop(m.Groups(2).Value)
            Dim fLeft As Boolean = m.Groups(5).Value.ToUpperInvariant() = "LEFT"
            For i As Integer = 0 To sets.Count - 1
                Dim mSet As Match = Regex.Match(sets(i), "^(?:" & NAME_RX & "\s*\.\s*)?(" & NAME_RX & ")\s*=\s*(.*)$", opt)
                sets(i) = mSet.Groups(1).Value & "=" & If(fLeft, "(SELECT " & mSet.Groups(2).Value & " FROM " & stOther & " WHERE " & stOn & ")", mSet.Groups(2).Value)
            Next
            If fLeft Then Return "UPDATE " & stTarget & " SET " & String.Join(",", sets) & If(stWhere <> "", " WHERE " & stWhere, "")
            Return "UPDATE " & stTarget & " SET " & String.Join(",", sets) & " FROM " & stOther & " WHERE (" & stOn & ")" & If(stWhere <> "", " AND (" & stWhere & ")", "")
        End Function

        ' ---------------------------------------------------------------- server level
        Private Function Procedure(ByVal stName As String, ByVal stArgs As String) As ResultSet
            Dim args As New Dictionary(Of String, String)
            Dim i As Integer = 0
            For Each stArg As String In SplitTop(stArgs)
                If stArg = "" Then Continue For
                Dim m As Match = Regex.Match(stArg, "^@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline)
                Dim v As String = If(m.Success, m.Groups(2).Value, stArg).Trim()
                v = If(v.ToUpperInvariant() = "NULL", Nothing, Lit(v))
                args(If(m.Success, m.Groups(1).Value.ToLowerInvariant(), CStr(i))) = v
                i += 1
            Next
            Dim Arg As Func(Of String, Integer, String) = Function(k, n) If(args.ContainsKey(k), args(k), If(args.ContainsKey(CStr(n)), args(CStr(n)), Nothing))
            Select Case stName
                Case "sp_helpfile"
                    Dim rs As New ResultSet
                    rs.Names.AddRange({"name", "fileid", "FileName", "usage"})
                    ' One row of four columns for the data file only; SQL Server also lists the
                    ' log file and adds filegroup, size, maxsize and growth columns.
                    rs.Rows.Add({m_stDatabase, 1, FileOf(m_stDatabase).Replace("/", "\"), "data only"})
                    Return rs
                Case "sp_addlogin"
                    If Master("SELECT 1 FROM syslogins WHERE name=@p0", Arg("loginame", 0)) IsNot Nothing Then Throw New Exception("The login '" & Arg("loginame", 0) & "' already exists.")
                    ' The password is stored as given and compared exactly in Connect; SQL
                    ' Server's @defdb, the login's default database, is not read.
                    Master("INSERT INTO syslogins VALUES (@p0, @p1)", Arg("loginame", 0), If(Arg("passwd", 1), ""))
                Case "sp_addsrvrolemember", "sp_grantdbaccess", "sp_addrolemember", "sp_addlinkedsrvlogin", "sp_droplinkedsrvlogin"
                    ' Roles and linked-server logins are accepted: every login of the stand-in may do everything.
                Case "sp_addlinkedserver"
                    If Master("SELECT 1 FROM sysservers WHERE srvname=@p0", Arg("server", 0)) IsNot Nothing Then Throw New Exception("Server '" & Arg("server", 0) & "' already exists.")
                    ' Only the data source is kept, and Linked always opens it as an Access file,
                    ' whatever product or provider SQL Server would load.
                    Master("INSERT INTO sysservers VALUES (@p0, @p1)", Arg("server", 0), Arg("datasrc", 3))
                Case "sp_dropserver"
                    If Master("SELECT 1 FROM sysservers WHERE srvname=@p0", Arg("server", 0)) Is Nothing Then Throw New Exception("The server '" & Arg("server", 0) & "' does not exist.")
                    Master("DELETE FROM sysservers WHERE srvname=@p0", Arg("server", 0))
                Case "sp_rename"
                    Dim stSchema As String = Nothing
                    ' The object is always taken to be a table, while SQL Server also renames
                    ' columns, indexes and other objects when @objtype names them.
                    Dim stOld As String = Resolve(Arg("objname", 0), stSchema), stNew As String = Unquote(Arg("newname", 1))
                    Run("DROP TRIGGER IF EXISTS " & stSchema & "." & Q("__ss_ins_" & stOld) & "; DROP TRIGGER IF EXISTS " & stSchema & "." & Q("__ss_upd_" & stOld))
                    Run("ALTER TABLE " & stSchema & "." & Q(stOld) & " RENAME TO " & Q(stNew))
                    Run("UPDATE " & Meta(stSchema) & " SET tbl=@p1 WHERE tbl=@p0 AND kind<>'P'", stOld, stNew)
                    Run("UPDATE " & Meta(stSchema) & " SET a=@p1 WHERE a=@p0 AND kind='F'", stOld, stNew)
                    HiddenTriggers(stSchema, stNew)
                Case Else
                    Throw New Exception("Could not find stored procedure '" & stName & "'.")
            End Select
            Return New ResultSet
        End Function

        Private Function Files(ByVal t As String) As ResultSet
            Dim opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            ' Only the bare form and one ON (NAME, FILENAME) LOG ON (NAME, FILENAME) pair are
            ' accepted; SIZE, MAXSIZE, FILEGROWTH or further files give a syntax error, which SQL
            ' Server accepts.
            Dim m As Match = Regex.Match(t, "^CREATE\s+DATABASE\s+(" & NAME_RX & ")(?:\s+ON\s*\(\s*NAME\s*=\s*(" & NAME_RX & ")\s*,\s*FILENAME\s*=\s*(\x01\d+\x02)\s*\)\s*LOG\s+ON\s*\(\s*NAME\s*=\s*(" & NAME_RX & ")\s*,\s*FILENAME\s*=\s*(\x01\d+\x02)\s*\))?$", opt)
            If m.Success Then
                Dim stName As String = Unquote(m.Groups(1).Value)
                If FileOf(stName) IsNot Nothing Then Throw New Exception("Database '" & stName & "' already exists.")
                Dim stData As String = If(m.Groups(3).Success, Lit(m.Groups(3).Value), Path.Combine(DataDir(), stName & ".mdf"))
                Dim stLog As String = If(m.Groups(5).Success, Lit(m.Groups(5).Value), Path.Combine(DataDir(), stName & ".ldf"))
                NewFile(stData, stLog, {If(m.Groups(2).Success, Unquote(m.Groups(2).Value), stName & "_dat"), stData, "D"}, {If(m.Groups(4).Success, Unquote(m.Groups(4).Value), stName & "_log"), stLog, "L"})
                Master("INSERT INTO sysdatabases VALUES (@p0, @p1)", stName, ServerPath(stData))
                Return New ResultSet
            End If
            m = Regex.Match(t, "^DROP\s+DATABASE\s+(" & NAME_RX & ")$", opt)
            If m.Success Then
                Dim stName As String = Unquote(m.Groups(1).Value)
                Dim stFile As String = FileOf(stName)
                If stFile Is Nothing Then Throw New Exception("Cannot drop the database '" & stName & "', because it does not exist or you do not have permission.")
                If String.Equals(stName, m_stDatabase, StringComparison.OrdinalIgnoreCase) OrElse stName.ToLowerInvariant() = "master" Then Throw New Exception("Cannot drop the database '" & stName & "' because it is currently in use.")
                If Scalar("SELECT 1 FROM pragma_database_list WHERE name=@p0 COLLATE NOCASE", stName) IsNot Nothing Then Run("DETACH DATABASE " & Q(stName))
                For Each stLogical As String In {stFile, stFile & "-journal", Path.ChangeExtension(stFile, ".ldf")}
                    If File.Exists(stLogical) Then File.Delete(stLogical)
                Next
                Master("DELETE FROM sysdatabases WHERE name=@p0", stName)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^BACKUP\s+DATABASE\s+(" & NAME_RX & ")\s+TO\s+DISK\s*=\s*(\x01\d+\x02)$", opt)
            If m.Success Then
                Dim stFile As String = FileOf(Unquote(m.Groups(1).Value))
                If stFile Is Nothing Then Throw New Exception("Could not locate entry in sysdatabases for database '" & Unquote(m.Groups(1).Value) & "'.")
                Dim stTo As String = ServerPath(Lit(m.Groups(2).Value))
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(stTo)))
                ' The backup is a plain copy of the SQLite data file and no WITH option is
                ' accepted, where SQL Server writes its own media format and takes options such as
                ' INIT.
                File.Copy(stFile, stTo, True)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^RESTORE\s+(?:FILELISTONLY|DATABASE\s+(" & NAME_RX & "))\s*FROM\s+DISK\s*=\s*(\x01\d+\x02)(?:\s+WITH\s+(.*))?$", opt)
            If m.Success Then
                Dim stFrom As String = ServerPath(Lit(m.Groups(2).Value))
                If Not File.Exists(stFrom) Then Throw New Exception("Cannot open backup device '" & Lit(m.Groups(2).Value) & "'. Operating system error 2(The system cannot find the file specified.).")
                Dim rs As New ResultSet
                ' Three columns only; SQL Server's FILELISTONLY result also has FileGroupName,
                ' Size, MaxSize and more.
                rs.Names.AddRange({"LogicalName", "PhysicalName", "Type"})
                Using cn As New SqliteConnection("Data Source=" & stFrom & ";Version=3;Read Only=True")
                    cn.Open()
                    Try
                        Using cmd As New SqliteCommand("SELECT name, a, b FROM __ss_meta WHERE kind='FILE' ORDER BY b", cn), rd As SqliteDataReader = cmd.ExecuteReader()
                            While rd.Read()
                                rs.Rows.Add({rd.GetString(0), rd.GetString(1), rd.GetString(2)})
                            End While
                        End Using
                    Catch ex As SqliteException
                        Throw New Exception("The media family on device '" & Lit(m.Groups(2).Value) & "' is incorrectly formed. SQL Server cannot process this media family.")
                    End Try
                End Using
                If Not m.Groups(1).Success Then Return rs
                ' RESTORE DATABASE: each MOVE names where a logical file goes; the data file is the copy.
                Dim stName As String = Unquote(m.Groups(1).Value)
                Dim moves As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' Of the WITH options only MOVE is read, and the database is always usable
                ' afterwards; SQL Server also honours options such as REPLACE and NORECOVERY, the
                ' latter leaving it restoring.
                For Each mv As Match In Regex.Matches(m.Groups(3).Value, "MOVE\s*(\x01\d+\x02)\s*TO\s*(\x01\d+\x02)", opt)
                    moves(Lit(mv.Groups(1).Value)) = Lit(mv.Groups(2).Value)
                Next
                Dim stData As String = Nothing, stLog As String = Nothing
                For Each row As Object() In rs.Rows
                    Dim stTo As String = If(moves.ContainsKey(CStr(row(0))), moves(CStr(row(0))), CStr(row(1)))
                    If CStr(row(2)) = "D" Then stData = stTo Else stLog = stTo
                Next
                If FileOf(stName) IsNot Nothing Then Files("DROP DATABASE [" & stName.Replace("]", "]]") & "]")
                For Each stPath As String In {stData, stLog}
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ServerPath(stPath))))
                Next
                File.Copy(stFrom, ServerPath(stData), True)
                File.WriteAllText(ServerPath(stLog), "")
                Using cn As New SqliteConnection("Data Source=" & ServerPath(stData) & ";Version=3")
                    cn.Open()
                    Using cmd As New SqliteCommand("UPDATE __ss_meta SET a=CASE b WHEN 'D' THEN @p0 ELSE @p1 END WHERE kind='FILE'", cn)
                        cmd.Parameters.AddWithValue("@p0", stData.Replace("/", "\"))
                        cmd.Parameters.AddWithValue("@p1", stLog.Replace("/", "\"))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Master("INSERT INTO sysdatabases VALUES (@p0, @p1)", stName, ServerPath(stData))
                Return New ResultSet
            End If
            Throw New Exception("Incorrect syntax near '" & Restore(t) & "'.")
        End Function

        Private Shared Sub NewFile(ByVal stData As String, ByVal stLog As String, ByVal ParamArray files()() As String)
            For Each stPath As String In {stData, stLog}
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ServerPath(stPath))))
            Next
            File.WriteAllText(ServerPath(stLog), "")
            Using cn As New SqliteConnection("Data Source=" & ServerPath(stData) & ";Version=3")
                cn.Open()
                Using cmd As New SqliteCommand("CREATE TABLE __ss_meta(kind TEXT, tbl TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, a TEXT, b TEXT, c TEXT, d INTEGER, txt TEXT)", cn)
                    cmd.ExecuteNonQuery()
                End Using
                For Each f As String() In files
                    Using cmd As New SqliteCommand("INSERT INTO __ss_meta(kind, name, a, b) VALUES ('FILE', @p0, @p1, @p2)", cn)
                        cmd.Parameters.AddWithValue("@p0", f(0))
                        cmd.Parameters.AddWithValue("@p1", f(1).Replace("/", "\"))
                        cmd.Parameters.AddWithValue("@p2", f(2))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        ' ---------------------------------------------------------------- schema
        Private Function Identity(ByVal stSchema As String, ByVal stTable As String) As String
            Return CStr(Scalar("SELECT name FROM " & Meta(stSchema) & " WHERE kind='ID' AND tbl=@p0", stTable))
        End Function

        ''' <summary>The stand-in's own triggers: identity values for rows inserted without them, and bit columns kept to 0 and 1.</summary>
        Private Sub HiddenTriggers(ByVal stSchema As String, ByVal stTable As String)
            Dim stIns As String = Q("__ss_ins_" & stTable), stUpd As String = Q("__ss_upd_" & stTable)
            Run("DROP TRIGGER IF EXISTS " & stSchema & "." & stIns)
            Run("DROP TRIGGER IF EXISTS " & stSchema & "." & stUpd)
            Dim bits As New List(Of String)
            For Each row As Object() In Run("SELECT name FROM pragma_table_info(@p0, @p1) WHERE lower(type)='bit'", stTable, stSchema.Trim(""""c)).Rows
                bits.Add(Q(CStr(row(0))) & "=(" & Q(CStr(row(0))) & "<>0)")
            Next
            Dim sets As New List(Of String)(bits)
            Dim id As ResultSet = Run("SELECT name, a, b FROM " & Meta(stSchema) & " WHERE kind='ID' AND tbl=@p0", stTable)
            If id.Rows.Count > 0 Then
                Dim c As String = Q(CStr(id.Rows(0)(0)))
                ' The next identity is max + increment over the rows still present, the seed only
                ' when the table is empty: with rows 1 to 5, deleting 5 makes the next insert 5
                ' again, where SQL Server goes on to 6.
                sets.Add(c & "=coalesce(NEW." & c & ",(SELECT CASE WHEN max(" & c & ") IS NULL THEN " & CLng(id.Rows(0)(1)) & " ELSE max(" & c & ")+" & CLng(id.Rows(0)(2)) & " END FROM " & Q(stTable) & "))")
            End If
            If sets.Count > 0 Then Run("CREATE TRIGGER " & stSchema & "." & stIns & " AFTER INSERT ON " & Q(stTable) & " BEGIN UPDATE " & Q(stTable) & " SET " & String.Join(",", sets) & " WHERE rowid=NEW.rowid; END")
            If bits.Count > 0 Then Run("CREATE TRIGGER " & stSchema & "." & stUpd & " AFTER UPDATE ON " & Q(stTable) & " BEGIN UPDATE " & Q(stTable) & " SET " & String.Join(",", bits) & " WHERE rowid=NEW.rowid; END")
        End Sub

        Private Sub AddIndex(ByVal stSchema As String, ByVal stTable As String, ByVal stName As String, ByVal stKind As String, ByVal stCols As String)
            If Scalar("SELECT 1 FROM " & Meta(stSchema) & " WHERE kind='I' AND tbl=@p0 AND name=@p1", stTable, stName) IsNot Nothing Then
                Throw New Exception("There is already an index on table '" & stTable & "' named '" & stName & "'.")
            End If
            Dim stIndex As String = "__ss_ix_" & Guid.NewGuid().ToString("N")
            ' Backticks, not Q: SQLite reads a double-quoted name that is no column as a string, where SQL Server refuses it.
            Dim cols As List(Of String) = SplitTop(stCols).ConvertAll(Function(c) "`" & Unquote(Regex.Replace(c, "\s+(ASC|DESC)$", "", RegexOptions.IgnoreCase)).Replace("`", "``") & "`")
            ' ASC and DESC are stripped and CLUSTERED is dropped, so every index here is ascending
            ' and none clustered, unlike SQL Server.
            Run("CREATE " & If(stKind <> "", "UNIQUE ", "") & "INDEX " & stSchema & "." & Q(stIndex) & " ON " & Q(stTable) & " (" & String.Join(",", cols) & ")")
            Run("INSERT INTO " & Meta(stSchema) & "(kind, tbl, name, a, b) VALUES ('I', @p0, @p1, @p2, @p3)", stTable, stName, stIndex, stKind)
        End Sub

        Private Sub AddForeignKey(ByVal stSchema As String, ByVal stTable As String, ByVal stName As String, ByVal stCols As String, ByVal stRef As String, ByVal stRefCols As String, ByVal stRules As String)
            Dim cols As List(Of String) = SplitTop(stCols), refs As List(Of String) = SplitTop(stRefCols)
            Dim stDelete As String = If(Regex.IsMatch(stRules, "ON\s+DELETE\s+CASCADE", RegexOptions.IgnoreCase), "CASCADE", "NO ACTION")
            Dim stUpdate As String = If(Regex.IsMatch(stRules, "ON\s+UPDATE\s+CASCADE", RegexOptions.IgnoreCase), "CASCADE", "NO ACTION")
            Dim stRefSchema As String = Nothing
            stRef = Resolve(stRef, stRefSchema)
            For i As Integer = 0 To cols.Count - 1
                ' Foreign keys live only in __ss_meta; no SQLite constraint is made, so neither
                ' the reference nor a CASCADE rule is enforced, while SQL Server enforces both.
                Run("INSERT INTO " & Meta(stSchema) & "(kind, tbl, name, a, b, c, d, txt) VALUES ('F', @p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    stTable, stName, stRef, Unquote(cols(i)), Unquote(refs(i)), i + 1, stDelete & "|" & stUpdate)
            Next
        End Sub

        Private Function Schema(ByVal t As String) As ResultSet
            Dim opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim stSchema As String = Nothing
            Dim m As Match = Regex.Match(t, "^CREATE\s+TABLE\s+(" & QN_RX & ")\s*\((.*)\)$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                Dim defs As New List(Of String), later As New List(Of String())
                For Each stDef As String In SplitTop(m.Groups(2).Value)
                    Dim mc As Match = Regex.Match(stDef, "^(?:CONSTRAINT\s+(" & NAME_RX & ")\s+)?(PRIMARY\s+KEY|UNIQUE|FOREIGN\s+KEY)\s*(?:CLUSTERED|NONCLUSTERED)?\s*\((.*?)\)\s*(?:REFERENCES\s+(" & QN_RX & ")\s*\((.*?)\)(.*))?$", opt)
                    If mc.Success Then
                        later.Add({mc.Groups(1).Value, mc.Groups(2).Value.Substring(0, 1).ToUpperInvariant(), mc.Groups(3).Value, mc.Groups(4).Value, mc.Groups(5).Value, mc.Groups(6).Value})
                        Continue For
                    End If
                    Dim mCol As Match = Regex.Match(stDef, "^(" & NAME_RX & ")\s+\[?(\w+)\]?(\s*\(\s*[\w\s,]+\))?(.*)$", opt)
                    If Not mCol.Success Then Throw New Exception("Incorrect syntax near '" & Restore(stDef) & "'.")
                    Dim stCol As String = Unquote(mCol.Groups(1).Value), stType As String = mCol.Groups(2).Value.ToLowerInvariant()
                    Dim stRest As String = Regex.Replace(mCol.Groups(4).Value, "\bCONSTRAINT\s+" & NAME_RX & "\s+(?=DEFAULT\b)|\b(NON)?CLUSTERED\b|\bROWGUIDCOL\b", "", opt)
                    Dim mId As Match = Regex.Match(stRest, "\bIDENTITY\s*(?:\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\))?", opt)
                    If mId.Success Then
                        stRest = stRest.Remove(mId.Index, mId.Length)
                        Dim fNotNull As Boolean = Regex.IsMatch(stRest, "\bNOT\s+NULL\b", opt)
                        stRest = Regex.Replace(stRest, "\bNOT\s+NULL\b", "", opt)
                        later.Add({"", "I", stCol, If(mId.Groups(1).Success, mId.Groups(1).Value, "1"), If(mId.Groups(2).Success, mId.Groups(2).Value, "1"), If(fNotNull, "1", "0")})
                    End If
                    Dim mKey As Match = Regex.Match(stRest, "\b(PRIMARY\s+KEY|UNIQUE)\b", opt)
                    If mKey.Success Then
                        stRest = stRest.Remove(mKey.Index, mKey.Length)
                        later.Add({"", mKey.Value.Substring(0, 1).ToUpperInvariant(), "[" & stCol & "]", "", "", ""})
                    End If
                    stRest = Regex.Replace(stRest, "\bDEFAULT\s+(\w+\s*\(\s*\))", "DEFAULT ($1)", opt)
                    Dim fText As Boolean = Regex.IsMatch(stType, "char|text|sysname")
                    defs.Add(Q(stCol) & " " & stType & mCol.Groups(3).Value & If(fText, " COLLATE NOCASE", "") & stRest)
                Next
                Run("CREATE TABLE " & stSchema & "." & Q(stTable) & " (" & Restore(String.Join(", ", defs)) & ")")
                For Each l As String() In later
                    Select Case l(1)
                        Case "I" : Run("INSERT INTO " & Meta(stSchema) & "(kind, tbl, name, a, b, c) VALUES ('ID', @p0, @p1, @p2, @p3, @p4)", stTable, l(2), l(3), l(4), l(5))
                        Case "P" : AddIndex(stSchema, stTable, If(l(0) <> "", Unquote(l(0)), "PK_" & stTable), "P", l(2))
                        Case "U" : AddIndex(stSchema, stTable, If(l(0) <> "", Unquote(l(0)), "UQ_" & stTable & "_" & Unquote(SplitTop(l(2))(0))), "U", l(2))
                        Case "F" : AddForeignKey(stSchema, stTable, If(l(0) <> "", Unquote(l(0)), "FK_" & stTable & "_" & Unquote(l(3))), l(2), l(3), l(4), l(5))
                    End Select
                Next
                HiddenTriggers(stSchema, stTable)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^DROP\s+TABLE\s+(" & QN_RX & ")$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                ' The table is dropped even when another table's foreign key refers to it, which
                ' SQL Server refuses.
                Run("DROP TABLE " & stSchema & "." & Q(stTable))
                Run("DELETE FROM " & Meta(stSchema) & " WHERE tbl=@p0 AND kind<>'P'", stTable)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^CREATE\s+(UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\s+(" & NAME_RX & ")\s+ON\s+(" & QN_RX & ")\s*\((.*)\)$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(3).Value, stSchema)
                AddIndex(stSchema, stTable, Unquote(m.Groups(2).Value), If(m.Groups(1).Success, "U", ""), m.Groups(4).Value)
                Return New ResultSet
            End If
            m = Regex.Match(t, "^DROP\s+INDEX\s+(" & QN_RX & ")\s*\.\s*(" & NAME_RX & ")$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                DropIndex(stSchema, stTable, Unquote(m.Groups(2).Value), "kind='I' AND b<>'P'")
                Return New ResultSet
            End If
            m = Regex.Match(t, "^ALTER\s+TABLE\s+(" & QN_RX & ")\s+(?:WITH\s+(?:NO)?CHECK\s+)?ADD\s+CONSTRAINT\s+(" & NAME_RX & ")\s+(PRIMARY\s+KEY|UNIQUE|FOREIGN\s+KEY)\s*(?:CLUSTERED|NONCLUSTERED)?\s*\((.*?)\)\s*(?:REFERENCES\s+(" & QN_RX & ")\s*\((.*?)\)(.*))?$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                Dim stName As String = Unquote(m.Groups(2).Value)
                If m.Groups(5).Success Then
                    If Scalar("SELECT 1 FROM " & Meta(stSchema) & " WHERE kind='F' AND name=@p0", stName) IsNot Nothing Then Throw New Exception("There is already an object named '" & stName & "' in the database.")
                    AddForeignKey(stSchema, stTable, stName, m.Groups(4).Value, m.Groups(5).Value, m.Groups(6).Value, m.Groups(7).Value)
                Else
                    AddIndex(stSchema, stTable, stName, m.Groups(3).Value.Substring(0, 1).ToUpperInvariant(), m.Groups(4).Value)
                End If
                Return New ResultSet
            End If
            m = Regex.Match(t, "^ALTER\s+TABLE\s+(" & QN_RX & ")\s+DROP\s+CONSTRAINT\s+(" & NAME_RX & ")$", opt)
            If m.Success Then
                Dim stTable As String = Resolve(m.Groups(1).Value, stSchema)
                Dim stName As String = Unquote(m.Groups(2).Value)
                If Scalar("SELECT 1 FROM " & Meta(stSchema) & " WHERE kind='F' AND tbl=@p0 AND name=@p1", stTable, stName) IsNot Nothing Then
                    Run("DELETE FROM " & Meta(stSchema) & " WHERE kind='F' AND tbl=@p0 AND name=@p1", stTable, stName)
                Else
                    DropIndex(stSchema, stTable, stName, "kind='I' AND b<>''")
                End If
                Return New ResultSet
            End If
            m = Regex.Match(t, "^CREATE\s+(TRIGGER|PROC|PROCEDURE|VIEW)\s+(" & QN_RX & ")\s+(?:ON\s+(" & QN_RX & ")\s+)?", opt)
            If m.Success Then
                Dim stName As String = Resolve(m.Groups(2).Value, stSchema)
                Dim stKind As String = m.Groups(1).Value.ToUpperInvariant().Substring(0, 1).Replace("T", "TR")
                If Scalar("SELECT 1 FROM " & Meta(stSchema) & " WHERE kind IN ('TR','P','V') AND name=@p0", stName) IsNot Nothing Then Throw New Exception("There is already an object named '" & stName & "' in the database.")
                Dim stTable As String = Nothing
                If stKind = "TR" Then
                    stTable = Resolve(m.Groups(3).Value, stSchema)
                    If Scalar("SELECT 1 FROM " & stSchema & ".sqlite_master WHERE type='table' AND name=@p0", stTable) Is Nothing Then Throw New Exception("Invalid object name '" & stTable & "'.")
                End If
                If stKind = "V" Then
                    Dim mView As Match = Regex.Match(t, "\bAS\s+(SELECT\b.*)$", opt)
                    Run("CREATE VIEW " & stSchema & "." & Q(stName) & " AS " & Rewrite(mView.Groups(1).Value))
                End If
                ' Triggers and procedures are kept with their text, not run.
                Run("INSERT INTO " & Meta(stSchema) & "(kind, tbl, name, txt) VALUES (@p0, @p1, @p2, @p3)", stKind, stTable, stName, Restore(t))
                Return New ResultSet
            End If
            m = Regex.Match(t, "^DROP\s+(TRIGGER|PROC|PROCEDURE|VIEW)\s+(" & QN_RX & ")$", opt)
            If m.Success Then
                Dim stName As String = Resolve(m.Groups(2).Value, stSchema)
                Dim stKind As String = m.Groups(1).Value.ToUpperInvariant().Substring(0, 1).Replace("T", "TR")
                If Scalar("SELECT 1 FROM " & Meta(stSchema) & " WHERE kind=@p0 AND name=@p1", stKind, stName) Is Nothing Then Throw New Exception("Cannot drop the " & m.Groups(1).Value.ToLowerInvariant() & " '" & stName & "', because it does not exist.")
                If stKind = "V" Then Run("DROP VIEW " & stSchema & "." & Q(stName))
                Run("DELETE FROM " & Meta(stSchema) & " WHERE kind=@p0 AND name=@p1", stKind, stName)
                Return New ResultSet
            End If
            ' Other schema statements, such as ALTER TABLE ... ADD of a column or CREATE FUNCTION,
            ' end here with a syntax error, though SQL Server runs them.
            Throw New Exception("Incorrect syntax near '" & Restore(t) & "'.")
        End Function

        Private Sub DropIndex(ByVal stSchema As String, ByVal stTable As String, ByVal stName As String, ByVal stWhere As String)
            Dim stIndex As String = CStr(Scalar("SELECT a FROM " & Meta(stSchema) & " WHERE " & stWhere & " AND tbl=@p0 AND name=@p1", stTable, stName))
            If stIndex Is Nothing Then Throw New Exception("Cannot drop the index '" & stTable & "." & stName & "', because it does not exist.")
            Run("DROP INDEX " & stSchema & "." & Q(stIndex))
            Run("DELETE FROM " & Meta(stSchema) & " WHERE kind='I' AND a=@p0", stIndex)
        End Sub

        ' ---------------------------------------------------------------- catalog
        ''' <summary>Builds the system tables of the current database as temp tables.</summary>
        Private Sub Catalog()
            Meta("main")
            ' sysobjects gets user tables and views, with SQLite rowids as ids, plus triggers,
            ' procedures and foreign keys; SQL Server also lists system tables and PK, UQ and D
            ' constraints.
            Dim stUser As String = "type IN ('table','view') AND name NOT LIKE 'sqlite%' AND substr(name,1,5)<>'__ss_'"
            ' syscolumns gives length 4 to any type written without a size, where SQL Server gives
            ' datetime 8 and bit 1; sysindexes numbers indid from 1 by SQLite index name rather
            ' than reserving 1 for the clustered index; INFORMATION_SCHEMA offers only COLUMNS,
            ' VIEWS and REFERENTIAL_CONSTRAINTS, with TABLE_SCHEMA always dbo and fewer columns
            ' than SQL Server's views.
            Run("DROP TABLE IF EXISTS temp.sysobjects; DROP TABLE IF EXISTS temp.syscolumns; DROP TABLE IF EXISTS temp.systypes; DROP TABLE IF EXISTS temp.sysindexes;" &
                "DROP TABLE IF EXISTS temp.sysindexkeys; DROP TABLE IF EXISTS temp.sysforeignkeys; DROP TABLE IF EXISTS temp.syscomments;" &
                "DROP TABLE IF EXISTS temp.is_columns; DROP TABLE IF EXISTS temp.is_views; DROP TABLE IF EXISTS temp.is_referential_constraints;" &
                "CREATE TEMP TABLE systypes(xtype INTEGER, name TEXT COLLATE NOCASE);" &
                "INSERT INTO temp.systypes VALUES (34,'image'),(35,'text'),(36,'uniqueidentifier'),(48,'tinyint'),(52,'smallint'),(56,'int'),(58,'smalldatetime'),(59,'real')," &
                "(60,'money'),(61,'datetime'),(62,'float'),(98,'sql_variant'),(99,'ntext'),(104,'bit'),(106,'decimal'),(108,'numeric'),(122,'smallmoney'),(127,'bigint')," &
                "(165,'varbinary'),(167,'varchar'),(173,'binary'),(175,'char'),(189,'timestamp'),(231,'nvarchar'),(231,'sysname'),(239,'nchar');" &
                "CREATE TEMP TABLE sysobjects(id INTEGER, name TEXT COLLATE NOCASE, xtype TEXT COLLATE NOCASE, type TEXT COLLATE NOCASE, parent_obj INTEGER, uid INTEGER);" &
                "INSERT INTO temp.sysobjects SELECT rowid, name, CASE type WHEN 'table' THEN 'U' ELSE 'V' END, CASE type WHEN 'table' THEN 'U' ELSE 'V' END, 0, 1 FROM main.sqlite_master WHERE " & stUser & ";" &
                "INSERT INTO temp.sysobjects SELECT 1000000+min(m.rowid), m.name, m.kind, m.kind, ifnull((SELECT o.id FROM temp.sysobjects o WHERE o.name=m.tbl AND o.xtype='U'),0), 1 " &
                "FROM main.__ss_meta m WHERE m.kind IN ('TR','P','F') GROUP BY m.kind, m.tbl, m.name;" &
                "CREATE TEMP TABLE syscolumns(id INTEGER, name TEXT COLLATE NOCASE, colid INTEGER, xtype INTEGER, status INTEGER, isnullable INTEGER, prec INTEGER, length INTEGER, __tbl TEXT COLLATE NOCASE, __seed INTEGER, __incr INTEGER);" &
                "INSERT INTO temp.syscolumns SELECT o.id, p.name, p.cid+1, ifnull(t.xtype,0), CASE WHEN i.name IS NULL THEN 0 ELSE 128 END, CASE WHEN p.""notnull"" OR i.c='1' THEN 0 ELSE 1 END," &
                " CASE WHEN instr(p.type,'(')>0 THEN CAST(substr(p.type,instr(p.type,'(')+1) AS INTEGER) END, CASE WHEN instr(p.type,'(')>0 THEN CAST(substr(p.type,instr(p.type,'(')+1) AS INTEGER) * CASE WHEN lower(p.type) LIKE 'n%' THEN 2 ELSE 1 END ELSE 4 END," &
                " o.name, i.a, i.b FROM temp.sysobjects o JOIN pragma_table_info(o.name,'main') p LEFT JOIN temp.systypes t ON t.name=trim(CASE WHEN instr(p.type,'(')>0 THEN substr(p.type,1,instr(p.type,'(')-1) ELSE p.type END) AND t.name<>'sysname'" &
                " LEFT JOIN main.__ss_meta i ON i.kind='ID' AND i.tbl=o.name AND i.name=p.name WHERE o.xtype IN ('U','V');" &
                "CREATE TEMP TABLE sysindexes(id INTEGER, indid INTEGER, name TEXT COLLATE NOCASE, status INTEGER, __unique INTEGER, __index TEXT);" &
                "INSERT INTO temp.sysindexes SELECT o.id, row_number() OVER (PARTITION BY o.id ORDER BY l.name), ifnull(m.name, CASE l.origin WHEN 'pk' THEN 'PK_' || o.name ELSE l.name END)," &
                " CASE WHEN m.b='P' OR l.origin='pk' THEN 2048 ELSE 0 END + CASE WHEN l.""unique"" THEN 2 ELSE 0 END, l.""unique"", l.name" &
                " FROM temp.sysobjects o JOIN pragma_index_list(o.name,'main') l LEFT JOIN main.__ss_meta m ON m.kind='I' AND m.a=l.name WHERE o.xtype='U';" &
                "CREATE TEMP TABLE sysindexkeys(id INTEGER, indid INTEGER, colid INTEGER, keyno INTEGER);" &
                "INSERT INTO temp.sysindexkeys SELECT x.id, x.indid, k.cid+1, k.seqno+1 FROM temp.sysindexes x JOIN pragma_index_info(x.__index,'main') k;" &
                "CREATE TEMP TABLE sysforeignkeys(constid INTEGER, fkeyid INTEGER, rkeyid INTEGER, fkey INTEGER, rkey INTEGER, keyno INTEGER);" &
                "INSERT INTO temp.sysforeignkeys SELECT f.id, f.parent_obj, r.id, pc.colid, rc.colid, m.d FROM main.__ss_meta m" &
                " JOIN temp.sysobjects f ON f.xtype='F' AND f.name=m.name AND f.parent_obj=(SELECT id FROM temp.sysobjects WHERE name=m.tbl AND xtype='U')" &
                " JOIN temp.sysobjects r ON r.name=m.a AND r.xtype='U' JOIN temp.syscolumns pc ON pc.id=f.parent_obj AND pc.name=m.b JOIN temp.syscolumns rc ON rc.id=r.id AND rc.name=m.c WHERE m.kind='F';" &
                "CREATE TEMP TABLE syscomments(id INTEGER, colid INTEGER, text TEXT);" &
                "WITH RECURSIVE c(id, colid, text, rest) AS (SELECT o.id, 1, substr(m.txt,1,4000), substr(m.txt,4001) FROM main.__ss_meta m JOIN temp.sysobjects o ON o.name=m.name AND o.xtype=m.kind" &
                " WHERE m.kind IN ('TR','P','V') UNION ALL SELECT id, colid+1, substr(rest,1,4000), substr(rest,4001) FROM c WHERE rest<>'') INSERT INTO temp.syscomments SELECT id, colid, text FROM c;" &
                "CREATE TEMP TABLE is_columns(TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT COLLATE NOCASE, TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, ORDINAL_POSITION INTEGER, COLUMN_DEFAULT TEXT, IS_NULLABLE TEXT, DATA_TYPE TEXT);" &
                "INSERT INTO temp.is_columns SELECT @p0, 'dbo', o.name, c.name, c.colid, CASE WHEN p.dflt_value IS NULL THEN NULL WHEN p.dflt_value LIKE '(%)' THEN p.dflt_value ELSE '(' || p.dflt_value || ')' END," &
                " CASE c.isnullable WHEN 1 THEN 'YES' ELSE 'NO' END, t.name FROM temp.sysobjects o JOIN temp.syscolumns c ON c.id=o.id JOIN pragma_table_info(o.name,'main') p ON p.cid+1=c.colid LEFT JOIN temp.systypes t ON t.xtype=c.xtype AND t.name<>'sysname';" &
                "CREATE TEMP TABLE is_views(TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT, TABLE_NAME TEXT COLLATE NOCASE, VIEW_DEFINITION TEXT);" &
                "INSERT INTO temp.is_views SELECT @p0, 'dbo', name, txt FROM main.__ss_meta WHERE kind='V';" &
                "CREATE TEMP TABLE is_referential_constraints(CONSTRAINT_CATALOG TEXT, CONSTRAINT_SCHEMA TEXT, CONSTRAINT_NAME TEXT COLLATE NOCASE, UPDATE_RULE TEXT, DELETE_RULE TEXT);" &
                "INSERT INTO temp.is_referential_constraints SELECT DISTINCT @p0, 'dbo', name, substr(txt, instr(txt,'|')+1), substr(txt, 1, instr(txt,'|')-1) FROM main.__ss_meta WHERE kind='F'", m_stDatabase)
        End Sub

        ''' <summary>A table of a linked server (an Access file), read into a temp table.</summary>
        Private Function Linked(ByVal stServer As String, ByVal stTable As String) As String
            Dim stFile As String = CStr(Master("SELECT datasrc FROM sysservers WHERE srvname=@p0", stServer))
            If stFile Is Nothing Then Throw New Exception("Could not find server '" & stServer & "' in sysservers.")
            ' The whole Access table is copied into a temp table each time a statement names it,
            ' so reads see a snapshot, while SQL Server queries the linked source through its
            ' provider.
            Dim data As DAO.Recordset = New DAO.DBEngine().OpenDatabase(stFile).OpenRecordset("SELECT * FROM [" & stTable & "]")
            Dim stTemp As String = Q("__ss_lnk_" & stTable)
            Dim cols As New List(Of String)
            For Each f As DAO.Field In data.Fields
                cols.Add(Q(f.Name))
            Next
            Run("DROP TABLE IF EXISTS temp." & stTemp)
            Run("CREATE TEMP TABLE " & stTemp & " (" & String.Join(",", cols) & ")")
            While Not data.EOF
                Dim values As New List(Of Object)
                For Each f As DAO.Field In data.Fields
                    values.Add(f.Value)
                Next
                Dim marks As New List(Of String)
                For i As Integer = 0 To values.Count - 1
                    marks.Add("@p" & i)
                Next
                Run("INSERT INTO temp." & stTemp & " VALUES (" & String.Join(",", marks) & ")", values.ToArray())
                data.MoveNext()
            End While
            Return "temp." & stTemp
        End Function
    End Class
End Namespace
