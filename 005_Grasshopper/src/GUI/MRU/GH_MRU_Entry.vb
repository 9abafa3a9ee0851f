' Holds one recent-file record: a path and a date, ordered by date alone. The display name is an
' explicit value if one was set, and otherwise the last part of the path.
Namespace Grasshopper.GUI.MRU
Public Class GH_MRU_Entry
  Implements IComparable(Of GH_MRU_Entry)

  Public Sub New(ByVal new_date As DateTime, ByVal new_path As String)
    m_date = new_date
    m_path = new_path
  End Sub

  Private m_date As DateTime
  Private m_path As String

  Public Property FileDate() As DateTime
    Get
      Return m_date
    End Get
    Set(ByVal value As DateTime)
      m_date = value
    End Set
  End Property

  Public Property FilePath() As String
    Get
      Return m_path
    End Get
    Set(ByVal value As String)
      m_path = value
    End Set
  End Property

  Private m_name As String

  Public Property FileName() As String
    Get
      ' An explicit name wins; setting it back to Nothing brings back the name taken from the
      ' path.
      If (m_name Is Nothing) Then
        If (m_path Is Nothing) Then
          Return String.Empty
        Else
          ' For example, a path ending in "\models\part.gh" gives "part.gh".
          Return System.IO.Path.GetFileName(m_path)
        End If
      Else
        Return m_name
      End If
    End Get
    Set(ByVal value As String)
      m_name = value
    End Set
  End Property

  Public Function CompareTo(ByVal other As GH_MRU_Entry) As Integer Implements IComparable(Of GH_MRU_Entry).CompareTo
    ' Nothing sorts before any entry; entries with equal dates compare as equal whatever their
    ' paths, and a sort puts the oldest first.
    If (other Is Nothing) Then Return 1
    Return m_date.CompareTo(other.m_date)
  End Function
End Class
End Namespace
