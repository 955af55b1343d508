' Stand-in for ADODB (Microsoft ActiveX Data Objects, a COM library): the members that the program
' calls. Connections go to the SQL Server stand-in (SqlServer.vb); recordsets hold their rows.
Imports System.Text.RegularExpressions

Namespace ADODB
    Public Enum ExecuteOptionEnum
        adExecuteNoRecords = 128
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum SearchDirectionEnum
        adSearchForward = 1
    End Enum

    Public Class Connection
        Private m_session As SqlServerStandIn.Session
        Public Property ConnectionString As String = ""
        Public Property ConnectionTimeout As Integer = 15
        Public Property CommandTimeout As Integer = 30

        Friend ReadOnly Property Session As SqlServerStandIn.Session
            Get
                If m_session Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Return m_session
            End Get
        End Property

        ''' <summary>Open("") opens again with the last connection string.</summary>
        Public Sub Open(Optional ByVal stConnection As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            ' The UserID and Password arguments are ignored here, and ConnectionTimeout is never
            ' applied; ADO hands the first two to the provider.
            If m_session IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            If stConnection <> "" Then ConnectionString = stConnection
            m_session = SqlServerStandIn.Connect(ConnectionString)
        End Sub

        Public Sub Close()
            Session.Close()
            m_session = Nothing
        End Sub

        ''' <summary>
        ''' RecordsAffected, Options and CommandTimeout are ignored, and a statement without rows
        ''' still gives an open Recordset with no rows; ADO fills RecordsAffected and returns a
        ''' closed Recordset for such statements.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Return New Recordset(Session.Execute(CommandText), Session)
        End Function

        Public Property DefaultDatabase As String
            Get
                Return Session.Database
            End Get
            Set(ByVal value As String)
                Session.Use(value)
            End Set
        End Property

        Public Sub BeginTrans()
            Session.BeginTrans()
        End Sub

        Public Sub CommitTrans()
            Session.EndTrans(True)
        End Sub

        Public Sub RollbackTrans()
            Session.EndTrans(False)
        End Sub
    End Class

    Public Class Recordset
        Private m_rs As New SqlServerStandIn.ResultSet
        Private m_session As SqlServerStandIn.Session
        Private m_iPos As Integer
        Private m_changed As New Dictionary(Of Integer, Object)

        Public Sub New()
        End Sub

        Friend Sub New(ByVal rs As SqlServerStandIn.ResultSet, ByVal session As SqlServerStandIn.Session)
            m_rs = rs
            m_session = session
        End Sub

        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly, Optional ByVal Options As Integer = -1)
            ' ActiveConnection must be a Connection object here, while ADO also takes a connection
            ' string.
            m_session = DirectCast(ActiveConnection, Connection).Session
            m_rs = m_session.Execute(CStr(Source), CursorType = CursorTypeEnum.adOpenKeyset AndAlso LockType <> LockTypeEnum.adLockReadOnly)
            m_iPos = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return m_iPos >= m_rs.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return m_iPos < 0 OrElse m_rs.Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' The full row count for every cursor type, where ADO gives -1 for a forward-only
                ' cursor.
                Return m_rs.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property Names As List(Of String)
            Get
                Return m_rs.Names
            End Get
        End Property

        Friend Property Value(ByVal i As Integer) As Object
            Get
                If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
                Return m_rs.Rows(m_iPos)(i)
            End Get
            Set(ByVal v As Object)
                If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
                m_rs.Rows(m_iPos)(i) = v
                m_changed(i) = v
            End Set
        End Property

        Public Sub MoveFirst()
            If m_rs.Rows.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            m_iPos = 0
        End Sub

        Public Sub MoveLast()
            If m_rs.Rows.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            m_iPos = m_rs.Rows.Count - 1
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            ' Moving leaves pending field edits for a later Update call, whereas ADO saves the
            ' current row's edits when the cursor leaves it.
            m_iPos += 1
        End Sub

        ''' <summary>Searches the recordset's own rows for "field = value", from the current row on.</summary>
        Public Sub Find(ByVal Criteria As String, Optional ByVal SkipRecords As Integer = 0, Optional ByVal SearchDirection As SearchDirectionEnum = SearchDirectionEnum.adSearchForward, Optional ByVal Start As Object = Nothing)
            ' Only one "field = value" criterion, compared as text without case; ADO also accepts
            ' <, >, <=, >=, <> and LIKE, and honours Start, which is ignored here.
            Dim m As Match = Regex.Match(Criteria, "^\s*\[?([^\]=<>]+?)\]?\s*=\s*(?:'((?:[^']|'')*)'|(\S+))\s*$")
            If Not m.Success Then Throw New ArgumentException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
            Dim iField As Integer = Fields.IndexOf(m.Groups(1).Value)
            Dim stWanted As String = If(m.Groups(2).Success, m.Groups(2).Value.Replace("''", "'"), m.Groups(3).Value)
            m_iPos = Math.Max(m_iPos, 0) + SkipRecords * SearchDirection
            While m_iPos >= 0 AndAlso m_iPos < m_rs.Rows.Count
                Dim v As Object = m_rs.Rows(m_iPos)(iField)
                If TypeOf v Is Boolean Then v = If(CBool(v), "1", "0")
                If v IsNot DBNull.Value AndAlso String.Equals(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), stWanted, StringComparison.OrdinalIgnoreCase) Then Exit Sub
                m_iPos += SearchDirection
            End While
            m_iPos = If(SearchDirection = SearchDirectionEnum.adSearchForward, m_rs.Rows.Count, -1)
        End Sub

        ''' <summary>Writes the fields changed in the current row back to the table.</summary>
        Public Sub Update()
            If m_changed.Count = 0 Then Exit Sub
            If m_rs.RowIds Is Nothing Then Throw New InvalidOperationException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.")
            Dim names As New List(Of String), values As New List(Of Object)
            For Each kv As KeyValuePair(Of Integer, Object) In m_changed
                names.Add(m_rs.Names(kv.Key))
                values.Add(kv.Value)
            Next
            m_session.UpdateRow(m_rs.Table, m_rs.RowIds(m_iPos), names, values)
            m_changed.Clear()
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly m_rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            m_rs = rs
        End Sub

        Friend Function IndexOf(ByVal stName As String) As Integer
            Dim i As Integer = m_rs.Names.FindIndex(Function(n) String.Equals(n, stName, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            Return i
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then Return New Field(m_rs, IndexOf(CStr(Index)))
                If CInt(Index) < 0 OrElse CInt(Index) >= m_rs.Names.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return New Field(m_rs, CInt(Index))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly m_rs As Recordset
        Private ReadOnly m_i As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal i As Integer)
            m_rs = rs
            m_i = i
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_rs.Names(m_i)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return m_rs.Value(m_i)
            End Get
            Set(ByVal v As Object)
                m_rs.Value(m_i) = v
            End Set
        End Property
    End Class
End Namespace
