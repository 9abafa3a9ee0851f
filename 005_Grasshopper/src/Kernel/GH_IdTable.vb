' Maps Guids to lists of active objects. It uses the Guid hash code as the dictionary key, so
' Guids with the same hash share one bucket. Each bucket is a GH_IdCombo. It keeps the distinct
' Guids in m_ids and their object lists at the same index in m_objs. Lookups find the bucket by
' hash and then compare Guids for equality.
Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Table of IDs. Each entry contains one or more IDs.
  ''' </summary>
  Public Class GH_IdTable

    Private Class GH_IdCombo
      Public m_ids As List(Of Guid)
      Public m_objs As List(Of List(Of IGH_ActiveObject))
      Public Sub New()
        m_ids = New List(Of Guid)
        m_objs = New List(Of List(Of IGH_ActiveObject))
      End Sub
      Public Sub New(ByVal id As Guid)
        m_ids = New List(Of Guid)
        m_objs = New List(Of List(Of IGH_ActiveObject))
        m_ids.Add(id)
      End Sub
      Public Sub New(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
        m_ids = New List(Of Guid)
        m_objs = New List(Of List(Of IGH_ActiveObject))
        m_ids.Add(id)
        Dim objlist As New List(Of IGH_ActiveObject)(1)
        objlist.Add(obj)
        m_objs.Add(objlist)
      End Sub
      Public Sub New(ByVal id As Guid, ByVal objs As IEnumerable(Of IGH_ActiveObject))
        m_ids = New List(Of Guid)
        m_objs = New List(Of List(Of IGH_ActiveObject))
        m_ids.Add(id)
        m_objs.Add(New List(Of IGH_ActiveObject)(objs))
      End Sub

      ''' <summary>
      ''' When the Guid is already present, obj is added to that Guid's list unless the list already
      ''' holds it. Adding A with X, then A with X, then A with Y leaves A mapped to [X, Y]. A new
      ''' Guid gets a new slot in both lists.
      ''' </summary>
      Public Sub Add(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
        For i As Integer = 0 To m_ids.Count - 1
          If (m_ids(i) = id) Then
            If (m_objs(i).Contains(obj)) Then Return '<-- Object Already In List
            m_objs(i).Add(obj) '<--- We have found the ID that should add to this. Add object to list! 
            Return
          End If
        Next

        Dim _objs As New List(Of IGH_ActiveObject)(1)
        _objs.Add(obj) '<-- Add new, full ID + Obj entry!
        m_ids.Add(id)
        m_objs.Add(_objs)
      End Sub
    End Class

    Private m_lut As Dictionary(Of Integer, GH_IdCombo)
    Public Sub New()
      m_lut = New Dictionary(Of Integer, GH_IdCombo)
    End Sub

    Public Sub Add(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
      ' Two different Guids with equal hash codes end up in the same combo. Contains and Objects
      ' still tell them apart by comparing the full Guid.
      Dim HashCode As Integer = id.GetHashCode
      If (m_lut.ContainsKey(HashCode)) Then
        m_lut.Item(HashCode).Add(id, obj)
      Else
        Dim combo As New GH_IdCombo(id, obj)
        m_lut.Add(HashCode, combo)
      End If
    End Sub
    Public Sub Clear()
      m_lut.Clear()
    End Sub
    Public Function Contains(ByVal id As Guid) As Boolean
      Dim HashCode As Integer = id.GetHashCode
      If Not (m_lut.ContainsKey(HashCode)) Then Return False
      Dim combo As GH_IdCombo = m_lut.Item(HashCode)
      For Each _id As Guid In combo.m_ids
        If _id = id Then
          Return True
        End If
      Next
      Return False
    End Function
    Public Function Objects(ByVal id As Guid) As List(Of IGH_ActiveObject)
      Dim HashCode As Integer = id.GetHashCode
      If (m_lut.ContainsKey(HashCode)) Then
        Dim combo As GH_IdCombo = m_lut.Item(HashCode)
        For i As Integer = 0 To combo.m_ids.Count - 1
          If (combo.m_ids(i) = id) Then
            ' The internal list is returned as is. Changes the caller makes to it change the
            ' table.
            Return combo.m_objs(i)
          End If
        Next
      End If
      Return Nothing
    End Function
    Public Function AllObjects() As List(Of IGH_ActiveObject)
      ' Capacity 100 is only a starting guess. TrimExcess shrinks the list to its final size.
      Dim rc As New List(Of IGH_ActiveObject)(100)
      For Each combo As GH_IdCombo In m_lut.Values
        For Each objs As List(Of IGH_ActiveObject) In combo.m_objs
          rc.AddRange(objs)
        Next
      Next
      rc.TrimExcess()

      Return rc
    End Function

    Public ReadOnly Property IsEmpty() As Boolean
      Get
        If (m_lut Is Nothing) Then Return True
        If (m_lut.Count = 0) Then Return True
        Return False
      End Get
    End Property
    Public ReadOnly Property Count() As Integer
      Get
        Dim icount As Integer = 0
        For Each entry As KeyValuePair(Of Integer, GH_IdCombo) In m_lut
          ' Distinct IDs are counted, not objects. One ID holding three objects adds 1.
          icount += entry.Value.m_ids.Count
        Next
        Return icount
      End Get
    End Property
  End Class

End Namespace
