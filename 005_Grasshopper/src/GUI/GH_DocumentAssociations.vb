Namespace Grasshopper.GUI
  ''' <summary>
  ''' Remembers which definition file belongs to which host model file, kept in a text file in the
  ''' settings folder (one "model|definition" line per association).
  ''' </summary>
  Public Class GH_DocumentAssociations
    Private ReadOnly m_map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_file As String

    Public Sub New(ByVal file As String)
      m_file = file
      If String.IsNullOrEmpty(m_file) OrElse Not IO.File.Exists(m_file) Then Return
      For Each line As String In IO.File.ReadAllLines(m_file)
        Dim bar As Integer = line.IndexOf("|"c)
        If bar > 0 Then m_map(line.Substring(0, bar)) = line.Substring(bar + 1)
      Next
    End Sub

    ''' <summary>Associates a definition with a model file and stores the list.</summary>
    Public Sub Associate(ByVal modelPath As String, ByVal definitionPath As String)
      If String.IsNullOrEmpty(modelPath) OrElse String.IsNullOrEmpty(definitionPath) Then Return
      m_map(modelPath) = definitionPath
      If String.IsNullOrEmpty(m_file) Then Return
      IO.File.WriteAllLines(m_file, m_map.Select(Function(kv) kv.Key & "|" & kv.Value))
    End Sub

    ''' <summary>The definitions associated with a model file.</summary>
    Public Function Associations(ByVal modelPath As String) As List(Of String)
      Dim rc As New List(Of String)
      Dim def As String = Nothing
      If modelPath IsNot Nothing AndAlso m_map.TryGetValue(modelPath, def) Then rc.Add(def)
      Return rc
    End Function
  End Class
End Namespace
