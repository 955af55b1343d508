Option Compare Text
Option Strict Off
Option Explicit On 
Imports ADODB
''' <summary>
''' Queues SQL batches, keeps a readable copy of the script, and runs the batches in order.
''' </summary>
Public Class clsExecution
    'Fields
    Dim m_colExecPlan As Collection
    ''' <summary>
    ''' Filled in step with m_colExecPlan, so item i of both collections refers to the same command.
    ''' </summary>
    Dim m_colExecCommands As Collection
    Dim m_stExecPlan As String
    'Events
    Public Event exeSpecialStep(ByRef cnn As ADODB.Connection, ByVal stCommand As String)
    Public Event exeNextStep()

    Public ReadOnly Property ExecLines() As String
        Get
            ExecLines = m_stExecPlan
        End Get
    End Property
    'Add Plan Line
    Public Sub AddPlan(ByVal stCommand As String, Optional ByVal stDescription As String = "", Optional ByVal IsTitle As Boolean = False, Optional ByVal ActionType As Integer = 0)
        'stCommand         SQL Command to the server
        'stdescription     Command Description
        'IsTitle           The added command is a title or not
        Dim stResult As String
        If stDescription <> "" Then
            stResult = stResult & stCommand & vbCrLf
            stResult = stResult & "IF @@ERROR<>0 BEGIN "
            ' Quotes are doubled so the description cannot end the string literal early, and the
            ' shell's special characters take a caret, so that echo writes them instead of running them.
            stResult = stResult & "SET @ERROR_DESC='echo error in " & Replace(Text.RegularExpressions.Regex.Replace(stDescription, "[\^&|<>()""%]", "^$0"), "'", "''") & ">>C:\Errors.log' "
            stResult = stResult & "exec master..xp_cmdshell @ERROR_DESC "
            stResult = stResult & "END" & vbCrLf
        Else
            If IsTitle = True Then
                stResult = stResult & vbNewLine & vbNewLine
                stResult = stResult & "------------------------------------------------------------------------" & vbNewLine
                stResult = stResult & "--" & stCommand & vbNewLine
                stResult = stResult & "------------------------------------------------------------------------" & vbNewLine & vbNewLine
            Else
                stResult = stResult & stCommand & vbCrLf
            End If
        End If
        stResult = stResult & vbCrLf
        ' Titles go into the script text only. They are never executed and never added to either
        ' collection, which keeps the two indexes aligned.
        If IsTitle = False Then
            ' Commands starting with "~" are not sent to the server. ExecPlan raises
            ' exeSpecialStep for them with the "~" removed.
            If Left(stCommand, 1) = "~" Then
                m_colExecPlan.Add(stCommand)
            Else
                ' Each batch runs as a separate Execute, so it declares @ERROR_DESC itself.
                m_colExecPlan.Add("DECLARE @ERROR_DESC char(200)" & vbNewLine & stResult)
            End If
            m_colExecCommands.Add(stCommand)
        End If
        m_stExecPlan = m_stExecPlan & stResult
        'Command Added...Next Step...
        RaiseEvent exeNextStep()
    End Sub
    'Execute Plan
    Public Function ExecPlan(ByVal stConnectLine As String, ByVal TransactOn As Boolean) As Boolean
        'stConnectline     Connection String to the execution server
        'TransactOn        Enable the transaction or not
        Dim cnn As ADODB.Connection
        Dim bError As Boolean
        Dim i As Long
        Dim stPlan As String
        bError = False
        cnn = New ADODB.Connection
        ' A value of 0 means ADO waits without limit.
        cnn.CommandTimeout = 0
        cnn.ConnectionTimeout = 0
        cnn.Open(stConnectLine)
        If TransactOn = True Then
            cnn.BeginTrans()
        End If
        For i = 1 To m_colExecPlan.Count
            ' A failing step only sets bError, and the loop goes on to the next one.
            On Error Resume Next
            stPlan = m_colExecPlan.Item(i)
            If Left(stPlan, 1) = "~" Then
                RaiseEvent exeSpecialStep(cnn, Right(stPlan, Len(stPlan) - 1))
            Else
                cnn.Execute(stPlan, , ExecuteOptionEnum.adExecuteNoRecords + CommandTypeEnum.adCmdText)
            End If
            If Err.Number <> 0 Then
                bError = True
                FileOpen(1, "C:\Errors.log", OpenMode.Append, OpenAccess.Write)
                Print(1, "Error when executing """ & m_colExecCommands.Item(i) & """")
                Print(1, "Error:" & Err.Number & " - " & Err.Description & vbNewLine & vbNewLine)
                FileClose(1)
            End If
            'Command Executed...Next
            RaiseEvent exeNextStep()
        Next i
        If TransactOn = True Then
            If bError = True Then
                ' With transactions on, a single failure undoes every step.
                cnn.RollbackTrans()
            Else
                cnn.CommitTrans()
            End If
        End If
        cnn.Close()
        'Write Log
        FileOpen(1, "C:\Errors.log", OpenMode.Append, OpenAccess.Write)
        Print(1, vbNewLine & vbNewLine & "Finished logging on: " & Now)
        FileClose(1)
        ' True only if no step raised an error.
        ExecPlan = Not (bError)
    End Function

    ''' <summary>
    ''' Only the queued commands are reset. ExecLines keeps its earlier text.
    ''' </summary>
    Public Sub ClearPlan()
        ' if the plan executed successfuly we
        ' have to remove this plan in order to start a new one
        m_colExecPlan = Nothing
        m_colExecCommands = Nothing
        m_colExecPlan = New Collection
        m_colExecCommands = New Collection
    End Sub
    Public Sub New()
        'New collection for plans and commands
        ClearPlan()
    End Sub
End Class
