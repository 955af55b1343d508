' The query tool of the SQL Server stand-in (in place of the server's osql): runs a .sql file,
' split into batches on lines that hold GO, against the stand-in.
'   osql -S server -d database -i file [-U user -P password]
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Reads options as flag-value pairs, runs the -i file batch by batch over ADO, prints rows
''' tab-separated, and returns 2 on bad usage, 1 on any failure, else 0.
''' </summary>
Module osql
    Function Main(ByVal args As String()) As Integer
        Dim opts As New Collections.Generic.Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            opts(args(i).TrimStart("-"c).ToUpperInvariant()) = args(i + 1)
        Next
        If Not opts.ContainsKey("S") OrElse Not opts.ContainsKey("I") Then
            Console.Error.WriteLine("usage: osql -S server -d database -i file [-U user -P password]")
            Return 2
        End If
        Dim stConnect As String = "Provider=SQLOLEDB;Data Source=" & opts("S") & ";Initial Catalog=" & If(opts.ContainsKey("D"), opts("D"), "master") &
            If(opts.ContainsKey("U"), ";User ID=" & opts("U") & ";Password=" & If(opts.ContainsKey("P"), opts("P"), ""), ";Integrated Security=SSPI")
        Dim cnn As New ADODB.Connection
        Try
            cnn.Open(stConnect)
        Catch ex As Exception
            Console.Error.WriteLine("Msg: " & ex.Message)
            Return 1
        End Try
        Dim iErrors As Integer = 0
        For Each stBatch As String In Regex.Split(File.ReadAllText(opts("I")), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If stBatch.Trim() = "" Then Continue For
            Try
                Dim rs As ADODB.Recordset = cnn.Execute(stBatch)
                While Not rs.EOF
                    Dim values As New Collections.Generic.List(Of String)
                    Dim i As Integer = 0
                    Try
                        Do
                            values.Add(Convert.ToString(rs.Fields(i).Value))
                            i += 1
                        Loop
                    Catch ex As IndexOutOfRangeException
                    End Try
                    Console.WriteLine(String.Join(vbTab, values))
                    rs.MoveNext()
                End While
            Catch ex As Exception
                Console.Error.WriteLine("Msg: " & ex.Message)
                iErrors += 1
            End Try
        Next
        Return If(iErrors = 0, 0, 1)
    End Function
End Module
