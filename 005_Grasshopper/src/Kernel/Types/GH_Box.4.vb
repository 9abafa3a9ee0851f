' Wraps a Rhino Box as Grasshopper geometric data and handles validation, bounds, transforms,
' morphs, conversion to other geometry, baking, preview, rendering and serialization. The box
' either holds its own value or refers to a document object by m_ref_id; a non-empty id unsets the
' value until it is loaded again. Boxes with one, two or three collapsed dimensions are handled as
' a planar surface, a line or a point by Brep, Geometry and BakeGeometry, and Transform and Morph
' route through Geometry. DrawViewportMeshes builds a preview mesh once and keeps it in m_mesh,
' and ClearCaches disposes it. The nested proxy exposes the box to a property grid and writes
' edits straight into the owner's fields.
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.FileIO


Namespace Grasshopper.Kernel.Types
  Public Class GH_Box
    Inherits GH_GeometricGoo(Of Box)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_RenderAwareData

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' An invalid input box is repaired with MakeValid before it is stored.
    ''' </summary>
    Public Sub New(box As Box)
      MyBase.New(box)
      If (Not m_value.IsValid) Then m_value.MakeValid()
    End Sub
    ''' <summary>
    ''' Creates a reference to a document object; the box stays unset until geometry is loaded.
    ''' </summary>
    Public Sub New(id As Guid)
      m_ref_id = id
      m_value = Box.Unset
    End Sub
    ''' <summary>
    ''' Value is assigned before ReferenceID, and the ReferenceID setter unsets the value for any
    ''' non-empty id, so a copy of a referenced box keeps the id but holds Box.Unset.
    ''' </summary>
    Public Sub New(other As GH_Box)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBox()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBox()
    End Function
    Public Overloads Function DuplicateBox() As GH_Box
      Return New GH_Box(Me)
    End Function
#End Region

#Region "Methods"
    Public Overrides Property Value As Box
      Get
        Return MyBase.Value
      End Get
      Set(value As Box)
        ' Invalid boxes are passed through MakeValid on every assignment, so this setter never
        ' hands an unrepaired invalid box to the base class.
        If (Not value.IsValid) Then value.MakeValid()
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBoxValidity(m_value, "Box")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (Not m_value.IsValid) Then Return BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property
    ''' <summary>
    ''' Transforms the eight corners and unions them instead of transforming the box itself; the box
    ''' is the convex hull of its corners, so this bounds it under any affine transform without
    ''' changing m_value.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If (Not m_value.IsValid) Then Return BoundingBox.Empty
      Dim pts As Point3d() = m_value.GetCorners()
      Dim bbx As BoundingBox = BoundingBox.Empty

      For i As Integer = 0 To pts.Length - 1
        pts(i).Transform(xform)
        bbx.Union(pts(i))
      Next

      Return bbx
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D oriented box"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Box"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBox(Me)
    End Function
#End Region

#Region "IGH_GeometricGoo"
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set(ByVal value As Guid)
        ' Any non-empty id unloads the stored box so it is reloaded from the referenced object; an
        ' empty id keeps the current value.
        m_ref_id = value
        If (Not m_ref_id.Equals(Guid.Empty)) Then
          m_value = Box.Unset
        End If
        Me.ClearCaches()
      End Set
    End Property
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Unsets the value only for referenced geometry, because local boxes have no source to reload
    ''' from; the cached preview mesh is disposed in every case.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (Me.IsReferencedGeometry) Then
        m_value = Box.Unset
      End If
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      ' Returns Nothing for an invalid box, while Morph returns the box itself in that case.
      If Not IsValid Then Return Nothing

      ' A transform that is not a similarity is applied to the Brep, curve or point from Geometry,
      ' and the result is returned as that type instead of a box.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim brp As Brep = Nothing
        Dim crv As Curve = Nothing
        Dim pts As Rhino.Geometry.Point = Nothing
        Geometry(brp, crv, pts)

        If (brp IsNot Nothing) Then
          brp.Transform(xform)
          Return New GH_Brep(brp)
        End If
        If (crv IsNot Nothing) Then
          crv.Transform(xform)
          Return New GH_Curve(crv)
        End If
        If (pts IsNot Nothing) Then
          pts.Transform(xform)
          Return New GH_Point(pts.Location)
        End If
      End If

      ' Similarity transforms change this instance in place and return it. The reference id is
      ' cleared before ClearCaches, so the moved box no longer points at the document object.
      m_value.Transform(xform)
      m_value.MakeValid()
      m_ref_id = Guid.Empty
      Me.ClearCaches()
      Return Me
    End Function
    ''' <summary>
    ''' The box is always turned into a Brep, curve or point first, since a morph can bend it; the
    ''' result is Nothing when Geometry yields nothing.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Me

      Dim brp As Brep = Nothing
      Dim crv As Curve = Nothing
      Dim pts As Rhino.Geometry.Point = Nothing
      Geometry(brp, crv, pts)

      If (brp IsNot Nothing) Then
        xmorph.Morph(brp)
        Return New GH_Brep(brp)
      End If
      If (crv IsNot Nothing) Then
        ' The LineCurve from Geometry is converted to NURBS before morphing, so its control points
        ' can follow the morph.
        crv = crv.ToNurbsCurve()
        xmorph.Morph(crv)
        Return New GH_Curve(crv)
      End If
      If (pts IsNot Nothing) Then
        xmorph.Morph(pts)
        Return New GH_Point(pts.Location)
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Builds a surface for a box with at most one collapsed (singleton) interval; two or three
    ''' collapsed intervals give Nothing, and Geometry handles those as a line or point.
    ''' </summary>
    Public Function Brep() As Brep
      Dim x As Boolean = m_value.X.IsSingleton
      Dim y As Boolean = m_value.Y.IsSingleton
      Dim z As Boolean = m_value.Z.IsSingleton

      If ((x And y) And z) Then Return Nothing
      If (x And y) Then Return Nothing
      If (x And z) Then Return Nothing
      If (y And z) Then Return Nothing

      Dim v As Point3d() = Nothing

      ' With one axis collapsed, the four corners of the face at parameter 0 on that axis form a
      ' planar quad. For example, with Z collapsed the corners are (0,0,0), (1,0,0), (1,1,0),
      ' (0,1,0), joined with tolerance 0.001.
      If (x) Then
        v = New Point3d(3) {}
        v(0) = m_value.PointAt(0, 0, 0)
        v(1) = m_value.PointAt(0, 1, 0)
        v(2) = m_value.PointAt(0, 1, 1)
        v(3) = m_value.PointAt(0, 0, 1)
      End If
      If (y) Then
        v = New Point3d(3) {}
        v(0) = m_value.PointAt(0, 0, 0)
        v(1) = m_value.PointAt(1, 0, 0)
        v(2) = m_value.PointAt(1, 0, 1)
        v(3) = m_value.PointAt(0, 0, 1)

      End If
      If (z) Then
        v = New Point3d(3) {}
        v(0) = m_value.PointAt(0, 0, 0)
        v(1) = m_value.PointAt(1, 0, 0)
        v(2) = m_value.PointAt(1, 1, 0)
        v(3) = m_value.PointAt(0, 1, 0)
      End If

      If (v IsNot Nothing) Then
        Return Rhino.Geometry.Brep.CreateFromCornerPoints(v(0), v(1), v(2), v(3), 0.001)
      End If

      Return Rhino.Geometry.Brep.CreateFromBox(m_value)
    End Function
    ''' <summary>
    ''' Builds a 24-vertex, six-face quad mesh in which every face has its own four vertices, so
    ''' face k uses indices 4k to 4k+3. Corners are not shared, so computed normals stay per face
    ''' and the edges shade sharp.
    ''' </summary>
    Public Function Mesh() As Mesh
      Dim msh As New Mesh()
      Dim p0 As Point3d = m_value.PointAt(0, 0, 0)
      Dim p1 As Point3d = m_value.PointAt(1, 0, 0)
      Dim p2 As Point3d = m_value.PointAt(1, 1, 0)
      Dim p3 As Point3d = m_value.PointAt(0, 1, 0)

      Dim p4 As Point3d = m_value.PointAt(0, 0, 1)
      Dim p5 As Point3d = m_value.PointAt(1, 0, 1)
      Dim p6 As Point3d = m_value.PointAt(1, 1, 1)
      Dim p7 As Point3d = m_value.PointAt(0, 1, 1)

      ' The bottom face is listed as p0, p3, p2, p1, the reverse order of the top face's p4, p5,
      ' p6, p7, so the two faces have opposite winding.
      msh.Vertices.Add(p0)
      msh.Vertices.Add(p3)
      msh.Vertices.Add(p2)
      msh.Vertices.Add(p1)
      msh.Faces.AddFace(0, 1, 2, 3)

      msh.Vertices.Add(p3)
      msh.Vertices.Add(p0)
      msh.Vertices.Add(p4)
      msh.Vertices.Add(p7)
      msh.Faces.AddFace(4, 5, 6, 7)

      msh.Vertices.Add(p0)
      msh.Vertices.Add(p1)
      msh.Vertices.Add(p5)
      msh.Vertices.Add(p4)
      msh.Faces.AddFace(8, 9, 10, 11)

      msh.Vertices.Add(p1)
      msh.Vertices.Add(p2)
      msh.Vertices.Add(p6)
      msh.Vertices.Add(p5)
      msh.Faces.AddFace(12, 13, 14, 15)

      msh.Vertices.Add(p2)
      msh.Vertices.Add(p3)
      msh.Vertices.Add(p7)
      msh.Vertices.Add(p6)
      msh.Faces.AddFace(16, 17, 18, 19)

      msh.Vertices.Add(p4)
      msh.Vertices.Add(p5)
      msh.Vertices.Add(p6)
      msh.Vertices.Add(p7)
      msh.Faces.AddFace(20, 21, 22, 23)

      ' Normals are computed here so the cached preview mesh can be drawn shaded without further
      ' setup.
      msh.Normals.ComputeNormals()

      Return msh
    End Function
    ''' <summary>
    ''' All three outputs are reset first, so at most one of them is set on return; the result tells
    ''' whether anything was produced.
    ''' </summary>
    Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Rhino.Geometry.Point) As Boolean

      brp = Nothing
      crv = Nothing
      pt = Nothing

      Dim x As Boolean = m_value.X.IsSingleton
      Dim y As Boolean = m_value.Y.IsSingleton
      Dim z As Boolean = m_value.Z.IsSingleton

      ' With all intervals collapsed, the box is a single point at its center.
      If ((x And y) And z) Then
        pt = New Rhino.Geometry.Point(Value.Center)
        Return True
      End If

      ' With two axes collapsed, the line runs along the remaining axis from corner (0,0,0); for
      ' example, X and Y collapsed give a line from (0,0,0) to (0,0,1) in box parameters.
      If (x And y) Then : crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(0, 0, 1)) : Return True : End If
      If (x And z) Then : crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(0, 1, 0)) : Return True : End If
      If (y And z) Then : crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(1, 0, 0)) : Return True : End If

      ' Zero or one collapsed axis goes to Brep, which gives a planar surface or a full box.
      brp = Brep()
      Return (brp IsNot Nothing)
    End Function
    ''' <summary>
    ''' The cached mesh is dropped before the conversion overwrites this instance's value.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      'Do some preprocessing
      ClearCaches()

      If GH_Convert.ToGHBox(source, GH_Conversion.Both, Me) Then Return True

      Return False
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds only when T can hold a Rhino Box, such as Box itself or Object; the struct is
      ' boxed to Object so the generic cast can be made.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_box)) Then
        Dim val As Object = CType(m_value, Object)
        target = CType(val, T)
        Return True
      End If

      Return False
    End Function

#End Region

#Region "I/O Methods"
    ''' <summary>
    ''' The plane is stored as origin, X axis and Y axis (nine numbers), and each interval by its
    ''' two endpoints. For referenced boxes the id is written too, with the geometry as currently
    ''' held.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_id)
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      writer.SetInterval1D("X", New GH_IO.Types.GH_Interval1D(m_value.X(0), m_value.X(1)))
      writer.SetInterval1D("Y", New GH_IO.Types.GH_Interval1D(m_value.Y(0), m_value.Y(1)))
      writer.SetInterval1D("Z", New GH_IO.Types.GH_Interval1D(m_value.Z(0), m_value.Z(1)))
      Return True
    End Function
#End Region

#Region "IGH_BakeAwareData"
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      ' Value returns a copy of the Box structure, so MakeValid here changes only the local box
      ' and not the stored one.
      Dim box As Box = Value
      If Not box.IsValid Then box.MakeValid()
      If Not box.IsValid Then Return False
      ' Collapse is tested by exact zero length here, unlike the IsSingleton test used by Brep and
      ' Geometry.
      Dim x As Boolean = (box.X.Length = 0)
      Dim y As Boolean = (box.Y.Length = 0)
      Dim z As Boolean = (box.Z.Length = 0)
      If ((x And y) And z) Then
        obj_guid = doc.Objects.AddPoint(box.PointAt(0.5, 0.5, 0.5), att)
        Return True
      End If
      ' With two axes of zero length, the corners (0,0,0) and (1,1,1) differ only along the
      ' remaining axis, so this line covers the full remaining extent.
      If ((x And y) Or (x And z) Or (y And z)) Then
        obj_guid = doc.Objects.AddLine(box.PointAt(0, 0, 0), box.PointAt(1, 1, 1), att)
        Return True
      End If
      ' A box with a single zero-length axis is still baked through CreateFromBox, not as the
      ' planar quad that Brep builds.
      Dim brp As Brep = Rhino.Geometry.Brep.CreateFromBox(box)
      If brp Is Nothing Then Return False
      obj_guid = doc.Objects.AddBrep(brp, att)
      Return True
    End Function
#End Region

#Region "Previews"
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' The mesh is built on first draw and reused until ClearCaches disposes it; the second check
      ' returns without drawing if no mesh is available.
      If (m_mesh Is Nothing) Then m_mesh = Me.Mesh()
      If (m_mesh Is Nothing) Then Return
      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Wires are drawn from the box directly, so they need no cache.
      args.Pipeline.DrawBox(m_value, args.Color, args.Thickness)
    End Sub
#End Region

#Region "Rendering"
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Invalid boxes are skipped, so unset referenced geometry adds nothing to the render.
      If Not m_value.IsValid Then Return
      args.Geomety.Add(m_value, materialHint)
    End Sub
#End Region

#Region "Menu Items"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function

    Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)

      Public Sub New(Value As GH_Box)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The editor is faded while the user picks a box, and the Finally block restores it even if
      ''' the getter throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim ghb As GH_Box = Grasshopper.Getters.GH_BoxGetter.GetBox()
          If (ghb IsNot Nothing) Then
            ' Fields are copied directly instead of through the setters, because the ReferenceID
            ' setter would unset the copied value for a referenced box; LoadGeometry then resolves
            ' any reference.
            Owner.m_value = ghb.m_value
            Owner.m_ref_id = ghb.m_ref_id
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub



      <Category("Reference")>
      <DisplayName("Object ID")>
      <Description("Object ID of referenced geometry")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If (Owner.IsReferencedGeometry) Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(value As String)

          ' Edits are ignored for local boxes. A string that is not a valid Guid throws inside the
          ' Try, and the exception is swallowed, so the id stays unchanged.
          If (Not Owner.IsReferencedGeometry) Then Return
          Try
            Dim new_ref_id As New System.Guid(value)
            ' The ReferenceID setter unsets the value and clears caches for the new id, and
            ' LoadGeometry then fetches the geometry it refers to.
            Owner.ReferenceID = new_ref_id
            Owner.ClearCaches()
            Owner.LoadGeometry()

          Catch ex As Exception

          End Try
        End Set
      End Property

      <Category("Properties")>
      <Description("Area of box")>
      Public ReadOnly Property Area As String
        Get
          If (Not Owner.IsValid) Then Return "unset"
          ' Shows three decimals plus the squared unit symbol; for example, an area of 24 shows as
          ' 24.000 followed by the unit and ².
          Return String.Format("{0:0.000} {1}²", Owner.Value.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Properties")>
      <Description("Volume of box")>
      Public ReadOnly Property Volume As String
        Get
          If (Not Owner.IsValid) Then Return "unset"
          Return String.Format("{0:0.000} {1}³", Owner.Value.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry")>
      <Description("Box base-plane origin")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Origin As GH_Point3d_Wrapper
        Get
          ' Plane is a structure, so the wrapper gets a copy of the origin, and edits reach the
          ' box only through the O_Changed callback.
          Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
          Dim pt As Rhino.Geometry.Point3d = pl.Origin
          Dim rc As New GH_Point3d_Wrapper(pt, AddressOf O_Changed)
          pl.Origin = pt
          Return rc
        End Get
      End Property
      ''' <summary>
      ''' The plane is copied, changed and assigned back whole, because setting Origin on the Plane
      ''' property's returned copy would not change the box.
      ''' </summary>
      Private Sub O_Changed(ByVal sender As GH_Point3d_Wrapper, ByVal point As Rhino.Geometry.Point3d)
        Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
        pl.Origin = point
        Owner.m_value.Plane = pl
      End Sub

      <Category("Geometry")>
      <Description("Box base-plane X-axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property XAxis As GH_Vector3d_Wrapper
        Get
          Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
          Dim vx As Rhino.Geometry.Vector3d = pl.XAxis
          Dim rc As New GH_Vector3d_Wrapper(vx, AddressOf X_Changed)
          pl.XAxis = vx
          Return rc
        End Get
      End Property
      Private Sub X_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
        Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
        ' GH_PlaneModifier.Set_X builds the new plane from the edited axis, and the whole plane is
        ' then written back into the owner's box field.
        pl = GH_PlaneModifier.Set_X(pl, vector)
        Owner.m_value.Plane = pl
      End Sub

      <Category("Geometry")>
      <Description("Box base-plane Y-axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property YAxis As GH_Vector3d_Wrapper
        Get
          Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
          Dim vx As Rhino.Geometry.Vector3d = pl.YAxis
          Dim rc As New GH_Vector3d_Wrapper(vx, AddressOf Y_Changed)
          pl.YAxis = vx
          Return rc
        End Get
      End Property
      Private Sub Y_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
        Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane

        ' The same copy-and-assign-back pattern as X_Changed, with Set_Y for the Y axis.
        pl = GH_PlaneModifier.Set_Y(pl, vector)
        Owner.m_value.Plane = pl
      End Sub

      <Category("Geometry")>
      <Description("Box base-plane Z-axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
        Get
          Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
          Dim vx As Rhino.Geometry.Vector3d = pl.ZAxis
          Dim rc As New GH_Vector3d_Wrapper(vx, AddressOf Z_Changed)
          pl.ZAxis = vx
          Return rc
        End Get
      End Property
      Private Sub Z_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
        Dim pl As Rhino.Geometry.Plane = Owner.m_value.Plane
        ' The same copy-and-assign-back pattern, with Set_Z for the Z axis.
        pl = GH_PlaneModifier.Set_Z(pl, vector)
        Owner.m_value.Plane = pl
      End Sub

      <Category("Dimensions")>
      <DisplayName("X Size")>
      <Description("Width of the box (dimension in base plane x-direction)")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property XSize As GH_Interval_Wrapper
        Get
          ' RefreshProperties.All makes the grid re-read every property after an edit, so Area and
          ' Volume follow a changed interval.
          Return New GH_Interval_Wrapper(Owner.m_value.X, AddressOf W_Changed)
        End Get
      End Property
      Private Sub W_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Rhino.Geometry.Interval)
        ' The interval is written straight into the box field, without the MakeValid repair that
        ' the Value setter applies.
        Owner.m_value.X = int
      End Sub

      <Category("Dimensions")>
      <DisplayName("Y Size")>
      <Description("Depth of the box (dimension in base plane y-direction)")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property YSize As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.m_value.Y, AddressOf D_Changed)
        End Get
      End Property
      Private Sub D_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Rhino.Geometry.Interval)
        Owner.m_value.Y = int
      End Sub

      <Category("Dimensions")>
      <DisplayName("Z Size")>
      <Description("Height of the box (dimension in base plane z-direction)")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property ZSize As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.m_value.Z, AddressOf H_Changed)
        End Get
      End Property
      Private Sub H_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Rhino.Geometry.Interval)
        Owner.m_value.Z = int
      End Sub

    End Class
#End Region
#Region "Members"
    ''' <summary>
    ''' Guid.Empty marks a box that holds its own value; any other id marks a reference whose value
    ''' is unset until loaded.
    ''' </summary>
    Protected m_ref_id As Guid = Guid.Empty

#End Region

  End Class
End Namespace
