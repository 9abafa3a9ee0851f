Imports System.IO

Namespace Grasshopper
  ''' <summary>
  ''' Marks an action that may crash the host (loading a library, for instance). While it runs, its
  ''' description is kept in RiskyAction.txt in the settings folder, so after a crash the file tells
  ''' what was being done. Actions nest; disposing one restores the description of the outer one.
  ''' </summary>
  Public NotInheritable Class RiskyAction
    Implements IDisposable

    Private Shared ReadOnly m_stack As New Stack(Of String)
    Private m_disposed As Boolean

    Public Sub New(ByVal description As String)
      SyncLock m_stack
        m_stack.Push(description)
        Record()
      End SyncLock
    End Sub

    ''' <summary>The description of the innermost action still running, Nothing when none runs.</summary>
    Public Shared ReadOnly Property Current As String
      Get
        SyncLock m_stack
          If m_stack.Count = 0 Then Return Nothing
          Return m_stack.Peek()
        End SyncLock
      End Get
    End Property

    Public Shared ReadOnly Property RecordFile As String
      Get
        Return Path.Combine(Folders.SettingsFolder, "RiskyAction.txt")
      End Get
    End Property

    Private Shared Sub Record()
      Try
        If m_stack.Count = 0 Then
          If File.Exists(RecordFile) Then File.Delete(RecordFile)
        Else
          File.WriteAllLines(RecordFile, m_stack.Reverse())
        End If
      Catch ex As IOException
      Catch ex As UnauthorizedAccessException
      End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If m_disposed Then Return
      m_disposed = True
      SyncLock m_stack
        If m_stack.Count > 0 Then m_stack.Pop()
        Record()
      End SyncLock
    End Sub
  End Class
End Namespace
