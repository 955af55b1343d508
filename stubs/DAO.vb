' Stand-in for DAO (Data Access Objects, the Jet engine's COM library): reads .mdb files through
' Debian's mdbtools (mdb-tables, mdb-schema, mdb-export), read only, with the members the program calls.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace DAO
    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbDouble = 7
        dbDate = 8
        dbText = 10
        dbLongBinary = 11
        dbMemo = 12
    End Enum

    Public Class DBEngine
        ''' <summary>
        ''' Only the file name is taken and the database is always read only; DAO's OpenDatabase
        ''' also takes options, a read-only flag and a connect string, and opens for writing by
        ''' default.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String) As Database
            If Not IO.File.Exists(Name) Then Throw New IO.FileNotFoundException("Could not find file '" & Name & "'.")
            Return New Database(Name)
        End Function
    End Class

    Public Class Database
        Private ReadOnly m_stFile As String
        Public ReadOnly TableDefs As New TableDefs

        Friend Sub New(ByVal stFile As String)
            m_stFile = stFile
            ' mdb-tables without -S leaves out the MSys system tables, which DAO's TableDefs
            ' collection lists.
            For Each stName As String In Tool("mdb-tables", "-1", stFile).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                TableDefs.Add(New TableDef(Me, stName.TrimEnd(vbCr(0))))
            Next
        End Sub

        Friend Shared Function Tool(ByVal stCommand As String, ByVal ParamArray args As String()) As String
            Dim psi As New ProcessStartInfo(stCommand, String.Join(" ", Array.ConvertAll(args, Function(a) """" & a.Replace("""", "\""") & """")))
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.StandardOutputEncoding = Encoding.UTF8
            Using p As Process = Process.Start(psi)
                Dim stOut As String = p.StandardOutput.ReadToEnd()
                Dim stErr As String = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New Exception(stCommand & ": " & stErr)
                Return stOut
            End Using
        End Function

        ''' <summary>Nothing to release: each read runs mdbtools on the file and holds no handle to it.</summary>
        Public Sub Close()
        End Sub

        Friend ReadOnly Property FileName As String
            Get
                Return m_stFile
            End Get
        End Property

        ''' <summary>SELECT * FROM table [ORDER BY fields]: every row of the table, sorted.</summary>
        Public Function OpenRecordset(ByVal Name As String) As Recordset
            ' Only SELECT * FROM one table with an optional ORDER BY is accepted; DAO also opens a
            ' bare table name, a saved query or any Jet SQL statement.
            Dim m As Match = Regex.Match(Name, "^\s*SELECT\s+\*\s+FROM\s+\[?(.+?)\]?(?:\s+ORDER\s+BY\s+(.+?))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New Exception("The Microsoft Jet database engine cannot find the input table or query '" & Name & "'.")
            Dim tdf As TableDef = TableDefs.Item(m.Groups(1).Value)
            Dim rows As List(Of Object()) = tdf.ReadRows()
            If m.Groups(2).Success Then
                Dim keys As New List(Of Integer)
                For Each stKey As String In m.Groups(2).Value.Split(","c)
                    keys.Add(tdf.Fields.IndexOf(stKey.Trim().Trim("["c, "]"c)))
                Next
                rows.Sort(Function(a, b)
                              For Each k As Integer In keys
                                  Dim c As Integer = Comparer.DefaultInvariant.Compare(If(a(k) Is DBNull.Value, Nothing, a(k)), If(b(k) Is DBNull.Value, Nothing, b(k)))
                                  If c <> 0 Then Return c
                              Next
                              Return 0
                          End Function)
            End If
            Return New Recordset(tdf.Fields, rows)
        End Function
    End Class

    Public Class TableDefs
        Inherits List(Of TableDef)

        Default Public Overloads ReadOnly Property Item(ByVal Index As Object) As TableDef
            Get
                If Not TypeOf Index Is String Then Return MyBase.Item(CInt(Index))
                Dim tdf As TableDef = Find(Function(t) String.Equals(t.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If tdf Is Nothing Then Throw New IndexOutOfRangeException("Item not found in this collection.")
                Return tdf
            End Get
        End Property
    End Class

    Public Class TableDef
        Private ReadOnly m_db As Database
        Private m_fields As Fields
        Private m_indexes As Indexes
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal db As Database, ByVal stName As String)
            m_db = db
            Name = stName
        End Sub

        ''' <summary>Fields and indexes, read from mdb-schema the first time they are asked for.</summary>
        Private Sub ReadSchema()
            If m_fields IsNot Nothing Then Exit Sub
            m_fields = New Fields
            m_indexes = New Indexes
            Dim stSchema As String = Database.Tool("mdb-schema", "-T", Name, m_db.FileName, "access")
            Dim mTable As Match = Regex.Match(stSchema, "CREATE\s+TABLE\s+\[[^\]]*\]\s*\((.*?)\n\);", RegexOptions.Singleline)
            For Each mField As Match In Regex.Matches(mTable.Groups(1).Value, "^\s*\[([^\]]+)\]\s+([^,\r\n]+?)\s*,?\s*$", RegexOptions.Multiline)
                m_fields.Add(New Field(mField.Groups(1).Value, mField.Groups(2).Value))
            Next
            ' The access back end prints no index; the mysql one prints each with its columns.
            For Each mIndex As Match In Regex.Matches(Database.Tool("mdb-schema", "-T", Name, m_db.FileName, "mysql"), "ADD\s+(?:(PRIMARY\s+KEY)|(?:UNIQUE\s+)?INDEX\s+`[^`]*`)\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
                ' This Index keeps only Primary and its Fields, so unique indexes are not marked
                ' and names are lost, while DAO's Index also has Name and Unique.
                Dim ind As New Index With {.Primary = mIndex.Groups(1).Success}
                For Each mCol As Match In Regex.Matches(mIndex.Groups(2).Value, "`([^`]+)`")
                    ind.Fields.Add(New Field(mCol.Groups(1).Value, ""))
                Next
                m_indexes.Add(ind)
            Next
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                ReadSchema()
                Return m_fields
            End Get
        End Property

        Public ReadOnly Property Indexes As Indexes
            Get
                ReadSchema()
                Return m_indexes
            End Get
        End Property

        ''' <summary>The rows as mdb-export writes them (CSV; an unquoted empty value is Null).</summary>
        Friend Function ReadRows() As List(Of Object())
            Dim stCsv As String = Database.Tool("mdb-export", "-D", "%Y-%m-%d %H:%M:%S", m_db.FileName, Name)
            Dim rows As New List(Of Object()), row As New List(Of Object), cell As New StringBuilder
            Dim fQuoted As Boolean = False, fInQuotes As Boolean = False, fHeader As Boolean = True
            Dim i As Integer = 0
            While i < stCsv.Length
                Dim ch As Char = stCsv(i)
                If fInQuotes Then
                    If ch = """"c AndAlso i + 1 < stCsv.Length AndAlso stCsv(i + 1) = """"c Then
                        cell.Append(""""c)
                        i += 1
                    ElseIf ch = """"c Then
                        fInQuotes = False
                    Else
                        cell.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    fInQuotes = True
                    fQuoted = True
                ElseIf ch = ","c OrElse ch = vbLf(0) Then
                    row.Add(If(cell.Length = 0 AndAlso Not fQuoted, CObj(DBNull.Value), Fields(row.Count).Parse(cell.ToString())))
                    cell.Clear()
                    fQuoted = False
                    If ch = vbLf(0) Then
                        If Not fHeader Then rows.Add(row.ToArray())
                        fHeader = False
                        row.Clear()
                    End If
                ElseIf ch <> vbCr(0) OrElse fHeader Then
                    If Not fHeader Then cell.Append(ch)
                End If
                i += 1
            End While
            Return rows
        End Function
    End Class

    Public Class Field
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DataTypeEnum
        Friend m_value As Object = DBNull.Value

        Friend Sub New(ByVal stName As String, ByVal stType As String)
            Name = stName
            Dim t As String = stType.ToLowerInvariant()
            ' Single and numeric columns are reported as dbDouble here, where DAO reports dbSingle
            ' and dbDecimal.
            Type = If(t.StartsWith("memo"), DataTypeEnum.dbMemo, If(t.StartsWith("long integer"), DataTypeEnum.dbLong, If(t.StartsWith("integer"), DataTypeEnum.dbInteger,
                   If(t.StartsWith("byte"), DataTypeEnum.dbByte, If(t.StartsWith("boolean"), DataTypeEnum.dbBoolean, If(t.StartsWith("datetime"), DataTypeEnum.dbDate,
                   If(t.StartsWith("double") OrElse t.StartsWith("single") OrElse t.StartsWith("numeric"), DataTypeEnum.dbDouble, If(t.StartsWith("currency"), DataTypeEnum.dbCurrency,
                   If(t.StartsWith("ole"), DataTypeEnum.dbLongBinary, DataTypeEnum.dbText)))))))))
        End Sub

        Friend Function Parse(ByVal stValue As String) As Object
            Select Case Type
                ' Byte and Integer fields come back as Int32 and Currency as Double, where DAO
                ' hands them over as Byte, Short and Decimal.
                Case DataTypeEnum.dbLong, DataTypeEnum.dbInteger, DataTypeEnum.dbByte : Return CInt(Long.Parse(stValue, CultureInfo.InvariantCulture))
                Case DataTypeEnum.dbDouble, DataTypeEnum.dbCurrency : Return Double.Parse(stValue, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbBoolean : Return stValue <> "0"
                Case DataTypeEnum.dbDate : Return DateTime.Parse(stValue, CultureInfo.InvariantCulture)
                Case Else : Return stValue
            End Select
        End Function

        ''' <summary>
        ''' Read only here; DAO's Field.Value can be set after Edit or AddNew.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return m_value
            End Get
        End Property
    End Class

    Public Class Fields
        Inherits List(Of Field)

        Friend Overloads Function IndexOf(ByVal stName As String) As Integer
            Dim i As Integer = FindIndex(Function(f) String.Equals(f.Name, stName, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException("Item not found in this collection.")
            Return i
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return MyBase.Item(If(TypeOf Index Is String, IndexOf(CStr(Index)), CInt(Index)))
            End Get
        End Property
    End Class

    Public Class Index
        Public Property Primary As Boolean
        Public ReadOnly Fields As New Fields
    End Class

    Public Class Indexes
        Inherits List(Of Index)
    End Class

    Public Class Recordset
        Private ReadOnly m_rows As List(Of Object())
        Private m_iPos As Integer
        Public ReadOnly Fields As New Fields

        Friend Sub New(ByVal fields As Fields, ByVal rows As List(Of Object()))
            For Each f As Field In fields
                Me.Fields.Add(New Field(f.Name, "") With {.m_value = DBNull.Value})
            Next
            m_rows = rows
            Show()
        End Sub

        Private Sub Show()
            For i As Integer = 0 To Fields.Count - 1
                Fields(i).m_value = If(EOF OrElse BOF, DBNull.Value, m_rows(m_iPos)(i))
            Next
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return m_iPos >= m_rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return m_iPos < 0 OrElse m_rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' The full count at once, whereas a DAO dynaset or snapshot counts only the
                ' records reached until MoveLast.
                Return m_rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            If m_rows.Count = 0 Then Throw New Exception("No current record.")
            m_iPos = 0
            Show()
        End Sub

        Public Sub MoveLast()
            If m_rows.Count = 0 Then Throw New Exception("No current record.")
            m_iPos = m_rows.Count - 1
            Show()
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw New Exception("No current record.")
            m_iPos += 1
            Show()
        End Sub
    End Class
End Namespace
