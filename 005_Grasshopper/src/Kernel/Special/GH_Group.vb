Imports System.Drawing
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A canvas group: a named, coloured outline around a set of document objects.
  ''' </summary>
  Public Class GH_Group
    Inherits GH_DocumentObject

    ''' <summary>
    ''' Gets the component id shared by all groups.
    ''' </summary>
    Public Shared ReadOnly Property GroupID As Guid
      Get
        ' A new Guid is parsed from the same literal on every call, so every group reports the
        ' same value through ComponentGuid.
        Return New Guid("{3DAEF83F-F6F1-4566-AD94-49C8E20D8D16}")
      End Get
    End Property

    ''' <summary>
    ''' Instance ids of the grouped objects, in the order they were added. AddObject keeps
    ''' duplicates out, and Read refills the list from the file.
    ''' </summary>
    Private ReadOnly m_ids As New List(Of Guid)
    ''' <summary>
    ''' An alpha of 150 out of 255 makes the default group colour partly see-through.
    ''' </summary>
    Private m_colour As Color = Color.FromArgb(150, 170, 135, 226)
    Private m_border As GH_GroupBorder = GH_GroupBorder.Box

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Group", "Group", "A group of Grasshopper objects", "Params", "Util"))
      NickName = String.Empty
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_GroupAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return GroupID
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Group_24x24
      End Get
    End Property

#Region "content"
    ''' <summary>
    ''' Gets the instance ids of the grouped objects.
    ''' </summary>
    Public ReadOnly Property ObjectIDs As List(Of Guid)
      Get
        Return m_ids
      End Get
    End Property

    Public Sub AddObject(id As Guid)
      ' Adding an id that is already present changes nothing and does not expire the outline.
      If m_ids.Contains(id) Then Return
      m_ids.Add(id)
      ExpireCaches()
    End Sub
    Public Sub RemoveObject(id As Guid)
      ' List.Remove returns False for an id that is not in the list, so the layout is expired only
      ' when something was actually removed.
      If m_ids.Remove(id) Then ExpireCaches()
    End Sub

    ''' <summary>
    ''' Gets the grouped objects that can be found in the document of this group.
    ''' </summary>
    Public Function Objects() As List(Of IGH_DocumentObject)
      Dim list As New List(Of IGH_DocumentObject)
      ' Without a document no id can be resolved, so the result is an empty list.
      Dim doc As GH_Document = OnPingDocument()
      If doc Is Nothing Then Return list
      For Each id As Guid In m_ids
        Dim obj As IGH_DocumentObject = doc.FindObject(id, True)
        ' Ids whose object cannot be found are skipped here but stay in m_ids, so Write still
        ' saves them.
        If obj IsNot Nothing Then list.Add(obj)
      Next
      Return list
    End Function

    ''' <summary>
    ''' Gets the canvas boxes of the grouped objects.
    ''' </summary>
    Public Function ContentBoxes() As List(Of RectangleF)
      Dim boxes As New List(Of RectangleF)
      For Each obj As IGH_DocumentObject In Objects()
        ' An object without attributes has no canvas box, so it adds nothing to the outline.
        If obj.Attributes Is Nothing Then Continue For
        boxes.Add(obj.Attributes.Bounds)
      Next
      Return boxes
    End Function

    ''' <summary>
    ''' Discards the cached outline so it is rebuilt from the current content.
    ''' </summary>
    Public Sub ExpireCaches()
      ' Before CreateAttributes has run there is no layout to discard, so this does nothing.
      If m_attributes IsNot Nothing Then m_attributes.ExpireLayout()
    End Sub
#End Region

#Region "appearance"
    Public Property Colour As Color
      Get
        Return m_colour
      End Get
      Set(value As Color)
        m_colour = value
      End Set
    End Property
    Public Property Border As GH_GroupBorder
      Get
        Return m_border
      End Get
      Set(value As GH_GroupBorder)
        m_border = value
        ' A different border shape needs a new outline, so the cached layout is dropped.
        ExpireCaches()
      End Set
    End Property
#End Region

#Region "serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetDrawingColor("Colour", m_colour)
      writer.SetInt32("Border", CInt(m_border))
      ' ID_Count is written first so that Read knows how many indexed ID entries follow. Each id
      ' is stored under the key "ID" with its list index.
      writer.SetInt32("ID_Count", m_ids.Count)
      For i As Integer = 0 To m_ids.Count - 1
        writer.SetGuid("ID", i, m_ids(i))
      Next
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' A missing Colour entry keeps the current colour, while a missing Border entry falls back
      ' to Box.
      Dim colour As Color = m_colour
      If reader.TryGetDrawingColor("Colour", colour) Then m_colour = colour
      Dim border As Integer = CInt(GH_GroupBorder.Box)
      reader.TryGetInt32("Border", border)
      m_border = CType(border, GH_GroupBorder)
      ' The list is cleared so that ids from earlier content do not mix with the ones in the file.
      ' A missing ID_Count leaves the group empty.
      m_ids.Clear()
      Dim count As Integer = 0
      reader.TryGetInt32("ID_Count", count)
      For i As Integer = 0 To count - 1
        ' GetGuid is not a Try call, so every index from 0 to ID_Count minus 1 must be present in
        ' the file.
        m_ids.Add(reader.GetGuid("ID", i))
      Next
      ' The new ids change the outline, so the layout is expired before the base data is read.
      ExpireCaches()
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class
End Namespace
