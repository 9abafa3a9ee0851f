' Wraps a Brep that must have at most one face as Grasshopper surface data, optionally tied to a
' Rhino document object through a reference ID and an ObjRef that this object owns and disposes.
' Geometry either comes in directly or is loaded from the referenced object, then is duplicated so
' later edits never touch document geometry. A preview mesh, edge wires and a UV point-on-face
' lookup are built lazily from the held Brep and must be cleared or transformed whenever it
' changes; Transform and Morph edit the instance in place and drop the reference. A nested proxy
' exposes pick, ID and topology properties for editing. The same file also defines a Date wrapper
' whose proxy rebuilds the date field by field, clamping each part into range.
Imports System
Imports System.Collections.Generic

Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Rhino.Display
Imports Rhino.FileIO

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Represents a Grasshopper wrapper for a Rhino/OpenNURBS Surface.
  ''' </summary>
  Public Class GH_Surface
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Brep)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData
    Implements IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef

#Region "Properties"
    ''' <summary>
    ''' An empty box when no Brep is held; otherwise the tight box computed by the GH_Brep helper.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
      Get
        If Me.m_value Is Nothing Then
          Return Rhino.Geometry.BoundingBox.Empty
        End If
        Return GH_Brep.BrepTightBoundingBox(Me.m_value)
      End Get
    End Property

    ''' <summary>
    ''' Same as Boundingbox, but measured with xform applied, without changing the held Brep.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If Me.m_value Is Nothing Then
        Return Rhino.Geometry.BoundingBox.Empty
      End If
      Return GH_Brep.BrepTightBoundingBox(Me.m_value, xform)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Me.m_value Is Nothing Then
          Return False
        End If
        Return Me.m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBrepValidity(Me.m_value, "曲面")
      End Get
    End Property

    ''' <summary>
    ''' Gets the underlying Brep Face if this Goo contains a single face.
    ''' </summary>
    Public ReadOnly Property Face() As Rhino.Geometry.BrepFace
      Get
        ' Any Brep that does not have exactly one face, including a zero-face Brep, yields Nothing
        ' here, so callers of Face must check for Nothing.
        If (Me.m_value Is Nothing OrElse Me.m_value.Faces.Count <> 1) Then
          Return Nothing
        Else
          Return Me.m_value.Faces.Item(0)
        End If
      End Get
    End Property

    Public Overrides Property Value As Rhino.Geometry.Brep
      Get
        Return Me.m_value
      End Get
      Set
        ' Nothing and zero- or one-face Breps are accepted; a multi-face Brep throws before the
        ' caches or the value change, so the previous state survives.
        If value IsNot Nothing AndAlso value.Faces.Count > 1 Then
          Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
        End If
        ' The caches belong to the previous Brep.
        Me.ClearCaches()
        Me.m_value = value
      End Set
    End Property
#End Region

#Region "Convenience"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D 修剪曲面"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "曲面"
      End Get
    End Property

    Public Overrides Property ReferenceID As System.Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set
        ' If the cached ObjRef points at another object, it is disposed so that LoadGeometry()
        ' cannot reload from the old object; setting Guid.Empty therefore also drops any ObjRef
        ' with a non-empty ID.
        Me.m_ref_guid = value
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_guid Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Me.m_value IsNot Nothing
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' A stored ObjRef that still has a document is preferred, because it resolves the object
      ' without a document being passed in.
      If m_objref IsNot Nothing AndAlso m_objref.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If
      Return MyBase.LoadGeometry
    End Function

    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      ' A fresh ObjRef is built for the current ID, and the private overload takes ownership of
      ' it. The result is IsGeometryLoaded, so a Brep already held still counts when the lookup
      ' fails.
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function

    ''' <summary>   
    ''' This is the LoadGeometry implementation that uses an ObjRef
    ''' to load the geometry for a GH_Surface
    ''' </summary>
    ''' <param name="objRef"></param>
    ''' <returns></returns>
    Private Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ' The caches describe the previous geometry, so they are dropped before anything is
      ' replaced.
      ClearCaches()
      ' The new ObjRef becomes owned here and the old one is disposed, unless both are the same
      ' instance, which must not be disposed while still in use.
      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = objRef
      End If
      ' Nothing when the reference does not resolve to a document object; m_value is then left as
      ' it was.
      Dim rh_obj As RhinoObject = objRef.Object()
      If rh_obj Is Nothing Then
        Return False
      End If
      If rh_obj.ObjectType = Rhino.DocObjects.ObjectType.Brep Then
        Dim brep As Rhino.Geometry.Brep = CType(rh_obj.Geometry, Rhino.Geometry.Brep)
        ' Multi-face Breps cannot be held, so they are rejected and m_value stays unchanged.
        If brep.Faces.Count <> 1 Then
          Return False
        End If
        ' A duplicate is kept so that in-place edits from Transform, Morph or Untrim never reach
        ' the document object.
        m_value = brep.DuplicateBrep
        Return True
      End If
      If rh_obj.ObjectType = Rhino.DocObjects.ObjectType.Extrusion Then
        ' The extrusion is converted without splitting kinky faces. A result with more than one
        ' face, such as a capped extrusion, is disposed, and m_value is left as Nothing, unlike
        ' the Brep branch.
        m_value = (CType(rh_obj.Geometry, Extrusion)).ToBrep(False)
        If m_value.Faces.Count <> 1 Then
          m_value.Dispose()
          m_value = Nothing
          Return False
        End If
        Return True
      End If
      ' Any other object type fails without touching m_value.
      Return False
    End Function

    ''' <summary>   
    ''' Deletes any cached values inside the Goo.  
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' The point-on-face answers depend on the face's trims, so they are stale once the Brep
      ' changes. Each cached wire is disposed before the array is dropped.
      Me.m_UV_LUT.Clear()
      If Me.m_mesh IsNot Nothing Then
        Me.m_mesh.Dispose()
        Me.m_mesh = Nothing
      End If
      If Me.m_wires IsNot Nothing Then
        Dim curveArray As Curve() = Me.m_wires
        For i As Integer = 0 To curveArray.Length - 1
          curveArray(i).Dispose()
        Next i
        Me.m_wires = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Applies a spatial transform to this geometry.
    ''' </summary>
    ''' <param name="xform"></param>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' Returns Nothing for invalid data. Otherwise this instance is modified and returned, not a
      ' copy, so callers who need the original must duplicate it first.
      If Not Me.IsValid Then
        Return Nothing
      End If
      ' Shears, projections and non-uniform scales may not apply accurately to every surface form,
      ' so the Brep is first converted into a deformable form.
      If xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity AndAlso Not Me.m_value.IsDeformable Then
        Me.m_value.MakeDeformable()
      End If
      If Me.m_value IsNot Nothing Then
        Me.m_value.Transform(xform)
      End If
      ' The cached mesh and wires are moved along with the Brep instead of being discarded, so the
      ' preview does not have to be rebuilt.
      If Me.m_mesh IsNot Nothing Then
        Me.m_mesh.Transform(xform)
      End If
      If Me.m_wires IsNot Nothing Then
        Dim curveArray As Curve() = Me.m_wires
        For i As Integer = 0 To curveArray.Length - 1
          curveArray(i).Transform(xform)
        Next i
      End If
      ' A mirroring transform turns normals inside out; flipping the Brep, and the vertex and face
      ' normals of the mesh, restores their orientation.
      If xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.OrientationReversing Then
        Me.m_value.Flip()
        If Me.m_mesh IsNot Nothing Then
          Me.m_mesh.Flip(True, True, False)
        End If
      End If
      ' The geometry no longer matches the document object, so the reference is cleared, which
      ' also disposes the ObjRef through the ReferenceID setter.
      Me.ReferenceID = Guid.Empty
      ' Only the base caches are cleared; the local mesh and wires stay because they were
      ' transformed together with the Brep.
      MyBase.ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' Applies a spatial morph to this geometry.
    ''' </summary>
    ''' <param name="xmorph"></param>
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then
        Return Nothing
      End If
      ' Unlike Transform, a morph always needs a deformable form. The cached mesh and wires cannot
      ' follow a morph, so every cache is cleared afterwards.
      If Not Me.m_value.IsDeformable Then
        Me.m_value.MakeDeformable()
      End If
      xmorph.Morph(Me.m_value)
      Me.ReferenceID = Guid.Empty
      Me.ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' Replaces a trimmed face with a new Brep built from its untrimmed underlying surface. An
    ''' already untrimmed face is kept as is, but the reference and caches are still dropped.
    ''' Returns False only when there is no single face.
    ''' </summary>
    Public Function Untrim() As Boolean
      If Me.Face Is Nothing Then
        Return False
      End If
      If Not Me.Face.IsSurface Then
        Me.m_value = Me.Face.DuplicateSurface.ToBrep
      End If
      Me.ReferenceID = Guid.Empty
      Me.ClearCaches()
      Return True
    End Function

    Public Function IsPointOnFace(u As Double, v As Double) As Boolean
      If Me.m_value Is Nothing Then
        Return False
      End If
      ' Results are memoized per exact (u, v) pair. Doubles are compared exactly, so nearly equal
      ' parameters get separate entries, and the table only empties in ClearCaches.
      Dim key As New uv(u, v)
      Dim flag As Boolean
      Dim flag2 As Boolean = Me.m_UV_LUT.TryGetValue(key, flag)
      If flag2 Then
        Return flag
      End If
      ' The face relation is an enum whose zero value means exterior, so both interior and
      ' boundary points count as on the face.
      flag = CInt(Me.m_value.Faces.Item(0).IsPointOnFace(u, v)) <> 0
      Me.m_UV_LUT.Add(key, flag)
      Return flag
    End Function

    ''' <summary>
    ''' Tests only the untrimmed parameter domain, ignoring trims, with a 1e-10 margin on each side.
    ''' For a u domain of [0, 1], u = 1 + 5e-11 passes and u = 1.001 fails.
    ''' </summary>
    Public Function IsPointOnDomain(u As Double, v As Double) As Boolean
      If Me.m_value Is Nothing Then
        Return False
      End If
      Dim interval As Rhino.Geometry.Interval = CType(Me.m_value.Faces.Item(0), Rhino.Geometry.Surface).Domain(0)
      Dim interval2 As Rhino.Geometry.Interval = CType(Me.m_value.Faces.Item(0), Rhino.Geometry.Surface).Domain(1)
      Dim s As Double = 0.0000000001
      If interval.Min - s > u Then
        Return False
      End If
      If interval.Max + s < u Then
        Return False
      End If
      If interval2.Min - s > v Then
        Return False
      End If
      If interval2.Max + s < v Then
        Return False
      End If
      Return True
    End Function
#End Region

#Region "Instance Members"
    ''' <summary>
    ''' Lookup of IsPointOnFace results, ordered by the uv key's CompareTo.
    ''' </summary>
    Private m_UV_LUT As SortedDictionary(Of uv, Boolean) = New SortedDictionary(Of uv, Boolean)()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A surface always converts to a one-face Brep, so the face-count check is not needed here.
    ''' </summary>
    Public Sub New(ByVal srf As Rhino.Geometry.Surface)
      MyBase.New(srf.ToBrep())
    End Sub

    ''' <summary>
    ''' A Brep with any face count other than one is silently ignored and leaves the instance empty.
    ''' An accepted Brep is stored as the same instance, not duplicated.
    ''' </summary>
    Public Sub New(ByVal brep As Rhino.Geometry.Brep)
      If brep IsNot Nothing AndAlso brep.Faces.Count = 1 Then
        Me.m_value = brep
      End If
    End Sub

    ''' <summary>
    ''' Only the ID is stored; the geometry arrives later through LoadGeometry(doc).
    ''' </summary>
    Public Sub New(ByVal id As System.Guid)
      Me.m_ref_guid = id
    End Sub

    Public Sub New(other As GH_Surface)
      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      End If
      ' ReferenceID is set while m_objref is still Nothing, so the setter has nothing to dispose.
      ' The ObjRef, Brep and mesh are then copied so that neither instance shares disposable
      ' objects. The wires and UV lookup are rebuilt lazily.
      Me.ReferenceID = other.ReferenceID
      If other.m_objref IsNot Nothing Then
        Me.m_objref = New ObjRef(other.m_objref)
      End If
      If other.m_value IsNot Nothing Then
        Me.m_value = other.m_value.DuplicateBrep
      End If
      If other.m_mesh IsNot Nothing Then
        Me.m_mesh = CType(other.m_mesh.Duplicate, Rhino.Geometry.Mesh)
      End If
    End Sub

    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      Me.m_ref_guid = objectReference.ObjectId
      ' A new ObjRef is built from the document and ID instead of keeping the caller's instance,
      ' because this object disposes the ObjRef it holds.
      Me.m_objref = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Key for the UV lookup, ordered by u and then by v; for example (0.5, 0.2) &lt; (0.5, 0.3)
    ''' &lt; (0.6, 0.0).
    ''' </summary>
    Private Structure uv
      Implements IComparable(Of uv)


      Public Sub New(nu As Double, nv As Double)
        Me.u = nu
        Me.v = nv
      End Sub

      Public Function CompareTo(ByVal other As uv) As Integer Implements IComparable(Of uv).CompareTo
        Dim num As Integer = Me.u.CompareTo(other.u)
        If num = 0 Then
          Return Me.v.CompareTo(other.v)
        End If
        Return num
      End Function


      Private u As Double
      Private v As Double
    End Structure
#End Region

#Region "IGH_GeometricGooWithObjRef Interface"
    ''' <summary>
    ''' Returns a copy so the caller may dispose it freely. Without an ObjRef it falls back to a
    ''' document-less reference built from the ID, and without an ID it returns Nothing.
    ''' </summary>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If Not Me.m_objref Is Nothing Then
        Return New ObjRef(Me.m_objref)
      End If
      If Me.ReferenceID <> Guid.Empty Then
        Return New ObjRef(CType(Nothing, Rhino.RhinoDoc), Me.ReferenceID)
      End If
      Return Nothing
    End Function
#End Region

#Region "IGH_Goo Interface"
    ''' <summary>
    ''' Both duplicate paths go through the copy constructor, so the Brep and mesh are deep-copied.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateSurface()
    End Function

    Public Function DuplicateSurface() As GH_Surface
      Return New GH_Surface(Me)
    End Function
#End Region

#Region "IGH_GeometricGoo"

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateSurface()
    End Function
#End Region

#Region "Transformation Functions"

#End Region

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.ReferenceID)
      ' Only the reference ID and the Brep are stored. Caches and the ObjRef are not persisted,
      ' and the Brep may be Nothing.
      GH_Convert.WriteCommonObject(Of Rhino.Geometry.Brep)(writer, Me.m_value)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Old caches are cleared before the Brep is replaced. Assigning the read ID through the
      ' property drops an ObjRef that points at a different object.
      Me.ClearCaches()
      Me.ReferenceID = reader.GetGuid("RefID")
      GH_Convert.ReadCommonObject(Of Rhino.Geometry.Brep)(reader, Me.m_value)
      Return True
    End Function
#End Region


#Region "GH_ISemanticParameter"

    ''' <summary>
    ''' Adds the held Brep to the document and hands back the new object's ID through obj_guid.
    ''' Returns False only when no Brep is held.
    ''' </summary>
    Public Overloads Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.m_value Is Nothing Then
        Return False
      End If
      obj_guid = doc.Objects.AddBrep(Me.m_value, att)
      Return True
    End Function
#End Region

#Region "Draw Functions"
    ''' <summary>
    ''' Lazy preview caches, built by the draw and render methods and released by ClearCaches and
    ''' DestroyPreviewMeshes.
    ''' </summary>
    Private m_mesh As Mesh
    Private m_wires As Curve()

    ''' <summary>
    ''' Does nothing when a mesh already exists. When the parameters are Nothing or meshing yields
    ''' nothing, an empty mesh is stored, which stops further attempts until the caches are cleared.
    ''' Several mesh parts are merged into one mesh.
    ''' </summary>
    Private Sub CreatePreviewMeshes(parameters As MeshingParameters)
      If m_mesh IsNot Nothing Then
        Return
      End If
      If m_value Is Nothing Then
        Return
      End If
      If parameters Is Nothing Then
        m_mesh = New Mesh
        Return
      End If
      Dim parts() As Mesh = Mesh.CreateFromBrep(m_value, parameters)
      If parts Is Nothing Then
        m_mesh = New Mesh
        Return
      End If
      If parts.Length = 1 Then
        m_mesh = parts(0)
        Return
      End If
      m_mesh = New Mesh
      m_mesh.Append(parts)
    End Sub

    ''' <summary>
    ''' Uses the fast, non-tight Brep box, and falls back to the cached mesh only when no Brep is
    ''' held.
    ''' </summary>
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If m_value IsNot Nothing Then
          Return m_value.GetBoundingBox(False)
        End If
        If m_mesh IsNot Nothing Then
          Return m_mesh.GetBoundingBox(False)
        End If
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Wireframe pipelines draw nothing here. A mesh is only built when the arguments supply
      ' meshing parameters.
      If Not args.Pipeline.SupportsShading Then
        Return
      End If
      If m_mesh Is Nothing AndAlso args.MeshingParameters IsNot Nothing Then
        CreatePreviewMeshes(args.MeshingParameters)
      End If
      If m_mesh IsNot Nothing Then
        args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
      End If
    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then
        Return
      End If
      ' Edge curves are duplicated once and reused until the caches are cleared.
      If m_wires Is Nothing Then
        m_wires = m_value.DuplicateEdgeCurves()
      End If
      If m_wires IsNot Nothing Then
        For Each wire As Curve In m_wires
          args.Pipeline.DrawCurve(wire, args.Color, 1)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Never triggers meshing; returns Nothing until a draw or render call has built the mesh.
    ''' </summary>
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If m_mesh Is Nothing Then
        Return Nothing
      End If
      Return {m_mesh}
    End Function

    ''' <summary>
    ''' Releases only the mesh; the edge wires stay cached.
    ''' </summary>
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If m_mesh Is Nothing Then
        Return
      End If
      m_mesh.Dispose()
      m_mesh = Nothing
    End Sub

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If m_value Is Nothing Then
        Return
      End If
      ' Rendering can happen before any shaded draw, so the mesh is built here with the default
      ' meshing parameters.
      If m_mesh Is Nothing Then
        CreatePreviewMeshes(MeshingParameters.Default)
      End If
      args.AddGeometry(m_mesh, materialHint)
    End Sub
#End Region


#Region "Scripting Functions"

    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then
        Return Nothing
      End If
      ' Scripts get their own Brep object rather than the instance held here.
      Return m_value.DuplicateShallow
    End Function

#End Region

#Region "Casting"
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Caches are cleared because the conversion writes its result into this instance.
      ClearCaches()
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Secondary, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If m_value Is Nothing Then Return False

      ' The branches are tested in order and the first match wins, so an Object or GeometryBase
      ' target receives a shallow Brep copy.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then

        Dim i As Object = Value.DuplicateShallow()
        target = DirectCast(i, T)
        Return True

      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface) Then

        ' This is the face of the held Brep itself, not a copy, so edits made through it reach
        ' this instance.
        Dim i As Object = m_value.Faces(0)
        target = DirectCast(i, T)
        Return True

      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) Then

        Dim i As Object = m_value.Faces(0).DuplicateSurface()
        target = DirectCast(i, T)
        Return True

      End If

      Return False
    End Function
#End Region

#Region "Exporters/Proxies"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid view of a GH_Surface, where Owner is the wrapped instance.
    ''' </summary>
    Public Class GH_SurfaceProxy
      Inherits GH_GooProxy(Of GH_Surface)

      Public Sub New(Value As GH_Surface)
        MyBase.New(Value)
      End Sub

#Region "Interface"

      Public Overrides Sub Construct()
        ' The editor is faded out during the interactive pick, and Finally restores it even if the
        ' getter throws.
        Try
          Grasshopper.Instances.DocumentEditorFadeOut()
          Dim i As GH_Surface = Grasshopper.Getters.GH_SurfaceGetter.GetSurface()
          If (i IsNot Nothing) Then
            ' The picked Brep and ID are copied in, then LoadGeometry() reloads from the stored
            ' ObjRef if it has a document, or else defers to the base loader.
            Owner.m_value = i.m_value
            Owner.ReferenceID = i.m_ref_guid
            Owner.LoadGeometry()
          End If
        Finally
          Grasshopper.Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Surfaces cannot be built from text.
        Return False
      End Function

      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      <System.ComponentModel.DisplayName("物件 ID")>
      <System.ComponentModel.Description("引用曲面的对象ID")>
      <System.ComponentModel.Category("引用")>
      Public Property ObjectID() As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          End If
          Return "无"
        End Get
        Set
          ' Only referenced geometry accepts a new ID. Text that is not a Guid throws inside New
          ' Guid, and the swallowed exception leaves the reference unchanged.
          If Owner.IsReferencedGeometry Then
            Try
              Dim i As New Guid(value)
              Owner.ReferenceID = i
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <System.ComponentModel.Description("边数")>
      <System.ComponentModel.Category("拓扑")>
      Public ReadOnly Property EdgeCount() As Integer
        Get
          If Owner.Value Is Nothing Then
            Return 0
          End If
          Return Owner.Value.Edges.Count
        End Get
      End Property

      <System.ComponentModel.Description("顶点数")>
      <System.ComponentModel.Category("拓扑")>
      Public ReadOnly Property VertexCount() As Integer
        Get
          Dim brep As Rhino.Geometry.Brep = Owner.Value
          Return 0
        End Get
      End Property

      <System.ComponentModel.Description("环数")>
      <System.ComponentModel.Category("拓扑")>
      Public ReadOnly Property LoopCount() As Integer
        Get
          If Owner.Value Is Nothing Then
            Return 0
          End If
          Return 1
        End Get
      End Property

      <System.ComponentModel.Description("实体（封闭）曲面")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Solid() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          Return Owner.Value.IsSolid
        End Get
      End Property

      <System.ComponentModel.Description("如果表面被修剪，则为真")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Trimmed() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          Return Not Owner.Value.IsSurface
        End Get
      End Property

      <System.ComponentModel.Description("有效曲面几何")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Planar() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          Return CType(Owner.Face, Rhino.Geometry.Surface).IsPlanar()
        End Get
      End Property

      <System.ComponentModel.Description("如果曲面沿u或v是单数，则为真")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Singular() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          If CType(Owner.Face, Rhino.Geometry.Surface).IsSingular(0) Then
            Return True
          End If
          If CType(Owner.Face, Rhino.Geometry.Surface).IsSingular(1) Then
            Return True
          End If
          Return False
        End Get
      End Property

      <System.ComponentModel.Description("如果曲面在u或v方向上封闭则为真")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Closed() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          ' Directions 0 and 1 are the u and v parameter directions of the face's surface.
          If CType(Owner.Face, Rhino.Geometry.Surface).IsClosed(0) Then
            Return True
          End If
          If CType(Owner.Face, Rhino.Geometry.Surface).IsClosed(1) Then
            Return True
          End If
          Return False
        End Get
      End Property

      <System.ComponentModel.Description("如果曲面沿u或v是周期性的，则为真")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Periodic() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          If CType(Owner.Face, Rhino.Geometry.Surface).IsPeriodic(0) Then
            Return True
          End If
          If CType(Owner.Face, Rhino.Geometry.Surface).IsPeriodic(1) Then
            Return True
          End If
          Return False
        End Get
      End Property

      <System.ComponentModel.Description("如果曲面是可变形的，则为真")>
      <System.ComponentModel.Category("属性")>
      Public ReadOnly Property Deformable() As Boolean
        Get
          If Owner.Value Is Nothing Then
            Return False
          End If
          Return Owner.Value.IsDeformable
        End Get
      End Property

      <System.ComponentModel.Description("表面积")>
      <System.ComponentModel.Category("几何体")>
      Public ReadOnly Property Area() As String
        Get
          If Owner.Value Is Nothing Then
            ' Without a Brep, NaN text is shown instead of a number.
            Dim nan As Double? = Double.NaN
            Return String.Format("{0}", nan)
          End If
          Dim areaProps As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          ' Formats the absolute area to three decimals with the document's unit symbol; an area
          ' of 12.3456 with the symbol mm gives "12.346 mm²".
          Return String.Format("{0:0.000} {1}²", Math.Abs(areaProps.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <System.ComponentModel.Description("曲面体积")>
      <System.ComponentModel.Category("几何体")>
      Public ReadOnly Property Volume() As String
        Get
          If Owner.Value Is Nothing Then
            Dim nan As Double? = Double.NaN
            Return String.Format("{0}", nan)
          End If
          ' A volume is only computed for solid, manifold Breps; otherwise a text reason is shown.
          If Not Owner.Value.IsSolid Then
            Return "非实体曲面"
          End If
          If Not Owner.Value.IsManifold Then
            Return "非流形曲面"
          End If
          Dim volumeProps As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}³", volumeProps.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
#End Region

    End Class
#End Region

  End Class

  ''' <summary>
  ''' Wraps a Date. The default is Date.MinValue, which still counts as valid, because only
  ''' Date.MaxValue marks an unset time. It persists under the "datetime" key.
  ''' </summary>
  Public Class GH_Time
    Inherits GH_Goo(Of Date)

    Public Sub New()
      MyBase.New(Date.MinValue)
    End Sub

    Public Sub New(time As Date)
      MyBase.New(time)
    End Sub

    Public Sub New(other As GH_Time)
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateDateTime()
    End Function

    Public Function DuplicateDateTime() As GH_Time
      Return New GH_Time(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Date.Compare(m_value, Date.MaxValue) <> 0
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If Date.Compare(m_value, Date.MaxValue) = 0 Then Return "时间未设置"
        Return String.Empty
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDate(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "一个特定的时间点"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Time"
      End Get
    End Property

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The conversion writes directly into m_value.
      Return GH_Convert.ToDate(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_time) Then
        Dim b As Object = m_value
        target = DirectCast(b, T)
        Return True
      Else
        Return False
      End If
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDate("datetime", m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_value = reader.GetDate("datetime")
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid view that edits the owner's date part by part. Each setter builds a new Date
    ''' from whole components, so ticks finer than a millisecond are dropped.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Time)
      Public Sub New(ByVal Value As GH_Time)
        MyBase.New(Value)
      End Sub

#Region "Interface"
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim buf As Date
        ' On a failed parse the owner is left untouched.
        If GH_Convert.ToDate_Secondary([in], buf) = False Then Return False
        Me.Owner.Value = buf
        Return True
      End Function
      Public Overrides Function MutateString(ByVal [in] As String) As String
        ' Parses into a throwaway instance and returns its formatted text, so valid input is
        ' normalized; unparsable input is returned unchanged.
        Dim proxy As New GH_Proxy(New GH_Time) : If proxy.FromString([in]) = False Then Return [in]
        Return proxy.ToString()
      End Function

      <System.ComponentModel.Category("格式"), System.ComponentModel.Description("当前时间的小时值（24小时制）")>
      Public Property Type As DateTimeKind
        Get
          Return Owner.Value.Kind
        End Get
        Set(value As DateTimeKind)
          Dim t = Owner.Value
          ' Keeps every component up to the millisecond and changes only the Kind.
          Owner.Value = New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second, t.Millisecond, value)
        End Set
      End Property

      <System.ComponentModel.Category("时间"), System.ComponentModel.Description("当前时间的小时值（24小时制）")>
      Public Property Hour() As Integer
        Get
          Return Owner.Value.Hour
        End Get
        Set(ByVal value As Integer)
          ' Clamped into 0..23, so 25 becomes 23 and -3 becomes 0; the same pattern applies to the
          ' minute, second and millisecond setters.
          value = Math.Min(value, 23)
          value = Math.Max(value, 0)
          Dim t = Owner.Value
          Owner.Value = New Date(t.Year, t.Month, t.Day, value, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("时间"), System.ComponentModel.Description("当前时间的分钟值")>
      Public Property Minute() As Integer
        Get
          Return Owner.Value.Minute
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim t = Owner.Value
          Owner.Value = New Date(t.Year, t.Month, t.Day, t.Hour, value, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("时间"), System.ComponentModel.Description("当前时间的秒值")>
      Public Property Second() As Integer
        Get
          Return Owner.Value.Second
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim t = Owner.Value
          Owner.Value = New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, value, t.Millisecond, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("时间"), System.ComponentModel.Description("当前时间的毫秒值")>
      Public Property MilliSecond() As Integer
        Get
          Return Owner.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 999)
          value = Math.Max(value, 0)
          Dim t = Owner.Value
          Owner.Value = New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second, value, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("日期"), System.ComponentModel.Description("当前日期的年份值")>
      Public Property Year() As Integer
        Get
          Return Owner.Value.Year
        End Get
        Set(ByVal value As Integer)
          ' The year is clamped into 1..9999, and the day is capped to the new month length, so 29
          ' February 2024 set to 2023 becomes 28 February.
          value = Math.Min(value, 9999)
          value = Math.Max(value, 1)
          Dim t = Owner.Value
          Owner.Value = New Date(value, t.Month, Math.Min(t.Day, Date.DaysInMonth(value, t.Month)), t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property
      <System.ComponentModel.Category("日期"), System.ComponentModel.Description("当前日期的月份值")>
      Public Property Month() As Integer
        Get
          Return Owner.Value.Month
        End Get
        Set(ByVal value As Integer)
          value = Math.Min(value, 12)
          value = Math.Max(value, 1)
          Dim t = Owner.Value
          ' The day is capped to the new month length, so 31 January set to month 4 becomes 30
          ' April.
          Owner.Value = New Date(t.Year, value, Math.Min(t.Day, Date.DaysInMonth(t.Year, value)), t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("日期"), System.ComponentModel.Description("当前日期的日值")>
      Public Property Day() As Integer
        Get
          Return Owner.Value.Day
        End Get
        Set(ByVal value As Integer)
          Dim t = Owner.Value
          ' Capped to the length of the current month, so 31 in February 2023 becomes 28, and
          ' values below 1 become 1.
          value = Math.Min(value, Date.DaysInMonth(t.Year, t.Month))
          value = Math.Max(value, 1)
          Owner.Value = New Date(t.Year, t.Month, value, t.Hour, t.Minute, t.Second, t.Millisecond, t.Kind)
        End Set
      End Property

      <System.ComponentModel.Category("日期"), System.ComponentModel.Description("当前日期是1年中的第几天")>
      <System.ComponentModel.DisplayName("1年中的第几天")>
      Public ReadOnly Property DayOfYear() As Integer
        Get
          Return Owner.Value.DayOfYear
        End Get
      End Property
#End Region

    End Class


  End Class


End Namespace
