' GH_Box holds a Rhino Box as Grasshopper goo, either stored directly or tied to a Rhino document
' object through m_ref_id. When that ID is set, the box is unset and LoadGeometry later rebuilds
' it from the object's frame and geometry. Geometry collapses flat boxes into a brep, line or
' point, and both Morph and non-similarity Transform use that result. A shaded preview mesh is
' built lazily on the first draw or render and is thrown away whenever the box changes. Write and
' Read store the box as a plane plus three intervals, and the nested proxy edits the owner's
' fields directly for the property grid.
Imports System.ComponentModel
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Utility
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Types
  Public Class GH_Box
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Box)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_RenderAwareData

    ''' <summary>
    ''' Cached preview mesh shared by DrawViewportMeshes and AppendRenderGeometry; every change to
    ''' m_value must be followed by DropMesh or ClearCaches, or the preview keeps showing the old
    ''' shape.
    ''' </summary>
    Private m_mesh As Mesh
    ''' <summary>
    ''' Guid.Empty means the box is held locally; any other value names the Rhino object that
    ''' LoadGeometry reads the box from.
    ''' </summary>
    Protected m_ref_id As Guid = Guid.Empty

    #Region "constructors"
    Public Sub New()
      MyBase.New()
      m_ref_id = Guid.Empty
    End Sub
    Public Sub New(ByVal box As Box)
      MyBase.New(box)
      m_ref_id = Guid.Empty
    End Sub
    Public Sub New(ByVal box As BoundingBox)
      MyBase.New(New Box(box))
      m_ref_id = Guid.Empty
    End Sub
    ''' <summary>
    ''' The box starts as Box.Unset, so IsValid and IsGeometryLoaded stay false until LoadGeometry
    ''' fills it from a document.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
      m_ref_id = Guid.Empty
      m_ref_id = id
      m_value = Box.Unset
    End Sub

    ''' <summary>
    ''' Value is copied before ReferenceID, and the ReferenceID setter unsets the box for a
    ''' non-empty ID. A copy of a referenced box therefore starts unloaded, while a local box keeps
    ''' its value. Box is a structure, so the copy is independent.
    ''' </summary>
    Public Sub New(ByVal other As GH_Box)
      m_ref_id = Guid.Empty
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

    ''' <summary>
    ''' Duplicate and DuplicateGeometry both go through the copy constructor, so they share its
    ''' reference-ID behaviour.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBox()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBox()
    End Function
    Public Function DuplicateBox() As GH_Box
      Return New GH_Box(Me)
    End Function
    #End Region

    #Region "properties"
    Public Overrides Property Value() As Box
      Get
        Return MyBase.Value
      End Get
      Set(ByVal value As Box)
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBoxValidity(Me.m_value, "Box")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        ' Invalid or unset boxes report BoundingBox.Empty, so they add nothing when bounds are
        ' unioned.
        If (Not m_value.IsValid) Then Return Rhino.Geometry.BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property
    ''' <summary>
    ''' The eight corners are transformed rather than the box, so shears and projections are also
    ''' covered. The copies are changed, and m_value stays untouched. For example, a unit cube
    ''' scaled by 2 along world X gives corners with x in {0,2}, so the result spans 0 to 2 in X.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If (Not m_value.IsValid) Then Return Rhino.Geometry.BoundingBox.Empty

      Dim corners = m_value.GetCorners()
      Dim bbox As BoundingBox = Rhino.Geometry.BoundingBox.Empty

      ' If fewer than eight corners come back, the empty box is returned without any union.
      If (corners Is Nothing) OrElse (corners.Length < 8) Then Return bbox

      For i As Integer = 0 To corners.Length - 1
        corners(i).Transform(xform)
        bbox.Union(corners(i))
      Next

      Return bbox
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D oriented box"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Box"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBox(Me)
    End Function

    ''' <summary>
    ''' A non-empty ID discards the stored box, so it has to be loaded again. Setting Guid.Empty
    ''' keeps the value, and both cases drop the cached mesh through ClearCaches.
    ''' </summary>
    Public Overrides Property ReferenceID() As System.Guid
      Get
        Return m_ref_id
      End Get
      Set(ByVal _id As System.Guid)
        m_ref_id = _id
        If Not m_ref_id.Equals(Guid.Empty) Then m_value = Box.Unset
        ClearCaches()
      End Set
    End Property
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Caches are cleared first. If the object is missing or has no geometry, the method returns
    ''' False and the box stays as ClearCaches left it. Otherwise the box is aligned to the object's
    ''' frame plane and fitted around its geometry.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      ClearCaches()

      Dim obj = doc.Objects.Find(m_ref_id)
      If (obj Is Nothing) Then Return False
      If (obj.Geometry Is Nothing) Then Return False

      Dim plane As Plane = obj.ObjectFrame(RhinoObject.ObjectFrameFlags.None)
      m_value = New Box(plane, obj.Geometry)
      Return True
    End Function

    Public Overrides Sub ClearCaches()
      ' Only referenced boxes lose their value here; local boxes keep theirs, and the mesh is
      ' dropped in both cases.
      If IsReferencedGeometry Then m_value = Box.Unset

      DropMesh()
    End Sub
    ''' <summary>
    ''' Throws the preview mesh away, so the next draw builds it from the current box.
    ''' </summary>
    Private Sub DropMesh()
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If (Not IsValid) Then Return Nothing

      ' A similarity transform (rotation, translation, uniform scale) still yields a box, but
      ' others such as scale (2,1,1) or a shear do not. In that case the box is turned into a
      ' brep, curve or point, which is transformed and returned as a new goo of another type,
      ' leaving Me unchanged.
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
        Dim brp_A As Brep = Nothing, crv_A As Curve = Nothing, pt_A As Point = Nothing
        Me.Geometry(brp_A, crv_A, pt_A)

        If (brp_A IsNot Nothing) Then
          brp_A.Transform(xform)
          Return New GH_Brep(brp_A)
        ElseIf (crv_A IsNot Nothing) Then
          crv_A.Transform(xform)
          Return New GH_Curve(crv_A)
        ElseIf (pt_A IsNot Nothing) Then
          pt_A.Transform(xform)
          Return New GH_Point(pt_A.Location)
        End If
      End If

      ' This in-place path is reached for similarity transforms, or when Geometry produced
      ' nothing. The ID is cleared so the moved box becomes local, and ClearCaches drops the now
      ' stale mesh.
      m_value.Transform(xform)
      m_ref_id = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    ''' <summary>
    ''' Space morphs can bend geometry, so the box is always converted before morphing. An invalid
    ''' box returns Me unchanged, and Nothing is returned when no geometry could be made.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If (Not IsValid) Then Return Me

      Dim brp As Brep = Nothing, crv As Curve = Nothing, pt As Point = Nothing
      Geometry(brp, crv, pt)

      If (brp IsNot Nothing) Then
        xmorph.Morph(brp)
        Return New GH_Brep(brp)
      ElseIf (crv IsNot Nothing) Then
        ' A LineCurve would stay straight under a morph, so it is turned into NURBS first, which
        ' lets its shape follow the morph.
        crv = crv.ToNurbsCurve()
        xmorph.Morph(crv)
        Return New GH_Curve(crv)
      ElseIf (pt IsNot Nothing) Then
        xmorph.Morph(pt)
        Return New GH_Point(pt.Location)
      End If

      Return Nothing
    End Function

    #End Region

    #Region "methods"
    ''' <summary>
    ''' A direction counts as flat when its interval length is below 1e-10. Two or three flat
    ''' directions return Nothing, because a line or point cannot be a brep. One flat direction
    ''' gives a single planar face, and none gives a full box brep.
    ''' </summary>
    Public Function Brep() As Brep
      If (Not IsValid) Then Return Nothing

      ' Math.Abs is used because a decreasing interval has a negative length.
      Dim _x As Boolean = Math.Abs(m_value.X.Length) < 0.0000000001
      Dim _y As Boolean = Math.Abs(m_value.Y.Length) < 0.0000000001
      Dim _z As Boolean = Math.Abs(m_value.Z.Length) < 0.0000000001

      If (_x And _y And _z) Then
        Return Nothing
      ElseIf (_x And _y) Then
        Return Nothing
      ElseIf (_x And _z) Then
        Return Nothing
      ElseIf (_y And _z) Then
        Return Nothing
      End If

      'Singular, but maybe in a plane?
      Dim _p() As Point3d = Nothing
      ' PointAt takes normalized 0 to 1 parameters along each interval. For X = [0,0], Y = [0,2],
      ' Z = [0,3], only _x is set, and the four points walk the Y-Z rectangle in loop order.
      If (_x) Then _p = New Point3d() {m_value.PointAt(0, 0, 0), m_value.PointAt(0, 1, 0), _
                                       m_value.PointAt(0, 1, 1), m_value.PointAt(0, 0, 1)}
      If (_y) Then _p = New Point3d() {m_value.PointAt(0, 0, 0), m_value.PointAt(1, 0, 0), _
                                       m_value.PointAt(1, 0, 1), m_value.PointAt(0, 0, 1)}
      If (_z) Then _p = New Point3d() {m_value.PointAt(0, 0, 0), m_value.PointAt(1, 0, 0), _
                                       m_value.PointAt(1, 1, 0), m_value.PointAt(0, 1, 0)}

      If (_p IsNot Nothing) Then
        'Singular and planar.
        Return Rhino.Geometry.Brep.CreateFromCornerPoints(_p(0), _p(1), _p(2), _p(3), 0.001)
      End If

      Return Rhino.Geometry.Brep.CreateFromBox(m_value)
    End Function
    ''' <summary>
    ''' Each face gets its own four vertices, 24 in all, rather than sharing the 8 corners.
    ''' ComputeNormals then gives every face flat normals, and the edges shade sharp. An invalid box
    ''' returns an empty mesh rather than Nothing.
    ''' </summary>
    Public Function Mesh() As Mesh
      Dim msh As New Mesh
      If (Not IsValid) Then Return msh

      Dim a = m_value.PointAt(0, 0, 0)
      Dim b = m_value.PointAt(1, 0, 0)
      Dim c = m_value.PointAt(1, 1, 0)
      Dim d = m_value.PointAt(0, 1, 0)

      Dim e = m_value.PointAt(0, 0, 1)
      Dim f = m_value.PointAt(1, 0, 1)
      Dim g = m_value.PointAt(1, 1, 1)
      Dim h = m_value.PointAt(0, 1, 1)

      ' a to d are the corners at the Z start and e to h those at the Z end. The bottom is wound
      ' a, d, c, b (+Y then +X), which gives a normal along -Z, and the top e, f, g, h gives +Z.
      ' For positive intervals on a right-handed plane, all faces point outward.
      msh.Vertices.Add(a)
      msh.Vertices.Add(d)
      msh.Vertices.Add(c)
      msh.Vertices.Add(b)
      msh.Faces.AddFace(0, 1, 2, 3)

      msh.Vertices.Add(d)
      msh.Vertices.Add(a)
      msh.Vertices.Add(e)
      msh.Vertices.Add(h)
      msh.Faces.AddFace(4, 5, 6, 7)

      msh.Vertices.Add(a)
      msh.Vertices.Add(b)
      msh.Vertices.Add(f)
      msh.Vertices.Add(e)
      msh.Faces.AddFace(8, 9, 10, 11)

      msh.Vertices.Add(b)
      msh.Vertices.Add(c)
      msh.Vertices.Add(g)
      msh.Vertices.Add(f)
      msh.Faces.AddFace(12, 13, 14, 15)

      msh.Vertices.Add(c)
      msh.Vertices.Add(d)
      msh.Vertices.Add(h)
      msh.Vertices.Add(g)
      msh.Faces.AddFace(16, 17, 18, 19)

      msh.Vertices.Add(e)
      msh.Vertices.Add(f)
      msh.Vertices.Add(g)
      msh.Vertices.Add(h)
      msh.Faces.AddFace(20, 21, 22, 23)

      msh.Normals.ComputeNormals()

      Return msh
    End Function
    ''' <summary>
    ''' Flatness here uses IsSingleton (equal interval ends), not the 1e-10 length test in Brep. A
    ''' very thin box with a nonzero width still goes to Brep, and if that returns Nothing, this
    ''' method returns False with all three outputs Nothing.
    ''' </summary>
    Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Point) As Boolean
      brp = Nothing
      crv = Nothing
      pt = Nothing

      If (Not IsValid) Then Return False

      Dim _x As Boolean = m_value.X.IsSingleton
      Dim _y As Boolean = m_value.Y.IsSingleton
      Dim _z As Boolean = m_value.Z.IsSingleton

      ' Three collapsed directions give a point at the center. Two collapsed directions give a
      ' line spanning the one remaining interval from its start to its end.
      If (_x And _y And _z) Then
        pt = New Point(Me.Value.Center)
        Return True
      ElseIf (_x And _y) Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(0, 0, 1))
        Return True
      ElseIf (_x And _z) Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(0, 1, 0))
        Return True
      ElseIf (_y And _z) Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(1, 0, 0))
        Return True
      End If

      brp = Me.Brep()
      Return (brp IsNot Nothing)
    End Function
    #End Region

    #Region " casting methods "
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Caches are cleared before conversion, because GH_Convert.ToGHBox writes the result
      ' straight into Me.
      ClearCaches()
      Return GH_Convert.ToGHBox(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The cast succeeds only when T can hold the type stored in GH_TypeLib.t_rc_box; any other
      ' target leaves it untouched and returns False.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_box) Then
        target = DirectCast(CObj(m_value), T)
        Return True
      End If

      Return False
    End Function
    #End Region

    #Region " serialization "
    ''' <summary>
    ''' The plane is stored as its origin and two axes, and the normal is rebuilt from them when
    ''' read. The current value is written even when the box is referenced or unset.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

      writer.SetGuid("RefID", m_ref_id)

      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane( _
                      m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, _
                      m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, _
                      m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))

      writer.SetInterval1D("X", New GH_IO.Types.GH_Interval1D(m_value.X(0), m_value.X(1)))
      writer.SetInterval1D("Y", New GH_IO.Types.GH_Interval1D(m_value.Y(0), m_value.Y(1)))
      writer.SetInterval1D("Z", New GH_IO.Types.GH_Interval1D(m_value.Z(0), m_value.Z(1)))

      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' State is reset first so a file without RefID yields a local box. RefID is optional, while
      ' the plane and the three intervals are read with Get calls.
      ClearCaches()

      m_ref_id = Guid.Empty
      m_value = Box.Unset
      reader.TryGetGuid("RefID", m_ref_id)

      Dim _plane As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      Dim _xval As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("X")
      Dim _yval As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("Y")
      Dim _zval As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("Z")

      Dim _origin As New Point3d(_plane.Origin.x, _plane.Origin.y, _plane.Origin.z)
      Dim _x_axis As New Vector3d(_plane.XAxis.x, _plane.XAxis.y, _plane.XAxis.z)
      Dim _y_axis As New Vector3d(_plane.YAxis.x, _plane.YAxis.y, _plane.YAxis.z)
      ' m_value is assigned directly rather than through the ReferenceID setter, so the stored box
      ' is kept even when a RefID was read.
      m_value = New Box(New Plane(_origin, _x_axis, _y_axis), _
                       New Interval(_xval.a, _xval.b), _
                       New Interval(_yval.a, _yval.b), _
                       New Interval(_zval.a, _zval.b))

      Return True
    End Function
    #End Region

    #Region " building blocks "
    Public Function BakeGeometry(ByVal doc As RhinoDoc, _
                                 ByVal att As ObjectAttributes, _
                                 ByRef obj_guid As Guid) As Boolean _
           Implements IGH_BakeAwareData.BakeGeometry
      ' obj_guid is left untouched when the box is invalid or cannot be converted to geometry.
      Dim box As Box = Me.Value
      If (Not box.IsValid) Then Return False

      Dim rhinoObject As GeometryBase = box.ToGeometryBase()
      If (rhinoObject Is Nothing) Then Return False

      obj_guid = doc.Objects.Add(rhinoObject, att)
      Return True
    End Function
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the same as Boundingbox, so an invalid box adds no extent to the
        ' viewport clipping.
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) _
           Implements IGH_PreviewData.DrawViewportMeshes
      ' The mesh is built on first use and reused on later redraws until DropMesh or ClearCaches
      ' clears it.
      If (m_mesh Is Nothing) Then m_mesh = Mesh()
      If (m_mesh Is Nothing) Then Return

      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) _
           Implements IGH_PreviewData.DrawViewportWires
      ' Drawing is skipped for unloaded boxes and zero-width pens; the pen thickness is cast to
      ' Integer for DrawBox.
      If (Not IsGeometryLoaded) Then Return
      If (args.SurfacePen.Thickness = 0) Then Return

      args.Pipeline.DrawBox(m_value, args.SurfacePen.Color, CInt(args.SurfacePen.Thickness))
    End Sub

    '''<summary>Renders this object as a mesh in the 'Shaded' or 'Rendered' viewport.</summary>
    '''<param name="args">Preview arguments.</param>
    '''<param name="materialHint">Material to use as rendering material.</param>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs, materialHint As RenderMaterial) _
           Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Unlike DrawViewportMeshes, validity is checked first, so an unset box never adds an empty
      ' mesh to the render.
      If (Not m_value.IsValid) Then Return

      If (m_mesh Is Nothing) Then m_mesh = Mesh()
      If (m_mesh Is Nothing) Then Return

      args.AddGeometry(m_mesh, materialHint)
    End Sub
    #End Region

    #Region "Proxy Class"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function
    ''' <summary>
    ''' Each edit writes into Owner.m_value and calls DropMesh rather than ClearCaches. An edited
    ''' referenced box keeps its new value and its reference ID.
    ''' </summary>
    Public Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)
      Public Sub New(ByVal Value As GH_Box)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor fades out while the user picks a box, and Finally restores it even when the
          ' getter throws.
          Instances.DocumentEditorFadeOut()
          Dim box As GH_Box = GH_BoxGetter.GetBox()

          If (box IsNot Nothing) Then
            ' The picked value and ID are copied straight into the owner's fields, skipping the
            ' ReferenceID setter, before a geometry load is attempted.
            Owner.m_value = box.m_value
            Owner.m_ref_id = box.m_ref_id
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      #Region "Custom properties"
      <Category("Reference")> _
       <DisplayName("Object ID")> _
       <Description("Object ID of referenced geometry")> _
       <RefreshProperties(RefreshProperties.All)> _
      Public Property ObjectID As String
        Get
          ' Local boxes show "none".
          If (Owner.IsReferencedGeometry) Then Return String.Format("{0}", Owner.ReferenceID)
          Return "none"
        End Get
        Set(ByVal value As String)
          ' Only referenced boxes accept a new ID. A malformed string makes the Guid constructor
          ' throw before any assignment, and the exception is swallowed, so the owner stays
          ' unchanged.
          If (Owner.IsReferencedGeometry) Then
            Try
              Dim guid = New Guid(value)
              Owner.ReferenceID = guid
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property
      <Category("Properties")> _
       <Description("Area of box")> _
      Public ReadOnly Property Area As String
        Get
          If Not Owner.IsValid Then Return "unset"
          ' Values are shown to three decimals with the document's unit symbol, squared here and
          ' cubed for Volume.
          Return String.Format("{0:0.000} {1}²", Owner.Value.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
      <Category("Properties")> _
       <Description("Volume of box")> _
      Public ReadOnly Property Volume As String
        Get
          If Not Owner.IsValid Then Return "unset"
          Return String.Format("{0:0.000} {1}³", Owner.Value.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry")> _
       <Description("Box base-plane origin")> _
       <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Origin As GH_Point3d_Wrapper
        Get
          With Owner.m_value.Plane
            ' The wrapper gets the current origin and a callback; when the user edits it,
            ' O_Changed writes the point back.
            Return New GH_Point3d_Wrapper(.Origin, AddressOf O_Changed)
          End With
        End Get
      End Property
      Private Sub O_Changed(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
        ' Plane and Box are structures, so the plane is copied, changed and assigned back. Setting
        ' a field on the returned copy would never reach the owner.
        Dim plane As Plane = Owner.m_value.Plane
        plane.Origin = point
        Owner.m_value.Plane = plane
        Owner.DropMesh()
      End Sub

      <Category("Geometry")> _
       <Description("Box base-plane X-axis")> _
       <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XAxis As GH_Vector3d_Wrapper
        Get
          With Owner.m_value.Plane
            Return New GH_Vector3d_Wrapper(.XAxis, AddressOf X_Changed)
          End With
        End Get
      End Property
      Private Sub X_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim plane As Plane = Owner.m_value.Plane
        ' GH_PlaneModifier returns a new plane built around the given X axis, which then replaces
        ' the box plane; Y_Changed and Z_Changed do the same for their axes.
        plane = GH_PlaneModifier.Set_X(plane, vector)
        Owner.m_value.Plane = plane
        Owner.DropMesh()
      End Sub

      <Category("Geometry")> _
       <Description("Box base-plane Y-axis")> _
       <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YAxis As GH_Vector3d_Wrapper
        Get
          With Owner.m_value.Plane
            Return New GH_Vector3d_Wrapper(.YAxis, AddressOf Y_Changed)
          End With
        End Get
      End Property
      Private Sub Y_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim plane As Plane = Owner.m_value.Plane
        plane = GH_PlaneModifier.Set_Y(plane, vector)
        Owner.m_value.Plane = plane
        Owner.DropMesh()
      End Sub

      <Category("Geometry")> _
       <Description("Box base-plane Z-axis")> _
       <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
        Get
          With Owner.m_value.Plane
            Return New GH_Vector3d_Wrapper(.ZAxis, AddressOf Z_Changed)
          End With
        End Get
      End Property
      Private Sub Z_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim plane As Plane = Owner.m_value.Plane
        plane = GH_PlaneModifier.Set_Z(plane, vector)
        Owner.m_value.Plane = plane
        Owner.DropMesh()
      End Sub

      <Category("Dimensions")> _
       <DisplayName("X Size")> _
       <Description("Width of the box (dimension in base plane x-direction)")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XSize As GH_Interval_Wrapper
        Get
          With Owner.m_value
            Return New GH_Interval_Wrapper(.X, AddressOf W_Changed)
          End With
        End Get
      End Property
      Private Sub W_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        ' The whole X interval is replaced. Reversed or zero-length intervals are stored as given
        ' and are only caught later by the validity and flatness checks.
        Owner.m_value.X = int
        Owner.DropMesh()
      End Sub

      <Category("Dimensions")> _
       <DisplayName("Y Size")> _
       <Description("Depth of the box (dimension in base plane y-direction)")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YSize As GH_Interval_Wrapper
        Get
          With Owner.m_value
            Return New GH_Interval_Wrapper(.Y, AddressOf D_Changed)
          End With
        End Get
      End Property
      Private Sub D_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        Owner.m_value.Y = int
        Owner.DropMesh()
      End Sub

      <Category("Dimensions")> _
       <DisplayName("Z Size")> _
       <Description("Height of the box (dimension in base plane z-direction)")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZSize As GH_Interval_Wrapper
        Get
          With Owner.m_value
            Return New GH_Interval_Wrapper(.Z, AddressOf H_Changed)
          End With
        End Get
      End Property
      Private Sub H_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        Owner.m_value.Z = int
        Owner.DropMesh()
      End Sub
      #End Region
    End Class
    #End Region
  End Class
End Namespace
