Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Collects the messages the kernel logs while it runs, oldest first.
  ''' </summary>
  Public NotInheritable Class GH_LogServer
    Private Sub New()
    End Sub

    Private Shared ReadOnly m_log As New List(Of String)
    Private Shared ReadOnly m_lock As New Object

    ''' <summary>
    ''' Adds a message; the source names the part of the program that logs it and may be Nothing.
    ''' </summary>
    Public Shared Sub AddMessage(ByVal message As String, ByVal type As GH_RuntimeMessageType, ByVal source As String)
      If String.IsNullOrEmpty(message) Then Return
      Dim line As String = String.Format("{0:HH:mm:ss} [{1}] {2}", DateTime.Now, type, message)
      If Not String.IsNullOrEmpty(source) Then line &= " (" & source & ")"
      SyncLock m_lock
        m_log.Add(line)
      End SyncLock
    End Sub

    Public Shared ReadOnly Property MessageCount As Integer
      Get
        SyncLock m_lock
          Return m_log.Count
        End SyncLock
      End Get
    End Property

    Public Shared ReadOnly Property MessageLog(ByVal index As Integer) As String
      Get
        SyncLock m_lock
          Return m_log(index)
        End SyncLock
      End Get
    End Property
  End Class
End Namespace
