Namespace Grasshopper.GUI.MRU
  ''' <summary>
  ''' Keeps the list of recently opened and saved files, newest last, in a text file in the
  ''' settings folder (one "ticks|path" line per record).
  ''' </summary>
  Public Class GH_MRU_Server
    Private ReadOnly m_records As New List(Of GH_MRU_Entry)
    Private ReadOnly m_file As String
    Private Shared m_visible As Integer = 10

    Public Shared Event VisibleRecordCountChanged(ByVal count As Integer)
    Public Shared Event MRURecordCountChanged(ByVal server As GH_MRU_Server, ByVal count As Integer)

    Public Sub New(ByVal file As String)
      m_file = file
      ReadList()
    End Sub

    ''' <summary>Number of records shown in menus and timelines.</summary>
    Public Shared Property VisibleRecords As Integer
      Get
        Return m_visible
      End Get
      Set(ByVal value As Integer)
        If value = m_visible Then Return
        m_visible = Math.Max(0, value)
        RaiseEvent VisibleRecordCountChanged(m_visible)
      End Set
    End Property

    Public ReadOnly Property Records As List(Of GH_MRU_Entry)
      Get
        Return m_records
      End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
      Get
        Return m_records.Count
      End Get
    End Property

    ''' <summary>Adds a record for the path, replacing an older record of the same path.</summary>
    Public Sub AppendRecentFileRecord(ByVal fileDate As DateTime, ByVal path As String)
      If String.IsNullOrEmpty(path) Then Return
      m_records.RemoveAll(Function(r) String.Equals(r.FilePath, path, StringComparison.OrdinalIgnoreCase))
      m_records.Add(New GH_MRU_Entry(fileDate, path))
      m_records.Sort()
      RaiseEvent MRURecordCountChanged(Me, m_records.Count)
    End Sub

    ''' <summary>Removes the records whose files no longer exist.</summary>
    Public Sub ClearMissingRecords()
      If m_records.RemoveAll(Function(r) Not IO.File.Exists(r.FilePath)) > 0 Then RaiseEvent MRURecordCountChanged(Me, m_records.Count)
    End Sub

    Public Sub Clear()
      m_records.Clear()
      RaiseEvent MRURecordCountChanged(Me, 0)
    End Sub

    Public Sub ReadList()
      m_records.Clear()
      If String.IsNullOrEmpty(m_file) OrElse Not IO.File.Exists(m_file) Then Return
      For Each line As String In IO.File.ReadAllLines(m_file)
        Dim bar As Integer = line.IndexOf("|"c)
        Dim ticks As Long
        If bar > 0 AndAlso Long.TryParse(line.Substring(0, bar), ticks) Then m_records.Add(New GH_MRU_Entry(New DateTime(ticks), line.Substring(bar + 1)))
      Next
      m_records.Sort()
    End Sub

    Public Sub WriteList()
      If String.IsNullOrEmpty(m_file) Then Return
      IO.File.WriteAllLines(m_file, m_records.Select(Function(r) r.FileDate.Ticks.ToString() & "|" & r.FilePath))
    End Sub
  End Class
End Namespace
