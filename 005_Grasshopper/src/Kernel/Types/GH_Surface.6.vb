' Wraps a single-face Brep as Grasshopper surface data, either holding the geometry directly or
' storing the ID of a Rhino document object that LoadGeometry copies in. Three caches are derived
' from the Brep: a shaded preview mesh and edge wires, both built lazily on first draw, and a
' table of face-inclusion results keyed by (u,v). The Value setter, Transform, Morph, Untrim,
' LoadGeometry, Read and CastFrom all drop these caches so that previews and lookups never
' describe replaced geometry. Write and Read persist only the reference ID, so after Read the
' value stays empty until it is loaded. A nested proxy exposes the reference ID and topology and
' property readouts to a property grid.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper
Imports Grasshopper.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Utility

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a surface, stored as a Brep with a single face.
  ''' </summary>
  Public Class GH_Surface
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Shaded preview mesh built from m_value on the first DrawViewportMeshes call; Nothing means
    ''' it has not been built yet.
    ''' </summary>
    Private m_mesh As Rhino.Geometry.Mesh
    ''' <summary>
    ''' Edge curves from DuplicateEdgeCurves, built on the first DrawViewportWires call and disposed
    ''' by ClearCaches.
    ''' </summary>
    Private m_wires As Curve()

#Region " Construction "
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(srf As Rhino.Geometry.Surface)
      ' srf must not be Nothing, because ToBrep is called on it before the base constructor runs.
      MyBase.New(srf.ToBrep())
    End Sub
    Public Sub New(brep As Rhino.Geometry.Brep)
      MyBase.New()


      ' A null Brep, or one with zero or several faces, leaves the instance empty instead of
      ' throwing. The accepted Brep is stored without copying, so it is shared with the caller.
      If (brep Is Nothing) Then Return
      If (brep.Faces.Count <> 1) Then Return

      m_value = brep
    End Sub

    ''' <summary>
    ''' Construct a new reference to a surface object. Note that the reference is unvalidated.
    ''' </summary>
    ''' <param name="id">Surface reference ID</param>
    Public Sub New(id As Guid)
      MyBase.New()

      ' Only the ID is stored; m_value stays Nothing until LoadGeometry finds the object.
      m_ref_guid = id
    End Sub
    Public Sub New(other As GH_Surface)
      MyBase.New()

      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      ' The Brep and mesh are deep-duplicated so that transforming the copy leaves the original
      ' alone. Wires and the UV table are not copied and are rebuilt on demand.
      Me.ReferenceID = other.ReferenceID


      If (Not other.m_value Is Nothing) Then
        m_value = other.m_value.DuplicateBrep()
      End If

      If (Not other.m_mesh Is Nothing) Then
        m_mesh = other.m_mesh.DuplicateMesh()
      End If
    End Sub
#End Region

#Region " IGH_ data "
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateSurface()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateSurface()
    End Function
    ''' <summary>
    ''' Duplicate and DuplicateGeometry both route here, so every duplicate is a deep copy made by
    ''' the copy constructor.
    ''' </summary>
    Public Overloads Function DuplicateSurface() As GH_Surface
      Return New GH_Surface(Me)
    End Function
#End Region

#Region " IGH_GeometricGoo "
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        ' The tight box from the GH_Brep helper is preferred; if it comes back invalid, the
        ' accurate GeometryBase box is used instead.
        Dim bbox As BoundingBox = GH_Brep.BrepTightBoundingBox(m_value)

        If bbox.IsValid Then
          Return bbox
        Else
          Return CType(m_value, GeometryBase).GetBoundingBox(accurate:=True)
        End If
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty

      Return CType(m_value, GeometryBase).GetBoundingBox(xform)
    End Function
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity needs a Brep that passes its own check, whereas IsGeometryLoaded below only
        ' needs a Brep to be present.
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Not (m_value Is Nothing)
      End Get
    End Property

    Public ReadOnly Property Face As BrepFace
      Get
        If m_value Is Nothing Then Return Nothing
        ' Index 0 is used because the single-face rule makes it the only face.
        Return m_value.Faces(0)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D Surface with trims"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Surface"
      End Get
    End Property

    Public Overloads Overrides Property Value As Brep
      Get
        Return MyBase.m_value
      End Get
      Set(value__1 As Brep)
        ' Nothing is accepted, and more than one face throws. Any assignment drops the mesh, the
        ' wires and the UV table, because they were derived from the previous Brep.
        If value__1 IsNot Nothing Then
          If value__1.Faces.Count > 1 Then
            Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
          End If
        End If

        m_value = value__1
        m_mesh = Nothing
        m_wires = Nothing
        m_UV_LUT.Clear()
      End Set
    End Property
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value__1 As Guid)
        m_ref_guid = value__1
      End Set
    End Property

    Public Overloads Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ClearCaches()
      ' Caches are cleared even when nothing gets loaded. Only referenced instances look up
      ' m_ref_guid in the document; objects whose type is not Brep return False and leave m_value
      ' unchanged.
      If Not IsReferencedGeometry Then Return False

      Dim ro As RhinoObject = doc.Objects.Find(m_ref_guid)
      If ro Is Nothing Then Return False

      If ro.Geometry.ObjectType = ObjectType.Brep Then
        ' The document geometry is duplicated so that later transforms here do not edit the Rhino
        ' object.
        m_value = DirectCast(ro.Geometry.Duplicate(), Brep)
        ' A multi-face Brep breaks the single-face rule, so it is discarded and the load fails.
        If m_value.Faces.Count > 1 Then
          m_value = Nothing
          Return False
        End If
        Return True
      End If

      Return False
    End Function
    Public Overrides Sub ClearCaches()
      ' Mesh and wire curves are disposed before being dropped, and the UV lookup is emptied along
      ' with the base caches.
      MyBase.ClearCaches()
      m_UV_LUT.Clear()

      If Not (m_mesh Is Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If

      If Not (m_wires Is Nothing) Then
        For Each crv As Curve In m_wires
          crv.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Non-similarity transforms such as shear or non-uniform scale need deformable geometry, so
      ' the Brep is converted first.
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
        If Not m_value.IsDeformable Then
          m_value.MakeDeformable()
        End If
      End If

      ' The Brep is modified in place and Me is returned, not a copy; callers that need the
      ' original must duplicate it first.
      m_value.Transform(xform)

      ' Mirror-type transforms reverse orientation, so the Brep is flipped afterwards.
      If (xform.SimilarityType = TransformSimilarityType.OrientationReversing) Then
        m_value.Flip()
      End If

      ' The geometry no longer matches the document object, so the reference is dropped before the
      ' caches are cleared.
      Me.ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Unlike Transform, Morph makes the Brep deformable for every morph before deforming it.
      If Not m_value.IsDeformable Then m_value.MakeDeformable()

      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
#End Region

#Region " Untrim "
    Public Function Untrim() As Boolean
      If m_value Is Nothing Then Return False

      ' Face 0's underlying surface replaces the Brep, which discards its trim loops. The
      ' reference is dropped because the geometry has changed, and the method returns False only
      ' when the instance is empty.
      m_value = m_value.Faces(0).DuplicateSurface().ToBrep

      m_ref_guid = Guid.Empty
      m_UV_LUT.Clear()
      m_mesh = Nothing
      m_wires = Nothing
      Return True
    End Function

#End Region

#Region " UV Code "
    ''' <summary>
    ''' Sort key for the UV table: u decides first and v breaks ties, so (1,5) sorts before (2,0)
    ''' and (1,2) before (1,3). The comparison is exact, so nearly equal doubles are separate keys.
    ''' </summary>
    Private Structure uv
      Implements IComparable(Of uv)

      Private u As Double
      Private v As Double

      Public Sub New(nu As Double, nv As Double)
        u = nu
        v = nv
      End Sub

      Public Function CompareTo(other As uv) As Integer Implements IComparable(Of uv).CompareTo
        Dim rc As Integer = u.CompareTo(other.u)
        If rc = 0 Then
          Return v.CompareTo(other.v)
        Else
          Return rc
        End If
      End Function
    End Structure

    ''' <summary>
    ''' Memo of IsPointOnFace results. It gains one entry per distinct (u,v) queried and is cleared
    ''' whenever the geometry changes.
    ''' </summary>
    Private ReadOnly m_UV_LUT As New SortedDictionary(Of uv, Boolean)()

    Public Function IsPointOnFace(u As Double, v As Double) As Boolean
      If m_value Is Nothing Then
        Return False
      End If

      Dim uv As New uv(u, v)
      Dim r As Boolean
      If m_UV_LUT.TryGetValue(uv, r) Then
        Return r
      End If

      ' Only Exterior counts as off the face, so points on trim boundaries report True. Each
      ' result is cached for the repeat query.
      r = m_value.Faces(0).IsPointOnFace(u, v) <> Rhino.Geometry.PointFaceRelation.Exterior
      m_UV_LUT.Add(uv, r)
      Return r
    End Function

    Public Function IsPointOnDomain(u As Double, v As Double) As Boolean
      If m_value Is Nothing Then
        Return False
      End If

      ' The domain is widened by 1e-10 on each side: for a u domain of [0,1], u = 1.00000000005
      ' passes and u = 1.001 fails. Trims are ignored here, unlike IsPointOnFace.
      Const tol As Double = 0.0000000001

      Dim du = DirectCast(m_value.Faces(0), Rhino.Geometry.Surface).Domain(0)
      Dim dv = DirectCast(m_value.Faces(0), Rhino.Geometry.Surface).Domain(1)

      If du.Min - tol > u OrElse du.Max + tol < u Then
        Return False
      End If
      If dv.Min - tol > v OrElse dv.Max + tol < v Then
        Return False
      End If

      Return True
    End Function
#End Region

#Region " IO "
    ''' <summary>
    ''' Only the reference ID is written, so an unreferenced surface writes Guid.Empty and its
    ''' geometry is not saved.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.ReferenceID)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The old geometry and caches are discarded before the ID is read, and no geometry is loaded
      ' here.
      ClearCaches()
      Me.ReferenceID = Guid.Empty
      m_value = Nothing
      ClearCaches()
      Me.ReferenceID = reader.GetGuid("RefID")
      Return True
    End Function
#End Region

#Region " Baking "
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An empty or invalid Brep returns False and leaves obj_guid untouched. Otherwise obj_guid
      ' receives whatever ID AddBrep returns.
      If (m_value Is Nothing) Then Return False
      If Not m_value.IsValid Then Return False

      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function
#End Region

#Region " Previews "
    ''' <summary>
    ''' The clipping box reuses the tight, untransformed Boundingbox.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(vp As RhinoViewport, pl As DisplayPipeline, material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      ' Meshing happens only in pipelines that support shading, using minimal mesh parameters. The
      ' result is cached, so later redraws reuse it.
      If (pl.SupportsShading) Then
        If (m_mesh Is Nothing) Then
          If (m_mesh Is Nothing) Then
            If (m_value Is Nothing) Then
              Return
            End If
            Dim meshes As Rhino.Geometry.Mesh() = Rhino.Geometry.Mesh.CreateFromBrep(m_value, GH_MeshingUtil.MinimalMeshParams())
            ' A failed meshing caches an empty mesh so meshing is not retried on every redraw.
            ' Several meshes are appended into one so a single shaded draw covers them.
            If (meshes Is Nothing) Then
              m_mesh = New Rhino.Geometry.Mesh()
            ElseIf (meshes.Length = 1) Then
              m_mesh = meshes(0)
            Else
              m_mesh = New Rhino.Geometry.Mesh()
              For Each joinlist As Rhino.Geometry.Mesh In meshes
                m_mesh.Append(joinlist)
              Next
            End If
          End If
        End If
        If (m_mesh Is Nothing) Then
          Return
        End If
        pl.DrawMeshShaded(m_mesh, material)
      End If
    End Sub

    Public Sub DrawViewportWires(vp As RhinoViewport, pl As DisplayPipeline, color As Color, thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      If (m_value Is Nothing) Then
      Else
        ' Brep edges include trim edges, so a trimmed surface shows its trim boundary. The curves
        ' are cached after the first call.
        If (m_wires Is Nothing) Then
          m_wires = m_value.DuplicateEdgeCurves()
        End If
        If (m_wires Is Nothing) Then
          Return
        End If
        For Each wire As Curve In m_wires
          pl.DrawCurve(wire, color, 1)
        Next
      End If
    End Sub
#End Region

#Region " Script Variable Target "
    Public Overrides Function ScriptVariable() As Object
      If Me.m_value Is Nothing Then
        Return Nothing
      Else
        ' Scripts receive a shallow duplicate rather than m_value itself.
        Return DirectCast(m_value, Rhino.Geometry.GeometryBase).DuplicateShallow
      End If
    End Function
#End Region

#Region " Casting management "
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Caches are cleared first because GH_Convert writes the converted surface into Me.
      ClearCaches()
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If m_value Is Nothing Then
        Return False
      End If

      ' The checks run in this order, so a T that accepts the first type is served before the Brep
      ' and face checks. That case returns face 0's DuplicateSurface, which is untrimmed.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) Then
        Dim obj As Object = m_value.Faces(0).DuplicateSurface()
        target = DirectCast(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        ' The Brep case hands out a shallow duplicate of the whole single-face Brep.
        Dim obj As Object = Value.DuplicateShallow
        target = DirectCast(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface) Then
        ' The face itself is returned, not a copy, so changes to it alter this instance's Brep.
        Dim obj As Object = m_value.Faces(0)
        target = DirectCast(obj, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region " Proxy "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function
    Public Class GH_SurfaceProxy
      Inherits GH_GooProxy(Of GH_Surface)

      Public Sub New(Value As GH_Surface)
        MyBase.New(Value)
      End Sub
      ''' <summary>
      ''' Text cannot produce a surface, so parsing always reports failure.
      ''' </summary>
      Public Overrides Function FromString([in] As String) As Boolean
        Return False
      End Function

      <DisplayName("Object ID")>
      <Description("Object ID of referenced surface")>
      <Category("Reference")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          ' Non-referenced surfaces show "none". For referenced ones the setter parses a GUID, and
          ' invalid text throws inside Try before assignment, which keeps the old ID.
          If Not m_owner.IsReferencedGeometry Then Return "none"
          Return String.Format("{0}", m_owner.ReferenceID)
        End Get
        Set(value As String)
          If Not m_owner.IsReferencedGeometry Then Return
          Try
            Dim id As Guid = New Guid(value)
            m_owner.ReferenceID = id

            m_owner.ClearCaches()
            m_owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property

      <Category("Topology")>
      <Description("Number of edges")>
      Public ReadOnly Property EdgeCount As Integer
        Get
          If m_owner.Value Is Nothing Then
            Return 0
          Else
            Return m_owner.Value.Edges.Count
          End If
        End Get
      End Property

      <Category("Topology")>
      <Description("Number of vertices")>
      Public ReadOnly Property VertexCount As Integer
        Get
          If m_owner.Value Is Nothing Then
            Return 0
          Else
            Return 0
          End If
        End Get
      End Property

      <Category("Topology")>
      <Description("Number of loops")>
      Public ReadOnly Property LoopCount As Integer
        Get
          If m_owner.Value Is Nothing Then
            Return 0
          Else
            Return 1
          End If
        End Get
      End Property

      <Category("Properties")>
      <Description("Solid (closed) Surface")>
      Public ReadOnly Property Solid As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          Return m_owner.Value.IsSolid
        End Get
      End Property

      <Category("Properties")>
      <Description("True if surface is trimmed")>
      Public ReadOnly Property Trimmed As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          ' IsSurface holds only for a face that matches its underlying surface, so its negation
          ' reports trimming.
          Return Not m_owner.Value.IsSurface
        End Get
      End Property

      <Category("Properties")>
      <Description("Valid surface geometry")>
      Public ReadOnly Property Planar As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          Return CType(m_owner.Face, Rhino.Geometry.Surface).IsPlanar
        End Get
      End Property

      <Category("Properties")>
      <Description("True if surface is singular along u or v")>
      Public ReadOnly Property Singular As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          ' Direction 0 is u and 1 is v; either direction being singular makes the result True.
          ' Closed and Periodic below follow the same pattern.
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsSingular(0) Then Return True
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsSingular(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties")>
      <Description("True if surface is closed along u or v")>
      Public ReadOnly Property Closed As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsClosed(0) Then Return True
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsClosed(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties")>
      <Description("True if surface is periodic along u or v")>
      Public ReadOnly Property Periodic As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsPeriodic(0) Then Return True
          If CType(m_owner.Face, Rhino.Geometry.Surface).IsPeriodic(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties")>
      <Description("True if surface is deformable")>
      Public ReadOnly Property Deformable As Boolean
        Get
          If m_owner.Value Is Nothing Then Return False
          Return m_owner.Value.IsDeformable
        End Get
      End Property

      <Category("Geometry")>
      <Description("Surface area")>
      Public ReadOnly Property Area As String
        Get
          ' An empty value shows NaN. Otherwise the area is formatted to three decimals with the
          ' unit symbol and ², so 12.3456 shows as 12.346 followed by the unit.
          If m_owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)

          Dim amp As AreaMassProperties = AreaMassProperties.Compute(m_owner.Value)

          Return String.Format("{0:0.000} {1}²", amp.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry")>
      <Description("Surface volume")>
      Public ReadOnly Property Volume As String
        Get
          If m_owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' Volume is computed only for solid, manifold Breps; any other Brep gets an explanatory
          ' message instead of a number.
          If Not m_owner.Value.IsSolid Then Return "Non-solid surface"
          If Not m_owner.Value.IsManifold Then Return "Non-manifold surface"

          Dim vmp As VolumeMassProperties = VolumeMassProperties.Compute(m_owner.Value)

          Return String.Format("{0:0.000} {1}³", vmp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

    End Class
#End Region

  End Class


End Namespace
