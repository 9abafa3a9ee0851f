' Wraps a Rhino TextDot as Grasshopper geometry that either owns its dot or refers to a document
' object by id. m_ref_guid names the referenced object, and m_objref optionally caches an ObjRef,
' created only for objects in headless documents. The ReferenceID setter drops that cache once the
' id no longer matches it. Setting Value, Transform and Morph all clear the reference id, because
' the dot then differs from the document object. LoadGeometry and ClearCaches fetch again or drop
' the geometry of referenced dots, and Write and Read persist the id plus the dot's serialized
' bytes.
Option Strict On
Option Explicit On

Imports System.Drawing

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Runtime
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents a Grasshopper special variant of Rhino.Geometry.TextDot.
''' </summary>
Public Class GH_TextDot
  Inherits GH_GeometricGoo(Of TextDot)
  Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef

  Private m_ref_guid As Guid = Guid.Empty
  Private m_objref As ObjRef

#Region "Constructors"
  Public Sub New()
  End Sub

  Public Sub New(textDot As TextDot)
    MyBase.New(textDot)
  End Sub

  Public Sub New(ref_guid As Guid)
    m_ref_guid = ref_guid
  End Sub

  ''' <summary>
  ''' The dot is duplicated, so transforming the copy leaves the original untouched. The cached
  ''' ObjRef is not carried over.
  ''' </summary>
  Public Sub New(other As GH_TextDot)
    m_value = other.m_value
    If m_value IsNot Nothing Then
      m_value = CType(m_value.Duplicate(), TextDot)
    End If
    m_ref_guid = other.m_ref_guid
  End Sub

  Friend Sub New(objectReference As ObjRef)
    m_ref_guid = objectReference.ObjectId
    Dim rh_object = objectReference.Object()
    ' The ObjRef is cached only for an object in a headless document. For other documents only the
    ' id is kept and looked up when needed.
    If rh_object IsNot Nothing AndAlso rh_object.Document.IsHeadless Then
      m_objref = New ObjRef(rh_object)
    End If
  End Sub
#End Region

#Region "IGH_GeometricGooWithObjRef Implementation"
  Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
    ' A new ObjRef is returned, so the caller never receives the cached instance itself.
    If m_objref IsNot Nothing Then
      Return New ObjRef(m_objref)
    End If

    If ReferenceID <> Guid.Empty Then
      ' With no cache, an ObjRef is built from the id alone, with no document.
      Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
    End If

    Return Nothing
  End Function
#End Region

#Region "Duplication"
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateTextDot()
  End Function

  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateTextDot()
  End Function

  Public Function DuplicateTextDot() As GH_TextDot
    Return New GH_TextDot(Me)
  End Function
#End Region

#Region "Validation and Bounding Box"
  Public Overrides ReadOnly Property IsValid As Boolean
    Get
      If m_value Is Nothing Then Return False
      Return m_value.IsValid
    End Get
  End Property

  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      Return GH_Format.FormatTextDotValidity(m_value, "Text Dot")
    End Get
  End Property

  Public Overrides ReadOnly Property Boundingbox As BoundingBox
    Get
      If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
      Return m_value.GetBoundingBox(True)
    End Get
  End Property

  Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
    If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
    Return m_value.GetBoundingBox(xform)
  End Function
#End Region

#Region "Value Property and Casting"
  Public Overrides Property Value As TextDot
    Get
      Return m_value
    End Get
    Set(value As TextDot)
      ' New geometry no longer matches any document object, so the reference id is cleared, which
      ' also drops the cached ObjRef.
      m_value = value
      ReferenceID = Guid.Empty
    End Set
  End Property

  Public Overrides ReadOnly Property TypeDescription As String
    Get
      Return "Rhino text dot"
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName As String
    Get
      Return "Text Dot"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return GH_Format.FormatTextDot(Me)
  End Function
#End Region

#Region "Reference ID"
  Public Overrides Property ReferenceID As Guid
    Get
      Return m_ref_guid
    End Get
    Set(value As Guid)
      m_ref_guid = value
      ' A cache for a different object is disposed so it cannot serve the new id; setting the same
      ' id keeps it.
      If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
        m_objref.Dispose()
        m_objref = Nothing
      End If
    End Set
  End Property

  ''' <summary> Clears the cached geometry of referenced objects. </summary>
  Public Overrides Sub ClearCaches()
    ' Only referenced dots drop their geometry here; LoadGeometry can fetch it again from the
    ' document.
    If IsReferencedGeometry Then
      m_value = Nothing
    End If
  End Sub

  ''' <summary> Returns true if this type has physical geometry data. </summary>
  Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
    Get
      Return m_value IsNot Nothing
    End Get
  End Property

  Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
    ' The cached ObjRef's object is tried first, falling back to a search of doc by id. The object
    ' found is converted back into this instance.
    Dim rh_object = If(m_objref Is Nothing, Nothing, m_objref.[Object]())
    If rh_object Is Nothing Then
      rh_object = doc.Objects.Find(ReferenceID)
    End If
    If rh_object Is Nothing Then Return False
    Return GH_Convert.ToGHTextDot(rh_object.Geometry, GH_Conversion.Secondary, Me)
  End Function
#End Region

#Region "Morphing"
  Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
    If Not IsValid Then Return Nothing

    ' MakeDeformable is called only for transforms that are not similarities, such as a
    ' non-uniform scale; a move or rotation is applied as it is.
    If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
      m_value.MakeDeformable()
    End If
    m_value.Transform(xform)

    ' The dot is changed in place and returned. It no longer matches the document object, so the
    ' reference is cleared.
    ReferenceID = Guid.Empty
    Return Me
  End Function

  Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
    If Not IsValid Then Return Nothing

    ' Space morphs are always applied to a deformable dot.
    m_value.MakeDeformable()
    xmorph.Morph(m_value)
    ReferenceID = Guid.Empty
    Return Me
  End Function
#End Region

#Region "IO Methods Implementation"
  Public Overrides Function CastFrom(source As Object) As Boolean
    Return GH_Convert.ToGHTextDot(source, GH_Conversion.Secondary, Me)
  End Function

  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' A TextDot target gets a shallow duplicate rather than the stored instance.
    If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_textdot) Then
      If m_value Is Nothing Then Return False

      Dim rdot As Object = m_value.DuplicateShallow()
      target = DirectCast(rdot, T)
      Return True
    End If

    ' A point target receives the dot's anchor point. All other targets fail without consulting
    ' the base class.
    If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
      If m_value Is Nothing Then Return False

      Dim m_pt = New GH_Point(m_value.Point)
      target = DirectCast(CType(m_pt, Object), T)
      Return True
    End If

    Return False
  End Function

  Public Overrides Function ScriptVariable() As Object
    If m_value Is Nothing Then Return Nothing
    Return m_value.DuplicateShallow()

  End Function

  ''' <summary>
  ''' Called when Grasshopper needs to persist this geometry.
  ''' </summary>
  ''' <param name="writer">Serialization writer to persist data members with.</param>
  Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' The reference id is written even when empty, while the dot bytes are written only when a dot
    ' exists and serializes.
    writer.SetGuid("RefID", m_ref_guid)
    If m_value IsNot Nothing Then
      Dim bytes = GH_Convert.CommonObjectToByteArray(m_value)
      If bytes IsNot Nothing Then
        writer.SetByteArray("ON_Data", bytes)
      End If
    End If
    Return True
  End Function

  Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' State is reset first, so a missing ON_Data entry leaves no dot from earlier.
    m_ref_guid = Guid.Empty
    m_value = Nothing
    m_ref_guid = reader.GetGuid("RefID")
    If reader.ItemExists("ON_Data") Then
      Dim bytes = reader.GetByteArray("ON_Data")
      m_value = GH_Convert.ByteArrayToCommonObject(Of TextDot)(bytes)
    End If
    ' When a non-empty reference id was read, the parameterless LoadGeometry overload is called
    ' after any embedded bytes have been read.
    If ReferenceID <> Guid.Empty Then
      LoadGeometry()
    End If

    Return True
  End Function
#End Region ' IO Methods Implementation

#Region "IGH_BakeAwareData Implementation"
  Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    If m_value Is Nothing Then Return False

    ' An invalid dot is baked only if the user agrees through CentralSettings.
    If Not IsValid Then
      If Not CentralSettings.UserOkayWithBakingInvalidObject("text dot") Then Return False
    End If

    ' The new object's id is returned through obj_guid, and the method reports success once
    ' AddTextDot has been called.
    obj_guid = doc.Objects.AddTextDot(m_value, att)
    Return True
  End Function
#End Region ' IGH_BakeAwareData Implementation


#Region "IGH_PreviewData Implementation"

  ' Property that returns the bounding box
  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      Return Boundingbox
    End Get
  End Property

  Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    ' Meshes are not drawn for this datatype
  End Sub

  Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    If m_value Is Nothing Then Return

    Dim col As Color = args.Color
    ' Dark fills get white text and light fills get black text, with a black border in both cases.
    ' Pure red, for example, has brightness 0.5 and so gets white text.
    If col.GetBrightness() <= 0.5 Then
      args.Pipeline.DrawDot(m_value, col, Color.White, Color.Black)
    Else
      args.Pipeline.DrawDot(m_value, col, Color.Black, Color.Black)
    End If
  End Sub
#End Region ' IGH_PreviewData Implementation

End Class 'GH_TextDot
End Namespace
