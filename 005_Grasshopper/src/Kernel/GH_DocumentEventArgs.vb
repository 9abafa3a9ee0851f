' Provides event arguments that carry either one document object or many. Each kind can flatten
' its objects' attribute hierarchies into a new list through AppendToAttributeTree.
Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' GH_DocumentObjectEventArgs is used to transport the objects that are about to be modified.
  ''' </summary>
  Public Class GH_DocumentObjectEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' May be Nothing; Attributes handles that case.
    ''' </summary>
    Private m_object As IGH_DocumentObject
    Public Sub New(ByVal obj As IGH_DocumentObject)
      m_object = obj
    End Sub

    ''' <summary>
    ''' Gets the component that is about to be modified.
    ''' </summary>
    Public ReadOnly Property [Object]() As IGH_DocumentObject
      Get
        Return m_object
      End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every access. The list is empty when there is no object or the object
    ''' has no attributes.
    ''' </summary>
    Public ReadOnly Property Attributes() As List(Of Kernel.IGH_Attributes)
      Get
        Dim att As New List(Of Kernel.IGH_Attributes)
        If (m_object Is Nothing) Then Return att
        If (m_object.Attributes Is Nothing) Then Return att

        m_object.Attributes.AppendToAttributeTree(att)
        Return att
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Copies the references from the given sequence at construction, so later changes to the
  ''' caller's collection do not show here. Nothing gives zero objects.
  ''' </summary>
  Public Class GH_DocumentMultiObjectEventArgs
    Inherits EventArgs
    Private m_objects As New List(Of IGH_DocumentObject)

    Public Sub New(ByVal objs As IEnumerable(Of IGH_DocumentObject))
      If (objs IsNot Nothing) Then m_objects.AddRange(objs)
    End Sub

    Public ReadOnly Property ObjectCount As Integer
      Get
        Return m_objects.Count
      End Get
    End Property
    ''' <summary>
    ''' Indexes the copied list directly, so an index outside 0 to ObjectCount - 1 throws.
    ''' </summary>
    Default Public ReadOnly Property [Object](ByVal index As Integer) As IGH_DocumentObject
      Get
        Return m_objects(index)
      End Get
    End Property

    Public ReadOnly Property Attributes() As List(Of Kernel.IGH_Attributes)
      Get
        Dim att As New List(Of Kernel.IGH_Attributes)
        If (m_objects Is Nothing) Then Return att

        ' Null objects and objects without attributes are skipped. Results follow the object
        ' order, and each object's tree is appended after the previous one.
        For Each o As IGH_DocumentObject In m_objects
          If (o Is Nothing) Then Continue For
          If (o.Attributes Is Nothing) Then Continue For
          o.Attributes.AppendToAttributeTree(att)
        Next

        Return att
      End Get
    End Property
  End Class

End Namespace
