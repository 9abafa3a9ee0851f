' Collects distinct paths in a sorted dictionary used as a set, optionally adding each path's
' chain of culled ancestors. AllPaths returns them ordered by PathLengthComparer, and GrowTree
' roots its tree at element 0 of such a list.
Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Data


  Public Class EH_TreeBuilder

    Protected m_set As SortedDictionary(Of EH_Path, Boolean)
    Public Sub New()
      m_set = New SortedDictionary(Of EH_Path, Boolean)
    End Sub
    Public Sub AddPath(ByVal p As EH_Path)
      If m_set.ContainsKey(p) Then Return
      m_set.Add(p, True)
    End Sub
    Public Sub AddPathRecursive(ByVal p As EH_Path)
      ' Recursion stops at the first path already in the set, or after adding a zero-length path.
      If m_set.ContainsKey(p) Then Return
      m_set.Add(p, True)
      If p.Length > 0 Then
        p = p.CullElement()
        AddPathRecursive(p)
      End If
    End Sub
    Public ReadOnly Property AllPaths() As List(Of EH_Path)
      Get
        Dim L As New List(Of EH_Path)(m_set.Count)
        L.AddRange(m_set.Keys)
        Dim C As New EH_Path.PathLengthComparer
        L.Sort(C)
        Return L
      End Get
    End Property

  End Class

End Namespace
