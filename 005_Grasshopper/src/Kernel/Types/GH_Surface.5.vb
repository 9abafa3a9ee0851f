' Wraps a single-face Brep as a Grasshopper surface value, either holding the geometry itself or
' referring to a Rhino document object by Guid and copying it in through LoadGeometry. A display
' mesh, edge wires and a cache of point-on-face answers keyed by (u,v) are built on first use and
' thrown away when the Brep changes: ClearCaches, the Value setter, Untrim, Transform and Morph
' all drop them, so any new code that replaces or edits m_value must do the same. Write always
' stores the reference id, and stores the Brep bytes only when that id is Guid.Empty; Read
' restores both. A nested proxy shows the face's reference id, topology and measurements to an
' editor, and lets a new surface be picked into the owner.
Imports GH_IO.Serialization

Imports Rhino.Geometry
Imports Rhino.Display

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a Rhino Surface Geometry class.
  ''' </summary>
  Public Class GH_Surface
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region "uv"
    ''' <summary>
    ''' Key for the point-on-face cache. It sorts by u first and by v only when the u values are
    ''' equal, so (1,5) comes before (2,0), and (1,2) before (1,3). Comparison uses exact Double
    ''' values, so only identical parameter pairs share an entry.
    ''' </summary>
    Private Structure uv
      Implements IComparable(Of uv)

      Public u As Double
      Public v As Double

      Public Sub New(ByVal nu As Double, ByVal nv As Double)
        u = nu
        v = nv
      End Sub

      Public Function CompareTo(ByVal other As uv) As Integer Implements IComparable(Of uv).CompareTo
        Dim d As Integer = u.CompareTo(other.u)
        If (d = 0) Then Return v.CompareTo(other.v)
        Return d
      End Function
    End Structure
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal srf As Surface)
      MyBase.New(srf.ToBrep())
    End Sub

    ''' <summary>
    ''' Only a non-null Brep with exactly one face is kept. Anything else leaves the instance empty
    ''' without an exception. A zero-face Brep is refused here, although the Value setter accepts
    ''' one.
    ''' </summary>
    Public Sub New(ByVal brep As Brep)
      If (brep Is Nothing) Then Return
      If (brep.Faces.Count <> 1) Then Return
      Me.m_value = brep
    End Sub

    ''' <summary>
    ''' Reference-only instance: the geometry stays unloaded until LoadGeometry finds this id in a
    ''' document.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
      m_ref_guid = id
    End Sub

    ''' <summary>
    ''' Deep copy: the Brep and any cached mesh are duplicated, so transforming the copy leaves the
    ''' source untouched. Wires and the UV cache are not copied and are rebuilt when needed. A null
    ''' source throws ArgumentNullException.
    ''' </summary>
    Public Sub New(ByVal other As GH_Surface)
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.ReferenceID = other.ReferenceID

      If (other.m_value IsNot Nothing) Then
        Me.m_value = other.m_value.DuplicateBrep()
      End If

      If (other.m_mesh IsNot Nothing) Then
        Me.m_mesh = other.m_mesh.DuplicateMesh()
      End If
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateSurface()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateSurface()
    End Function
    Public Function DuplicateSurface() As GH_Surface
      Return New GH_Surface(Me)
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Uses the tight box from GH_Brep.BrepTightBoundingBox and falls back to the Brep's own
    ''' accurate box when the tight one is invalid. Returns an empty box when no geometry is loaded.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        If (m_value Is Nothing) Then Return Rhino.Geometry.BoundingBox.Empty

        Dim bbox As Rhino.Geometry.BoundingBox = GH_Brep.BrepTightBoundingBox(m_value)

        If bbox.IsValid Then
          Return bbox
        Else
          Return m_value.GetBoundingBox(True)
        End If
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If (m_value Is Nothing) Then Return Rhino.Geometry.BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Surface")
      End Get
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (Not (m_value Is Nothing))
      End Get
    End Property
    ''' <summary>
    ''' Index 0 is the only face whenever a face exists, because the constructor, the setter and
    ''' LoadGeometry refuse Breps with more faces.
    ''' </summary>
    Public ReadOnly Property Face() As BrepFace
      Get
        If (m_value Is Nothing) Then Return Nothing
        Return m_value.Faces(0)
      End Get
    End Property
#End Region

#Region "Fields"
    Public Overrides Property Value() As Brep
      Get
        Return m_value
      End Get
      Set(ByVal brep As Brep)
        ' The mesh, wires and UV answers all derive from the previous Brep, so they are discarded
        ' before the face count is checked.
        m_value = brep
        m_mesh = Nothing
        m_wires = Nothing
        m_UV_LUT.Clear()

        If (m_value Is Nothing) Then Return
        ' Nothing, zero-face and one-face Breps pass; two or more faces raise
        ' InvalidOperationException.
        If (m_value.Faces.Count <= 1) Then Return
        Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
      End Set
    End Property
#End Region

#Region "Interface"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D Surface with trims"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property

    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal id As Guid)
        m_ref_guid = id
      End Set
    End Property
    ''' <summary>
    ''' Clears the caches first. Returns False for unreferenced instances, ids not found in the
    ''' document and objects that are not Breps. The document geometry is duplicated, so later
    ''' in-place edits such as Transform do not change the Rhino object.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
      ClearCaches()
      If (Not IsReferencedGeometry) Then Return False
      Dim obj_ As Rhino.DocObjects.RhinoObject = doc.Objects.Find(m_ref_guid)
      If (obj_ Is Nothing) Then Return False
      If (obj_.Geometry.ObjectType = Rhino.DocObjects.ObjectType.Brep) Then

        m_value = DirectCast(obj_.Geometry.Duplicate(), Brep)

        ' A multi-face Brep would break the one-face rule, so it is dropped and loading reports
        ' failure.
        If (m_value.Faces.Count > 1) Then
          m_value = Nothing
          Return False
        End If

        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' The mesh and wire curves are disposed, not only released. The Brep and the reference id are
    ''' left as they are.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      m_UV_LUT.Clear()
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
      If (m_wires IsNot Nothing) Then
        For Each wire As Curve In m_wires
          wire.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Changes the Brep in place and returns this same instance, not a copy.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If (Not IsValid) Then Return Nothing

      ' Transforms that are not similarities, such as shears or non-uniform scales, need a
      ' deformable Brep, so it is converted first.
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
        If (Not m_value.IsDeformable) Then
          m_value.MakeDeformable()
        End If
      End If

      m_value.Transform(xform)

      ' After an orientation-reversing transform such as a mirror, the Brep is flipped.
      If (xform.SimilarityType = TransformSimilarityType.OrientationReversing) Then
        m_value.Flip()
      End If

      ' The edited geometry no longer matches the document object, so the reference is cut and the
      ' instance now owns its Brep.
      Me.ReferenceID = Guid.Empty
      ClearCaches()

      Return Me
    End Function
    ''' <summary>
    ''' Same in-place pattern as Transform. An arbitrary space morph always needs deformable
    ''' geometry, so there is no similarity test here.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If (Not IsValid) Then Return Nothing

      If (Not m_value.IsDeformable) Then m_value.MakeDeformable()
      xmorph.Morph(m_value)

      Me.ReferenceID = Guid.Empty
      ClearCaches()

      Return Me
    End Function

    ''' <summary>
    ''' Replaces the Brep with one built from the face's untrimmed underlying surface, so all trims
    ''' are lost. The reference id and derived caches are cleared. Returns False only when no
    ''' geometry is loaded.
    ''' </summary>
    Public Function Untrim() As Boolean
      If (m_value Is Nothing) Then Return False
      m_value = m_value.Faces(0).DuplicateSurface().ToBrep()
      m_ref_guid = Guid.Empty
      m_UV_LUT.Clear()
      m_mesh = Nothing
      m_wires = Nothing
      Return True
    End Function

    ''' <summary>
    ''' Memoized trim test. Points inside the trimmed region or on its boundary count as on the
    ''' face; only Exterior gives False. The cache grows with each new (u,v) pair until the Brep
    ''' changes or ClearCaches runs.
    ''' </summary>
    Public Function IsPointOnFace(ByVal u As Double, ByVal v As Double) As Boolean
      If (m_value Is Nothing) Then Return False

      Dim new_uv As New uv(u, v)
      Dim ret As Boolean
      If (m_UV_LUT.TryGetValue(new_uv, ret)) Then Return ret

      ret = (m_value.Faces(0).IsPointOnFace(u, v) <> PointFaceRelation.Exterior)
      m_UV_LUT.Add(new_uv, ret)
      Return ret
    End Function
    ''' <summary>
    ''' Checks the untrimmed parameter rectangle only and ignores trims, allowing 1e-10 of slack on
    ''' every side. For a u domain of [0,1], u = 1.00000000005 passes and u = 1.001 fails.
    ''' </summary>
    Public Function IsPointOnDomain(ByVal u As Double, ByVal v As Double) As Boolean
      If (m_value Is Nothing) Then Return False

      Dim tol As Double
      Dim dom_u As Interval = m_value.Faces(0).Domain(0)
      Dim dom_v As Interval = m_value.Faces(0).Domain(1)

      tol = 0.0000000001 '<- this is paranoia rather than actual tolerance
      If ((dom_u.Min - tol) > u) Then Return False
      If ((dom_u.Max + tol) < u) Then Return False
      If ((dom_v.Min - tol) > v) Then Return False
      If ((dom_v.Max + tol) < v) Then Return False

      Return True
    End Function
#End Region

#Region "Archival"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.ReferenceID)
      ' Referenced geometry is saved as its id alone and reloaded from the document later. Only
      ' geometry this instance owns is written as bytes.
      If (Me.ReferenceID = Guid.Empty) Then
        If (m_value IsNot Nothing) Then
          Dim obj_data As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
          If (obj_data IsNot Nothing) Then
            writer.SetByteArray("ON_Data", obj_data)
          End If
        End If
      End If
      Return True
    End Function
    ''' <summary>
    ''' Resets to an empty, unreferenced state before reading. The id is restored from the archive,
    ''' and ON_Data exists only for geometry that was unreferenced when written. Referenced geometry
    ''' stays unloaded until LoadGeometry.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()
      Me.ReferenceID = Guid.Empty
      m_value = Nothing
      ClearCaches()

      Me.ReferenceID = reader.GetGuid("RefID")
      If (reader.ItemExists("ON_Data")) Then
        Dim obj_data As Byte() = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Brep)(obj_data)
      End If

      Return True
    End Function
#End Region

#Region "Baking"
    ''' <summary>
    ''' Only a loaded, valid Brep is added to the document. obj_guid receives the id returned by
    ''' AddBrep.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then Return False
      If (Not m_value.IsValid) Then Return False
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function
#End Region

#Region "Interface"
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' The shaded mesh is built once and cached. Untrimmed single surfaces use custom parameters:
    ''' the tolerance is one thousandth of the bounding box diagonal, so a diagonal of 50 gives
    ''' 0.05, and the grid count is fixed at 1000. Trimmed faces use
    ''' GH_MeshingUtil.MinimalMeshParams.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      If (Not pl.SupportsShading) Then Return

      If (m_mesh Is Nothing AndAlso m_mesh Is Nothing) Then
        If (m_value Is Nothing) Then Return
        Dim ma_() As Mesh = Nothing

        If m_value.IsSurface Then

          Dim custom_mp As MeshingParameters = MeshingParameters.Minimal
          custom_mp.ComputeCurvature = False
          custom_mp.RefineGrid = True
          custom_mp.SimplePlanes = True
          custom_mp.Tolerance = (Me.Boundingbox.Diagonal.Length / 1000)
          custom_mp.GridMinCount = 1000
          custom_mp.GridMaxCount = 1000

          ma_ = Mesh.CreateFromBrep(m_value, custom_mp)
        Else
          ma_ = Mesh.CreateFromBrep(m_value, GH_MeshingUtil.MinimalMeshParams())
        End If

        If (ma_ Is Nothing) Then
          ' An empty mesh is cached when meshing returns nothing, so the next redraw does not try
          ' again.
          m_mesh = New Mesh()
        ElseIf (ma_.Length = 1) Then
          m_mesh = ma_(0)
        Else
          ' Several meshes are appended into one, so later redraws make a single draw call.
          m_mesh = New Mesh

          For Each ma As Mesh In ma_
            m_mesh.Append(ma)
          Next
        End If

      End If
      If (m_mesh Is Nothing) Then Return
      pl.DrawMeshShaded(m_mesh, material)
    End Sub
    Public Sub DrawViewportWires(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      If (m_value Is Nothing) Then Return
      ' Edge curves are duplicated once and cached. If the call returns Nothing, nothing is drawn
      ' and the next redraw tries again.
      If (m_wires Is Nothing) Then m_wires = m_value.DuplicateEdgeCurves()
      If (m_wires Is Nothing) Then Return
      For Each wire As Curve In m_wires
        pl.DrawCurve(wire, color, thickness)
      Next
    End Sub
#End Region

#Region "Casting"
    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      ' Scripts get a shallow duplicate of the Brep rather than the stored instance.
      Return m_value.DuplicateShallow()
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Caches are cleared before GH_Convert.ToGHSurface fills this instance from the source
      ' object.
      ClearCaches()
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' The branches are tested in order: surface type, then Brep type, then BrepFace type. A broad
    ''' T that passes several tests, such as Object, takes the first branch.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then Return False

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) Then
        ' DuplicateSurface returns the face's underlying surface without its trims.
        Dim srf As Object = m_value.Faces(0).DuplicateSurface()
        target = CType(srf, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim brep As Object = Me.Value.DuplicateShallow()
        target = CType(brep, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface) Then
        ' This hands out the stored face itself, not a duplicate, so changes made through it reach
        ' this instance's Brep.
        Dim face As Object = m_value.Faces(0)
        target = CType(face, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Members"
    Private m_ref_guid As Guid
    Private m_value As Brep
    Private m_mesh As Rhino.Geometry.Mesh
    Private m_wires As Curve()
    ''' <summary>
    ''' Answers cached by IsPointOnFace. The key is the exact (u,v) pair.
    ''' </summary>
    Private m_UV_LUT As New SortedDictionary(Of uv, Boolean)
#End Region

#Region "Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function
    Public Class GH_SurfaceProxy
      Inherits GH_GooProxy(Of GH_Surface)

      Public Sub New(Value As GH_Surface)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The editor is faded out while the surface is picked, and Finally fades it back in even
      ''' when the getter throws. The picked value and reference are copied straight into the
      ''' owner's fields, and then the geometry is reloaded.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          GH_InstanceServer.DocumentEditorFadeOut()
          Dim geo_t As GH_Surface = Grasshopper.Getters.GH_SurfaceGetter.GetSurface()
          If geo_t IsNot Nothing Then
            Owner.m_value = geo_t.m_value
            Owner.m_ref_guid = geo_t.m_ref_guid
            Owner.LoadGeometry()
          End If
        Finally
          GH_InstanceServer.DocumentEditorFadeIn()
        End Try
      End Sub

      ''' <summary>
      ''' A surface cannot be built from text, so parsing always fails.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function

#Region "Reference"
      <System.ComponentModel.Category("Reference"), System.ComponentModel.DisplayName("Object ID"), System.ComponentModel.Description("Object ID of referenced surface"), System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          If (Owner.IsReferencedGeometry) Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(ByVal value As String)
          ' Only referenced instances can be re-pointed. Text that is not a Guid makes the Guid
          ' constructor throw; the exception is swallowed and the old reference is kept. A valid
          ' id clears the caches and reloads the geometry.
          If (Not Owner.IsReferencedGeometry) Then Return
          Try
            Dim id As Guid = New Guid(value)
            Owner.ReferenceID = id
            Owner.ClearCaches()
            Owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property
#End Region

#Region "Topology"
      <System.ComponentModel.Category("Topology"), System.ComponentModel.Description("Number of edges")> _
      Public ReadOnly Property EdgeCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property
      <System.ComponentModel.Category("Topology"), System.ComponentModel.Description("Number of vertices")> _
      Public ReadOnly Property VertexCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return 0
        End Get
      End Property
      <System.ComponentModel.Category("Topology"), System.ComponentModel.Description("Number of loops")> _
      Public ReadOnly Property LoopCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return 1
        End Get
      End Property
#End Region

#Region "Properties"
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("Solid (closed) Surface")> _
      Public ReadOnly Property Solid() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("True if surface is trimmed")> _
      Public ReadOnly Property Trimmed() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Not Owner.Value.IsSurface
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("Valid surface geometry")> _
      Public ReadOnly Property Planar() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Face.IsPlanar()
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("True if surface is singular along u or v")> _
      Public ReadOnly Property Singular() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          If Owner.Face.IsSingular(0) Then Return True
          If Owner.Face.IsSingular(1) Then Return True
          Return False
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("True if surface is closed along u or v")> _
      Public ReadOnly Property Closed() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          If Owner.Face.IsClosed(0) Then Return True
          If Owner.Face.IsClosed(1) Then Return True
          Return False
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("True if surface is periodic along u or v")> _
      Public ReadOnly Property Periodic() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          If Owner.Face.IsPeriodic(0) Then Return True
          If Owner.Face.IsPeriodic(1) Then Return True
          Return False
        End Get
      End Property
      <System.ComponentModel.Category("Properties"), System.ComponentModel.Description("True if surface is deformable")> _
      Public ReadOnly Property Deformable() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsDeformable
        End Get
      End Property
#End Region

#Region "Measurement"
      <System.ComponentModel.Category("Geometry"), System.ComponentModel.Description("Surface area")> _
      Public ReadOnly Property Area() As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          Dim amp As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}" & [Char].ConvertFromUtf32(178), amp.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
      <System.ComponentModel.Category("Geometry"), System.ComponentModel.Description("Surface volume")> _
      Public ReadOnly Property Volume() As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          If Not Owner.Value.IsSolid Then Return "Non-solid surface"
          If Not Owner.Value.IsManifold Then Return "Non-manifold surface"
          Dim vmp As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}" & [Char].ConvertFromUtf32(179), vmp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
#End Region

    End Class
#End Region

  End Class

End Namespace
