' Shows a folder browser rooted at My Computer and opened at the caller's starting path, then
' keeps the confirmed folder for ReturnPath. Set Description before ShowDialog to change the
' prompt.
Imports System.Windows.Forms.Design.FolderNameEditor

''' <summary>
''' Wraps FolderBrowserDialog so callers read the chosen path from ReturnPath.
''' </summary>
Public Class clsFolderDialog
    Inherits System.Windows.Forms.Design.FolderNameEditor 'This inheritance not required but 
    'enables use of FolderNameEditor.Styles constant
    Private m_Description As String = "Choose a Directory..."
    Private m_ReturnPath As String = ""
    Private fb As New System.Windows.Forms.FolderBrowserDialog
    Public WriteOnly Property Description()
        Set(ByVal Value)
            m_Description = Value
        End Set
    End Property
    Public ReadOnly Property ReturnPath() As String
        Get
            Return m_ReturnPath
        End Get
    End Property
    Public Function ShowDialog(ByVal StartLoc As String) As DialogResult
        Dim mReturnVal As DialogResult
        fb.Description = m_Description
        fb.RootFolder = Environment.SpecialFolder.MyComputer
        fb.SelectedPath = StartLoc
        mReturnVal = fb.ShowDialog

        ' Any result other than OK, such as Cancel, clears a path left by an earlier call, so an
        ' empty ReturnPath means nothing was chosen.
        If mReturnVal = DialogResult.OK Then
            m_ReturnPath = fb.SelectedPath
        Else
            m_ReturnPath = ""
        End If

        Return mReturnVal
    End Function
End Class
