' Wraps a Rhino detail view as Grasshopper data that either owns its geometry or references a
' detail object in the document by id. Alongside the geometry it keeps the detail's viewport as a
' ModelDetailViewport. That viewport is filled when loading from the document, persisted by Write
' and Read, and used by CastTo for target types other than DetailView. Loading goes through an
' ObjRef owned by this instance. Setting Value, transforming or morphing clears the reference id,
' because the geometry no longer matches the document. Previews draw the outline of the detail's
' bounding box.
Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports GH_IO
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

Namespace Grasshopper.Kernel.Types
  Public Class GH_DetailView
    Inherits GH_GeometricGoo(Of Rhino.Geometry.DetailView)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_PreviewData

#Region "interfaces"
    ''' <summary>
    ''' Returns a copy of the stored ObjRef, or one built from the id alone with no document, or
    ''' Nothing when unreferenced.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Dim rc As ObjRef
      If m_objref IsNot Nothing Then
        rc = New ObjRef(m_objref)
      ElseIf Not ReferenceID = Guid.Empty Then
        rc = New ObjRef(Nothing, ReferenceID)
      Else
        rc = Nothing
      End If
      Return rc
    End Function
#End Region

#Region "Construction"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The incoming detail view is duplicated, so later changes by the caller do not reach this
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal detailView As Rhino.Geometry.DetailView)
      MyBase.New(CType(detailView.Duplicate(), Rhino.Geometry.DetailView))
    End Sub
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' Carries over a duplicated value and the id; the viewport and ObjRef start empty in the copy.
    ''' </summary>
    Public Sub New(ByVal other As GH_DetailView)
      m_value = other.m_value
      If Not (m_value Is Nothing) Then
        m_value = CType(m_value.Duplicate(), Rhino.Geometry.DetailView)
      End If
      m_ref_guid = other.m_ref_guid
    End Sub
    ''' <summary>
    ''' Stores a new ObjRef with only the document and object id of the given reference; the value
    ''' is loaded later.
    ''' </summary>
    Friend Sub New(ByVal objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub


    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateDetailView()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateDetailView()
    End Function
    Public Function DuplicateDetailView() As GH_DetailView
      Return New GH_DetailView(Me)
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatDetailViewValidity(m_value, "Detail View")
      End Get
    End Property


    Public Overrides Function ToString() As String
      Return GH_Format.FormatDetailView(Me)
    End Function


    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        If (m_value Is Nothing) Then Return Global.Rhino.Geometry.BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If (m_value Is Nothing) Then Return Global.Rhino.Geometry.BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Property Value() As Rhino.Geometry.DetailView
      Get
        Return m_value
      End Get
      Set(ByVal data As Rhino.Geometry.DetailView)
        m_value = data
        ReferenceID = Guid.Empty
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino detail view"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Detail View"
      End Get
    End Property

    ''' <summary>
    ''' Set from the document object in LoadGeometry and saved under the Viewport key; Transform and
    ''' Morph leave it unchanged.
    ''' </summary>
    Public Property Viewport As ModelDetailViewport
      Get
        Return m_viewport
      End Get
      Set(ByVal value As ModelDetailViewport)
        m_viewport = value
      End Set
    End Property
    Private m_viewport As ModelDetailViewport
    Private m_ref_guid As Guid = Guid.Empty
    Private m_objref As ObjRef


    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        ' An ObjRef for another object is disposed; setting the same id keeps it.
        m_ref_guid = value
        If (m_objref IsNot Nothing) Then
          If (m_objref.ObjectId <> m_ref_guid) Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      Dim isReferenced As Boolean = IsReferencedGeometry
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Uses the stored ObjRef when it belongs to a document, otherwise defers to the base class.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If Not m_objref?.Document Is Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function

    ''' <summary>
    ''' Only referenced data is reloaded, through a new ObjRef built from doc and the id; the result
    ''' reports whether a value is present.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Takes ownership of objRef, disposing any earlier one, then stores a duplicate of the detail
    ''' geometry. The viewport is read only after a detail view was found, since the DirectCast to
    ''' DetailViewObject needs the object to be one; on failure the previous viewport stays.
    ''' </summary>
    Private Overloads Function LoadGeometry(ByVal objRef As Rhino.DocObjects.ObjRef) As Boolean

      ' We're about to repopulate the value and the cache
      ' so clear the cache (releases reference to cached mesh)
      ClearCaches()

      ' If this is not the same objref, dispose of it and
      ' set the new objref.
      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = objRef
      End If

      Dim rhObject As Rhino.DocObjects.RhinoObject = objRef.Object

      ' A missing object or geometry that is not a detail gives Nothing through the
      ' null-conditional chain instead of an exception.
      m_value = TryCast(rhObject?.Geometry, DetailView)?.Duplicate()

      If m_value IsNot Nothing Then
        m_viewport = CType(DirectCast(rhObject, DetailViewObject).Viewport, ModelDetailViewport)
      End If
      Return (m_value IsNot Nothing)
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo

      If Not IsValid Then Return Nothing

      ' Transforms that are not similarities need the detail made deformable first; the value is
      ' then changed in place and the reference cleared.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If

      m_value.Transform(xform)
      ReferenceID = Guid.Empty

      Return Me

    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo

      If Not IsValid Then Return Nothing

      m_value.MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty

      Return Me

    End Function

    Public Overrides Function ScriptVariable() As Object
      Return m_value?.DuplicateShallow()
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then Return False

      ' When T can hold a Rhino detail view, the target gets a shallow duplicate. Any other T is
      ' offered to the viewport, and with no viewport the cast fails.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_detailview) Then
        Dim _target = m_value.DuplicateShallow()
        target = CType(CObj(_target), T)
      Else
        Return If(m_viewport?.CastTo(Of T)(target), False)
      End If
      Return True
    End Function

#End Region

#Region "I/O"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      GH_Convert.WriteCommonObject(Of Rhino.Geometry.DetailView)(writer, m_value)
      ' The viewport is written after the geometry under its own key; Read restores both in the
      ' same order.
      ModelData.Write(writer, "Viewport", m_viewport)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()
      ' A missing id leaves the data unreferenced.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If
      GH_Convert.ReadCommonObject(Of Rhino.Geometry.DetailView)(reader, m_value)
      ModelData.Read(reader, "Viewport", m_viewport)
      Return True
    End Function
#End Region

#Region "Previews"
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' GetBoundingBox(False) asks for a fast box that may be looser; with no value the box is
        ' empty.
        Return If(m_value?.GetBoundingBox(False), Global.Rhino.Geometry.BoundingBox.Empty)
      End Get
    End Property
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim bbx = ClippingBox()
      ' Five points trace the box outline in the plane z = 0, and the last repeats the first so
      ' the polyline closes. For example, a box from (0,0) to (10,5) gives (0,0), (10,0), (10,5),
      ' (0,5), (0,0).
      Dim tmp(4) As Point3d
      tmp(0) = New Point3d(bbx.Min.X, bbx.Min.Y, 0)
      tmp(1) = New Point3d(bbx.Max.X, bbx.Min.Y, 0)
      tmp(2) = New Point3d(bbx.Max.X, bbx.Max.Y, 0)
      tmp(3) = New Point3d(bbx.Min.X, bbx.Max.Y, 0)
      tmp(4) = New Point3d(bbx.Min.X, bbx.Min.Y, 0)
      args.Pipeline.DrawPolyline(tmp, args.Color, args.Thickness)
    End Sub
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
#End Region

  End Class
End Namespace
