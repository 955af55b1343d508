' Stand-in for SQLDMO (SQL Distributed Management Objects, a COM library): lists the one server of
' the SQL Server stand-in, which is this machine.
Namespace SQLDMO
    Public Interface Application
        Function ListAvailableSQLServers() As NameList
    End Interface

    Public Class ApplicationClass
        Implements Application

        Public Function ListAvailableSQLServers() As NameList Implements Application.ListAvailableSQLServers
            Return New NameList(Environment.MachineName)
        End Function
    End Class

    ''' <summary>A 1-based list of names.</summary>
    Public Class NameList
        Private ReadOnly m_names As String()

        Friend Sub New(ByVal ParamArray names As String())
            m_names = names
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_names.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As String
            Get
                Return m_names(Index - 1)
            End Get
        End Property
    End Class
End Namespace
