' Wraps a Rhino text dot as Grasshopper geometry that is either held locally or referenced in a
' Rhino model by object id. A referenced dot keeps the id in m_ref_guid and, in a headless
' document, also keeps a private ObjRef copy. LoadGeometry resolves the geometry through that
' ObjRef first and through the document second, and ClearCaches drops only referenced geometry so
' it can be reloaded later. Any change to the geometry through Value, Transform or Morph clears
' the reference id, which turns the dot into local data. Write and Read persist both the id and
' the serialized dot, and Read reloads referenced geometry afterwards.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System

Namespace Grasshopper.Rhinoceros.Drafting
  Public Class GH_TextDot
    Inherits GH_GeometricGoo(Of Geometry.TextDot)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' Id of the referenced model object; Guid.Empty means the dot is not tied to the model.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Cached object reference, set only by the ObjRef constructor for headless documents; the
    ''' ReferenceID setter disposes it once the id moves to another object.
    ''' </summary>
    Private m_objref As ObjRef

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal textDot As Geometry.TextDot)
      ' The argument is duplicated so later edits to the caller's dot don't reach this wrapper; it
      ' must not be Nothing because Duplicate is called on it.
      MyBase.New(DirectCast(textDot.Duplicate(), Geometry.TextDot))
    End Sub
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' Deep copy: the dot is duplicated and the reference id is shared, but the cached ObjRef is
    ''' not carried over, so the copy resolves its geometry through the document by id.
    ''' </summary>
    Public Sub New(ByVal other As GH_TextDot)
      m_value = other.m_value
      If (Not m_value Is Nothing) Then
        m_value = DirectCast(m_value.Duplicate(), Geometry.TextDot)
      End If
      m_ref_guid = other.m_ref_guid
    End Sub
    Friend Sub New(objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      Dim rhinoObject = objectReference.[Object]()
      'If we are running in a headless Rhino.Runtime.HostUtils.RunningInRhino()==false and the ObjRef is from the current Rhino model,
      'then we can/should store a copy of the geometry locally so it is available after the headless operation
      If rhinoObject IsNot Nothing AndAlso rhinoObject.Document.IsHeadless Then
        m_objref = New ObjRef(rhinoObject)
      End If
    End Sub
#End Region

#Region "IGH_GeometricGooWithObjref implementation"
    ''' <summary>
    ''' Hands out a new ObjRef rather than the cached one, so callers can dispose theirs without
    ''' affecting this object. Without a cache, a referenced dot gets an ObjRef built from its id
    ''' alone and no document, and an unreferenced one gets Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      End If

      If Me.ReferenceID <> Guid.Empty Then
        'ObjRef from Rhino via doc/guid
        Return New ObjRef(CType(Nothing, RhinoDoc), Me.ReferenceID)
      End If
      Return Nothing
    End Function
#End Region

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateTextDot()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateTextDot()
    End Function

    Public Function DuplicateTextDot() As GH_TextDot
      Return New GH_TextDot(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False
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
        If m_value Is Nothing Then
          Return BoundingBox.Empty
        Else
          Return m_value.GetBoundingBox(True)
        End If
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' Assigning a dot stores it as given, without duplicating it, and clears the reference id, so
    ''' the value is treated as local geometry from then on.
    ''' </summary>
    Public Overrides Property Value As Geometry.TextDot
      Get
        Return m_value
      End Get
      Set(value As Geometry.TextDot)
        m_value = value
        Me.ReferenceID = Guid.Empty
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

    ''' <summary>
    ''' Changing the id keeps the cached ObjRef only when it already points at the new id; for
    ''' example, setting Guid.Empty after a transform disposes a cache that points at a real object.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(Value As Guid)
        m_ref_guid = Value
        'setting the reference invalidates any existing objref
        If m_objref IsNot Nothing Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property
    ''' <summary>
    ''' Only referenced geometry is dropped, because LoadGeometry can rebuild it; local dots have no
    ''' other source and are kept.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      'Leave m_objref and m_ref_guid alone, but dispose of the baked geometry
      If IsReferencedGeometry Then
        m_value = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        'Overridden IsGeometryLoaded() implementations must return true if geometry has been loaded from a referenced model
        Return m_value IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Fills m_value from the model object through GH_Convert.ToGHTextDot, with this instance as
    ''' the target. Returns False when neither the cached ObjRef nor the document lookup by
    ''' ReferenceID finds an object. doc is dereferenced whenever the cache yields nothing, so it
    ''' must not be Nothing in that case.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      Dim obj As RhinoObject = Nothing
      'Try ObjRef first - will have usable value if this is a headless operation under Rhino.Runtime.HostUtils.RunningInRhino()==false 
      If m_objref IsNot Nothing Then obj = m_objref.[Object]()
      If obj Is Nothing Then
        'Try non-headless Rhino lookup via guid through the doc
        obj = doc.Objects.Find(Me.ReferenceID)
      End If
      If obj Is Nothing Then
        Return False
      End If
      Return GH_Convert.ToGHTextDot(obj.Geometry, GH_Conversion.Both, Me)
    End Function

    Public Function MakeDeformable() As Boolean
      If (m_value Is Nothing) Then Return False
      If (Not m_value.IsDeformable) Then
      End If
      Return True
    End Function

    ''' <summary>
    ''' Transforms the wrapped dot in place and returns this same instance, not a copy; invalid data
    ''' returns Nothing and is left untouched. Clearing the id afterwards keeps a reload from
    ''' replacing the moved dot with the original model object.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then MakeDeformable()
      m_value.Transform(xform)
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

    ''' <summary>
    ''' Same in-place pattern as Transform, but driven by a space morph, which is applied whatever
    ''' its kind.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      MakeDeformable()
      xmorph.Morph(DirectCast(m_value, GeometryBase))
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHTextDot(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' A request for the text dot type, or for any type it is assignable to such as Object, gets a
    ''' shallow duplicate. A request for GH_Point gets the dot's location wrapped as a GH_Point. The
    ''' text dot branch is checked first, so an Object target receives the dot and not a point.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_textdot) Then
        If (m_value Is Nothing) Then Return False
        Dim obj As Object = m_value.DuplicateShallow()
        target = DirectCast(obj, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        If m_value Is Nothing Then Return False
        Dim obj As Object = New GH_Point(m_value.Point)
        target = DirectCast(obj, T)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function

    ''' <summary>
    ''' Always writes RefID, even when it is Guid.Empty; ON_Data is added only when a dot is set and
    ''' it serializes to a byte array.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.m_ref_guid)
      If m_value IsNot Nothing Then
        Dim data = GH_Convert.CommonObjectToByteArray(m_value)
        If data IsNot Nothing Then writer.SetByteArray("ON_Data", data)
      End If
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Both fields are reset first so that values from an earlier state don't survive a read that
      ' lacks ON_Data.
      Me.m_ref_guid = System.Guid.Empty
      m_value = Nothing
      Me.m_ref_guid = reader.GetGuid("RefID")
      If (reader.ItemExists("ON_Data")) Then
        Dim data = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Geometry.TextDot)(data)
      End If
      ' Referenced data then tries to replace the stored bytes with the current model geometry;
      ' Read returns True whatever that load yields.
      If Me.ReferenceID <> Guid.Empty Then
        Me.LoadGeometry()
      End If
      Return True
    End Function

#Region "IGH_BakeAwareData implementation"
    Public Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      ' A missing dot never bakes, and an invalid dot bakes only when the user agrees through the
      ' central settings prompt.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("text dot") Then Return False

      ' Bake guts overload
      obj_guid = doc.Objects.AddTextDot(m_value, att)
      Return True
    End Function
#End Region

#Region "IGH_PreviewData implementation"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'Not used
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (m_value Is Nothing) Then Return
      Dim display_color = args.Color
      ' The preview colour fills the dot and draws its border, and the text is drawn in white.
      args.Pipeline.DrawDot(m_value, display_color, System.Drawing.Color.White, display_color)
    End Sub
#End Region
  End Class
End Namespace
