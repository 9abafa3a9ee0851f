' Wraps a Rhino Light so it can travel through Grasshopper as geometric data, either as a local
' copy or as a reference to a light object in a Rhino document. A reference is kept as m_ref_guid
' plus, when known, a cached ObjRef. LoadGeometry turns that reference into a duplicated Light,
' and ClearCaches drops the copy so it can be loaded again. Setting Value, Transform and Morph
' each reset ReferenceID to empty, which turns the data into plain local geometry. Write and Read
' store the reference id together with the light.
Imports System.Drawing
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Geometry.SpatialTrees
Imports Grasshopper.GUI.Canvas

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports GH_IO.Serialization
Imports Rhino.Geometry.Collections

Imports GH_IO.Types
Imports System.Drawing.Drawing2D


Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a Grasshopper type wrapper for light metadata.
  ''' </summary>
  Public Class GH_Light
    Inherits GH_GeometricGoo(Of Light)
    Implements IGH_GeometricGooWithObjRef, IGH_PreviewData, IGH_BakeAwareData

    ''' <summary>
    ''' Id of the Rhino object this light refers to; the ReferenceID setter keeps it in step with
    ''' m_objref.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Cached document reference used by LoadGeometry. This instance owns it and disposes it
    ''' whenever it is replaced or its id stops matching m_ref_guid.
    ''' </summary>
    Private m_objref As ObjRef

#Region " Constructors "

    Public Sub New()
      Me.m_ref_guid = Guid.Empty
    End Sub

    Public Sub New(light As Light)
      MyBase.New(light)
      Me.m_ref_guid = Guid.Empty
    End Sub

    Public Sub New(ref_guid As Guid)
      Me.m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Copy constructor. It duplicates the light so copies can be transformed independently, and
    ''' carries over the reference id but not the cached ObjRef, so the copy must resolve its
    ''' reference on its own.
    ''' </summary>
    Public Sub New(other As GH_Light)
      Me.m_value = other.m_value
      If Me.m_value IsNot Nothing Then Me.m_value = DirectCast(Me.m_value.Duplicate(), Light)
      Me.m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Builds a new ObjRef from the document and id instead of keeping the caller's, so this
    ''' instance owns the one it may later dispose; the value stays Nothing until a LoadGeometry
    ''' call resolves it.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      Me.m_ref_guid = objectReference.ObjectId
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

#End Region

#Region " IGH_GeometricGooWithObjRef Implementation "

    ''' <summary>
    ''' Retrieves a shallow copy of this gem's objref value if one exists,
    ''' or a new ObjRef by ID if this is a referenced object.
    ''' </summary>
    ''' <returns></returns>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Both branches return a fresh ObjRef, so callers never hold the cached one that this
      ' instance may dispose. A reference with no cached ObjRef gets one bound to no document.
      If Me.m_objref IsNot Nothing Then
        Return New ObjRef(Me.m_objref)
      ElseIf Me.ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, Me.ReferenceID)
      End If
      Return Nothing
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Create a new instance that is a duplicate of this instance.
    ''' </summary>
    ''' <returns>A new Light that has been duplicated without modifications.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateLight()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateLight()
    End Function


    ''' <summary>
    ''' Duplicate and DuplicateGeometry both go through here; the result owns its own Light but has
    ''' no cached ObjRef.
    ''' </summary>
    Public Function DuplicateLight() As GH_Light
      Return New GH_Light(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Me.Value Is Nothing Then Return False
        Return Me.Value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatLightValidity(Me.Value, Me.TypeName)
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If Me.Value Is Nothing Then Return BoundingBox.Empty
        Return Me.Value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Me.Value Is Nothing Then Return BoundingBox.Empty
      Return Me.Value.GetBoundingBox(xform)
    End Function

    Public Overrides Property Value As Light
      Get
        Return Me.m_value
      End Get
      Set(ByVal value As Light)
        ' Assigning a value makes this local data. Clearing ReferenceID also disposes any cached
        ' ObjRef whose id is not empty.
        Me.m_value = value
        Me.ReferenceID = Guid.Empty
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Light"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Light"
      End Get
    End Property

    Public Overrides Function ToString() As String
      If Me.Value Is Nothing Then Return "Null Light"

      Dim prefix As String = String.Empty
      If Me.IsReferencedGeometry Then prefix = "Referenced "

      Dim light_type = "Light"
      ' The first matching test wins. Directional lights are tested with sun lights excluded, so a
      ' sun light falls through to "Sun". An ambient style gives "Skylight", and anything else
      ' stays "Light". For example, a referenced spotlight prints "Referenced Spotlight".
      If Me.m_value.IsSpotLight Then
        light_type = "Spotlight"
      ElseIf Me.m_value.IsPointLight Then
        light_type = "Point Light"
      ElseIf Me.m_value.IsLinearLight Then
        light_type = "Linear Light"
      ElseIf Me.m_value.IsDirectionalLight AndAlso Not Me.m_value.IsSunLight Then
        light_type = "Directional Light"
      ElseIf Me.m_value.IsRectangularLight Then
        light_type = "Rectangular Light"
      ElseIf Me.m_value.IsSunLight Then
        light_type = "Sun"
      ElseIf Me.m_value.LightStyle = LightStyle.Ambient Then
        light_type = "Skylight"
      End If

      Return String.Format("{0}{1}", prefix, light_type)
    End Function

#Region " Properties "

    Public Overrides Property ReferenceID() As Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set(ByVal [set] As Guid)
        Me.m_ref_guid = [set]
        ' Only an ObjRef pointing at a different object is discarded; setting the same id again
        ' keeps the cache.
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_guid Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property

#End Region

#Region " Custom Implementation "

    Public Overrides Sub ClearCaches()
      ' Only referenced data drops its value, since local data has nothing to reload it from.
      If Not IsReferencedGeometry Then Return
      Me.m_value = Nothing
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Me.m_value IsNot Nothing
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' Prefers the cached ObjRef when it is bound to a document; otherwise the base loader is
      ' used.
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        Return LoadGeometry(Me.m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' For local data nothing is looked up, and the result only reports whether a value is
      ' already present.
      If IsReferencedGeometry Then LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      Return Me.IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ' Clearing first means a failed lookup leaves Nothing rather than a stale light.
      ClearCaches()

      ' Takes ownership of the given ObjRef and disposes the old one, unless both are the same
      ' instance, as when called from the parameterless LoadGeometry.
      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then m_objref.Dispose()
        m_objref = objRef
      End If
      Dim rh_object = objRef.Object()
      ' The document's light is duplicated so later edits to this wrapper leave the Rhino object
      ' alone. A missing object or non-light geometry gives Nothing and a False result.
      m_value = TryCast(rh_object?.Geometry, Light)?.Duplicate()

      Return (m_value IsNot Nothing)
    End Function

    ''' <summary>
    ''' Edits this instance in place and returns it rather than a copy. An invalid or empty light
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      ' Only a transform that is not a similarity makes the light deformable first; translations
      ' and rotations are applied as they are.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then Value.MakeDeformable()
      Me.Value.Transform(xform)
      ' The moved light no longer matches the document object, so the reference is dropped.
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      ' A space morph always needs the light made deformable before it is applied.
      Me.Value.MakeDeformable()
      xmorph.Morph(Me.Value)
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

#End Region

#Region " Casting Methods "

    ''' <summary>
    ''' Cast from an arbitrary object to a GH_Light.
    ''' </summary>
    ''' <param name="source">Source to be cast to a GH_Light.</param>
    ''' <returns>True if a successful cast operation was made, false otherwise.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHLight(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Cast from a GH_Light to an arbitrary object.
    ''' </summary>
    ''' <param name="target">Target of the cast operation.</param>
    ''' <returns>True if a successful cast operation was made, false otherwise.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If Me.Value Is Nothing Then Return False

      ' Targets are tried in order and the first assignable one wins, so a target of type Object
      ' receives a shallow copy of the light itself.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_light) Then
        Dim light As Object = Me.Value.DuplicateShallow()
        target = CType(light, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        Dim pp As Object = New GH_Point(Me.Value.Location)
        target = CType(pp, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_vector) Then
        Dim vv As Object = New GH_Vector(Me.Value.Direction)
        target = CType(vv, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        ' The plane's X axis is the perpendicular direction and Y is Direction ×
        ' PerpendicularDirection. For example, Direction (0,0,-1) and PerpendicularDirection
        ' (1,0,0) give Y = (0,-1,0), and the plane normal X × Y = (0,0,-1), the light direction.
        Dim ux As New Vector3d(Me.Value.PerpendicularDirection)
        Dim uy As Vector3d = Vector3d.CrossProduct(Me.Value.Direction, Me.Value.PerpendicularDirection)
        Dim light_plane As New Plane(Me.Value.Location, ux, uy)
        Dim ll As Object = New GH_Plane(light_plane)
        target = CType(ll, T)
        Return True
      End If

      ' The line runs from Location along the Length vector. A non-linear light falls through to
      ' the later checks.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_line) AndAlso Me.Value.IsLinearLight Then
        Dim ln As Object = New GH_Line(New Line(Me.Value.Location, Me.Value.Location + Me.Value.Length))
        target = CType(ln, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_rectangle) AndAlso Me.Value.IsRectangularLight Then
        ' Length and Width serve as the plane axes and their magnitudes as the sizes. For example,
        ' Length (2,0,0) and Width (0,3,0) give a 2 by 3 rectangle anchored at Location.
        Dim rec As Object = New GH_Rectangle(New Rectangle3d(New Plane(Me.Value.Location, Me.Value.Length, Me.Value.Width), Me.Value.Length.Length, Me.Value.Width.Length))
        target = CType(rec, T)
        Return True
      End If

      ' Reached for unsupported targets, or for line and rectangle targets when the light is not
      ' of that kind.
      Return False

    End Function

    Public Overrides Function ScriptVariable() As Object
      If Value Is Nothing Then Return Nothing
      ' Scripts get a shallow copy, not the wrapped instance.
      Return Value.DuplicateShallow()
    End Function

#End Region
#Region " I/O methods "

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The reference id is written next to the light so a referenced light can be reloaded after
      ' reading.
      writer.SetGuid("RefID", Me.m_ref_guid)
      GH_Convert.WriteCommonObject(writer, Me.Value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Call ClearCaches()
      ' Passing the ReferenceID property ByRef makes VB write the result back through its setter,
      ' which also releases a mismatched ObjRef; a missing RefID entry is reset to empty.
      If Not reader.TryGetGuid("RefID", Me.ReferenceID) Then
        Me.ReferenceID = Guid.Empty
      End If

      ' Reads straight into m_value, bypassing the Value setter, which would otherwise clear the
      ' reference id just read.
      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function

#End Region

#End Region

#Region " IGH_BakeAwareData Members "

    Public Overridable ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Lights draw no meshes; the whole preview is drawn in the wire pass.
    ''' </summary>
    Public Overridable Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Overridable Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.Value Is Nothing Then Return
      args.Pipeline.DrawLight(Me.Value, args.Color)
    End Sub

    Public Overridable Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      If Me.m_value Is Nothing Then Return False
      ' An invalid light is baked only if the user setting allows it.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("light") Then Return False

      Dim index = doc.Lights.Add(Me.Value, att)
      ' A negative index means the document did not add the light, and obj_guid is left unchanged.
      If index < 0 Then Return False

      obj_guid = doc.Lights.FindIndex(index).Id
      Return True

    End Function

#End Region

  End Class


End Namespace
