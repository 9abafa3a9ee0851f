' Wraps a Rhino DetailView as Grasshopper geometric data. The data either holds its own copy of
' the view or refers to a document object through a Guid and an optional ObjRef. The ReferenceID
' setter keeps the ObjRef only while it points at the same id. LoadGeometry resolves the reference
' through the ObjRef first and otherwise through the document's object table. Setting Value,
' Transform and Morph all change the held view and then clear the id, so the data stops being a
' reference. Write stores the id and the serialized view, and Read restores both and reloads from
' the reference when an id was stored.
#Region "Using statements"

Imports System

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.RhinoApp
Imports Rhino.Runtime
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Kernel.Undo.Actions

Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Display.Params
#End Region


Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a real Rhino document DetailView.
  ''' </summary>
  Public Class GH_ModelDetailView
    Inherits GH_GeometricGoo(Of DetailView)
    Implements IGH_GeometricGooWithObjRef

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Construct a new DetailView Goo from a Rhino DetailView.
    ''' </summary>
    Public Sub New(ByVal detailView As DetailView)
      ' The incoming view is duplicated so this goo never shares the caller's instance; a Nothing
      ' argument fails at the Duplicate call.
      MyBase.New(DirectCast(detailView.Duplicate, DetailView))
    End Sub

    ''' <summary>
    ''' Construct an Object Reference DetailView from a Guid.
    ''' </summary>
    ''' <param name="ref_guid">Guid to construct from.</param>
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub

    'Special copy constructor
    Public Sub New(ByVal other As GH_ModelDetailView)
      ' Each part is copied independently: the view is duplicated when present, the Guid is copied
      ' by value, and a fresh ObjRef wraps the other one's ObjRef.
      m_value = other.m_value
      If m_value IsNot Nothing Then m_value = DirectCast(m_value.Duplicate, DetailView)
      m_ref_guid = other.m_ref_guid
      If other.m_objref IsNot Nothing Then m_objref = New ObjRef(other.m_objref)
    End Sub

    'Implement IGH_GeometricGooWithObjRef interface
    Private m_objref As ObjRef

    Friend Sub New(ByVal objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      Dim obj As RhinoObject = objectReference.Object()
      ' An ObjRef is kept only for objects living in a headless document; for any other object
      ' only the Guid is stored and lookups later go through a RhinoDoc.
      If obj IsNot Nothing AndAlso obj.Document.IsHeadless Then m_objref = New ObjRef(obj)
    End Sub
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' A new ObjRef is handed out each time, so callers never get the stored instance; without an
      ' ObjRef but with an id, one is built from the Guid alone with no document; with neither,
      ' Nothing is returned.
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> System.Guid.Empty Then
        Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Both duplicate paths go through the copy constructor, so they copy the view, the id and the
    ''' ObjRef alike.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateDetailView
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateDetailView
    End Function
    Public Function DuplicateDetailView() As GH_ModelDetailView
      Return New GH_ModelDetailView(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatDetailViewValidity(m_value, "Detail View")
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatDetailView(Me)
    End Function
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        ' Passing True asks for an accurate box rather than a quick estimate.
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

#Region "Cleaning"
    'Misunderstanding led to confusion about Value being returned as
    'a duplicate or reference.  Since DetailViews are not large objects,
    'devs might expect to be able to use Value allowing references to
    'be set to null and alter the object in Grasshopper.
    Public Overrides Property Value As DetailView
      Get
        Return m_value
      End Get
      Set(ByVal Value As DetailView)
        ' Assigning a view detaches the goo from any referenced object, and through the
        ' ReferenceID setter this also disposes an ObjRef whose id no longer matches.
        m_value = Value
        ReferenceID = System.Guid.Empty
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino detail view"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Detail View"
      End Get
    End Property
#End Region

#Region "Preview"
#End Region

#Region "Referencing"

    Private m_ref_guid As Guid = Guid.Empty
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        m_ref_guid = value
        ' The ObjRef survives only while its ObjectId equals the new id. For example, setting
        ' Guid.Empty on a goo referencing a real object disposes and drops its ObjRef.
        If m_objref IsNot Nothing Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      'Do not clear the referenced caches automatically
      If IsReferencedGeometry Then
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        ' This reports True for any held view, whether it came from a reference or is local.
        If m_value Is Nothing Then Return False
        Return True
      End Get
    End Property
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      ' Only referenced goo, or goo carrying an ObjRef, looks the object up again; local goo just
      ' reports whether it holds a view.
      If IsReferencedGeometry OrElse m_objref IsNot Nothing Then
        ClearCaches()
        ' The ObjRef's object takes priority; only when it yields Nothing is ReferenceID looked up
        ' in doc, which then must not be Nothing.
        Dim rhinoObject As RhinoObject = If(m_objref?.Object(), doc.Objects.FindId(ReferenceID))

        ' A missing object or an object of another kind falls through to the final False and
        ' leaves the current value in place.
        If TypeOf rhinoObject Is DetailViewObject Then
          Dim detailView = DirectCast(rhinoObject.Geometry, DetailView)
          If detailView Is Nothing Then Return False

          ' The view is taken as returned by the object's Geometry property, without calling
          ' Duplicate.
          m_value = detailView
          Return True
        End If
      Else
        Return IsGeometryLoaded
      End If
      Return False
    End Function
#End Region

#Region "Transformations"
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If IsValid = False Then Return Nothing
      ' Only similarity transforms are applied. A uniform scale by 2 passes, but scaling X by 2
      ' and Y by 1 returns Nothing and leaves the view unchanged.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then Return Nothing

      ' The view is changed in place and Me is returned rather than a copy, so callers that need
      ' the original must duplicate first.
      m_value.Transform(xform)
      ReferenceID = Guid.Empty
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If Not m_value.IsDeformable Then Return Nothing
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      Return Me
    End Function
#End Region

#Region "User interface"

    Public Overrides Function ScriptVariable() As Object
      Dim dup = m_value
      If dup Is Nothing Then Return Nothing
      ' Scripts receive a shallow duplicate of the held view rather than the instance itself.
      Return dup.DuplicateShallow()
    End Function

#End Region

#Region "Serialization"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The id is always written, even when empty, while ON_Data is written only when a view
      ' exists and serialization produced bytes.
      writer.SetGuid("RefID", m_ref_guid)
      If m_value IsNot Nothing Then
        Dim bytes() As Byte = GH_Convert.CommonObjectToByteArray(m_value)
        If bytes IsNot Nothing Then
          writer.SetByteArray("ON_Data", bytes)
        End If
      End If
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()
      ' State is reset first so nothing from before the read survives when the archive lacks
      ' ON_Data.
      m_ref_guid = System.Guid.Empty
      m_value = Nothing
      m_ref_guid = reader.GetGuid("RefID")

      If reader.ItemExists("ON_Data") Then
        Dim bytes() As Byte = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of DetailView)(bytes)
      End If

      ' When an id was stored, the inherited parameterless LoadGeometry overload runs, and its
      ' result is ignored because Read returns True either way.
      If ReferenceID <> Guid.Empty Then LoadGeometry()
      Return True
    End Function
#End Region
  End Class
End Namespace
