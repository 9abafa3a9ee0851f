Imports System.ComponentModel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Utility

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents an oriented box with length, width and height values.
  ''' </summary>
  Public Class GH_Box
    Inherits GH_GeometricGoo(Of Box)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Variables & Buffers"
    ''' <summary>
    ''' Guid.Empty means the box is local and not tied to a document object.
    ''' </summary>
    Protected m_ref_id As Guid = Guid.Empty
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Box"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Box"/> class using a Box geometry.
    ''' </summary>
    ''' <param name="box">The box geometry.</param>
    Public Sub New(box As Box)
      MyBase.New(box)
      ' An invalid box is repaired on construction, the same rule the Value setter applies.
      If Not (m_value.IsValid) Then m_value.MakeValid()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Box"/> class with no data, but a reference set to a GUID.
    ''' </summary>
    ''' <param name="id">The ID of an object in the source document that represents this geometry.</param>
    Public Sub New(id As Guid)
      ' This is a reference-only instance. IsValid and IsGeometryLoaded stay False until the
      ' geometry is loaded.
      m_ref_id = id
      m_value = Box.Unset
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Box"/> class by duplicating another GH_Box object.
    ''' </summary>
    ''' <param name="other">The object to duplicate.</param>
    Public Sub New(other As GH_Box)
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      ' The order matters: the ReferenceID setter resets m_value to Box.Unset whenever the ID is
      ' not empty. A copy of referenced geometry therefore carries the ID but no loaded box, and
      ' IsValid stays False until the geometry is loaded again.
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

    ''' <inheritdoc/>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateBox()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateBox()
    End Function

    ''' <summary>
    ''' Duplicate this data. This method does not copy references.
    ''' </summary>
    Public Function DuplicateBox() As GH_Box
      Return New GH_Box(Me)
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' The value of the box.
    ''' </summary>
    Public Overrides Property Value() As Box
      Get
        Return MyBase.Value
      End Get
      Set(ByVal value As Box)
        ' value is a local copy of the structure, so repairing it before storing leaves the
        ' caller's box untouched.
        If Not (value.IsValid) Then value.MakeValid()
        MyBase.Value = value
      End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether or not this Goo contains valid data.
    ''' Valid data does not ensure that there is also valid geometry.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Gets the boundingbox of the box.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If Not (m_value.IsValid) Then Return BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not (m_value.IsValid) Then Return BoundingBox.Empty
      ' Transforming all eight corners gives the exact bounds of the transformed box. Transforming
      ' an axis-aligned bounding box would overestimate rotated boxes.
      Dim pts As Point3d() = Me.m_value.GetCorners
      Dim bb As BoundingBox = BoundingBox.Empty
      For i As Integer = 0 To pts.Length - 1
        pts(i).Transform(xform)
        bb.Union(pts(i))
      Next
      Return bb
    End Function
    ''' <summary>
    ''' Gets a short description of Box.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D oriented box"
      End Get
    End Property
    ''' <summary>
    ''' Gets the name of Box.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Box"
      End Get
    End Property
    ''' <summary>
    ''' Gets a string description of Box, formatted with width, height and depth.
    ''' </summary>
    ''' <returns>A string description of the Box.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBox(Me)
    End Function
    ''' <summary>
    ''' Gets or sets the Guid of the object this data represents.
    ''' </summary>
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_id
      End Get
      Set
        m_ref_id = Value
        ' Only a non-empty ID discards the current box. Setting Guid.Empty keeps the value.
        If Not (m_ref_id.Equals(Guid.Empty)) Then
          m_value = Box.Unset
        End If
        Me.ClearCaches()
      End Set
    End Property
    ''' <summary>
    ''' Check to see whether the geometry for this object has been loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Clears all cached caches (topology, rendermeshes etc.) in this object.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      ' Referenced geometry is dropped so that it is loaded again from the document. A local box
      ' keeps its value.
      If Me.IsReferencedGeometry Then
        m_value = Box.Unset
      End If
      ' The preview mesh is disposed here and rebuilt on the next DrawViewportMeshes call.
      If Not (m_mesh Is Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub

    ''' <inheritdoc/>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      ' Invalid data returns Nothing here, whereas Morph returns Me unchanged.
      If Not (Me.IsValid) Then Return Nothing

      ' A shear, a non-uniform scale or a projection cannot be held by a Box. The result becomes a
      ' new Brep, Curve or Point goo, and this instance is left unchanged. If Geometry fails, the
      ' code falls through to the in-place transform below.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then

        Dim brp As Brep = Nothing
        Dim crv As Curve = Nothing
        Dim pt As Point = Nothing
        If Me.Geometry(brp, crv, pt) Then
          If Not brp Is Nothing Then
            brp.Transform(xform)
            Return New GH_Brep(brp)
          ElseIf Not crv Is Nothing Then
            crv.Transform(xform)
            Return New GH_Curve(crv)
          ElseIf Not pt Is Nothing Then
            pt.Transform(xform)
            Return New GH_Point(pt.Location)
          End If
        End If

      End If

      ' A similarity transform keeps the result a box. It changes this instance in place and
      ' returns Me. The reference ID is cleared because the box no longer matches the document
      ' object.
      m_value.Transform(xform)
      m_value.MakeValid()
      m_ref_id = Guid.Empty
      Me.ClearCaches()
      Return Me

    End Function
    ''' <summary>
    ''' Morphs a box with parametric Xmorph.
    ''' </summary>
    ''' <param name="xmorph">The morph that we wish to apply to the geometry.</param>
    ''' <returns>A new IGH_GeometricGoo that has been morphed.</returns>
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not (Me.IsValid) Then Return Me

      Dim brp As Brep = Nothing
      Dim crv As Curve = Nothing
      Dim pt As Point = Nothing
      If Me.Geometry(brp, crv, pt) Then

        If Not brp Is Nothing Then
          xmorph.Morph(brp)
          Return New GH_Brep(brp)
        ElseIf Not crv Is Nothing Then
          ' The line from Geometry is turned into a NURBS curve before morphing, so the morph acts
          ' on a general curve rather than on a LineCurve.
          crv = crv.ToNurbsCurve
          xmorph.Morph(crv)
          Return New GH_Curve(crv)
        ElseIf Not pt Is Nothing Then
          xmorph.Morph(pt)
          Return New GH_Point(pt.Location)
        End If

      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Converts this IGH_GeometricObject into a Brep. Degenerate breps may be returned if the box is flat on one or more 
    ''' sides. For instance, a box in the shape of a plane will produce a brep with two faces. Voodoo geometry will be lost
    ''' in this process. For more reliable geometry use the MakeGeometry function.
    ''' </summary>
    ''' <returns>A Brep.</returns>
    Public Function Brep() As Brep
      Dim Xflat As Boolean = m_value.X.IsSingleton
      Dim Yflat As Boolean = m_value.Y.IsSingleton
      Dim Zflat As Boolean = m_value.Z.IsSingleton

      ' Two or more zero-length intervals leave a line or a point, which has no surface, so no
      ' Brep is made.
      If Xflat And Yflat And Zflat Then Return Nothing
      If Xflat And Yflat Then Return Nothing
      If Xflat And Zflat Then Return Nothing
      If Yflat And Zflat Then Return Nothing

      Dim crvs(), pts() As Point3d
      crvs = Nothing

      ' At this point at most one axis is flat, so only one of these blocks runs. Its four corners
      ' go round the face in order, which CreateFromCornerPoints needs to build the single planar
      ' face (tolerance 0.001).
      If (Xflat) Then
        ReDim pts(0 To 3)
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(0, 1, 0)
        pts(2) = m_value.PointAt(0, 1, 1)
        pts(3) = m_value.PointAt(0, 0, 1)
        crvs = pts
      End If

      If (Yflat) Then
        ReDim pts(0 To 3)
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(1, 0, 0)
        pts(2) = m_value.PointAt(1, 0, 1)
        pts(3) = m_value.PointAt(0, 0, 1)
        crvs = pts
      End If

      If (Zflat) Then
        ReDim pts(0 To 3)
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(1, 0, 0)
        pts(2) = m_value.PointAt(1, 1, 0)
        pts(3) = m_value.PointAt(0, 1, 0)
        crvs = pts
      End If

      If Not (crvs Is Nothing) Then
        Return Rhino.Geometry.Brep.CreateFromCornerPoints(crvs(0), crvs(1), crvs(2), crvs(3), 0.001)
      End If

      ' Only a box with no flat axis reaches this line.
      Return Rhino.Geometry.Brep.CreateFromBox(m_value)
    End Function
    ''' <summary>
    ''' Returns a mesh version of this object.
    ''' </summary>
    ''' <returns>A closed mesh or Nothing on error.</returns>
    Public Function Mesh() As Mesh
      Dim rc_mesh As New Mesh
      Dim A, B, C, D, E, F, G, H As Point3d

      A = m_value.PointAt(0, 0, 0)
      B = m_value.PointAt(1, 0, 0)
      C = m_value.PointAt(1, 1, 0)
      D = m_value.PointAt(0, 1, 0)
      E = m_value.PointAt(0, 0, 1)
      F = m_value.PointAt(1, 0, 1)
      G = m_value.PointAt(1, 1, 1)
      H = m_value.PointAt(0, 1, 1)

      With rc_mesh
        ' Each face gets four vertices of its own (24 in total, none shared), so ComputeNormals
        ' gives each face its own flat normals. Corners are listed counter-clockwise as seen from
        ' outside, so the normals point away from the box in a right-handed base plane. For
        ' example, A, D, C, B on the bottom gives -Z.
        .Vertices.Add(A)
        .Vertices.Add(D)
        .Vertices.Add(C)
        .Vertices.Add(B)
        .Faces.AddFace(0, 1, 2, 3)

        .Vertices.Add(D)
        .Vertices.Add(A)
        .Vertices.Add(E)
        .Vertices.Add(H)
        .Faces.AddFace(4, 5, 6, 7)

        .Vertices.Add(A)
        .Vertices.Add(B)
        .Vertices.Add(F)
        .Vertices.Add(E)
        .Faces.AddFace(8, 9, 10, 11)

        .Vertices.Add(B)
        .Vertices.Add(C)
        .Vertices.Add(G)
        .Vertices.Add(F)
        .Faces.AddFace(12, 13, 14, 15)

        .Vertices.Add(C)
        .Vertices.Add(D)
        .Vertices.Add(H)
        .Vertices.Add(G)
        .Faces.AddFace(16, 17, 18, 19)

        .Vertices.Add(E)
        .Vertices.Add(F)
        .Vertices.Add(G)
        .Vertices.Add(H)
        .Faces.AddFace(20, 21, 22, 23)

        .Normals.ComputeNormals()
      End With

      Return rc_mesh
    End Function
    ''' <summary>
    ''' Acquire a valid in-document representation of this goo class.
    ''' </summary>
    ''' <param name="brp">A Brep representation of this box OR</param>
    ''' <param name="crv">A Curve representation of this box OR</param>
    ''' <param name="pt">A Point representation of this box.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Point) As Boolean
      brp = Nothing : crv = Nothing : pt = Nothing

      Dim Xflat As Boolean = m_value.X.IsSingleton
      Dim Yflat As Boolean = m_value.Y.IsSingleton
      Dim Zflat As Boolean = m_value.Z.IsSingleton

      ' Zero-length intervals decide the kind of result: all three flat give a point at the
      ' center, two flat give a line along the remaining axis, and otherwise a Brep is made.
      If Xflat And Yflat And Zflat Then
        pt = New Point(Me.Value.Center) : Return True
      End If

      If Xflat And Yflat Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(0, 0, 1)) : Return True
      End If

      If Xflat And Zflat Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(0, 1, 0)) : Return True
      End If

      If Yflat And Zflat Then
        crv = New LineCurve(Me.Value.PointAt(0, 0, 0), Me.Value.PointAt(1, 0, 0)) : Return True
      End If

      brp = Me.Brep
      Return Not (brp Is Nothing)
    End Function
#End Region

#Region "Casting methods"
    ''' <summary>
    ''' We try to cast from the following Grasshopper types:
    ''' GH_Surface
    ''' GH_Brep
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      'Do not remove this: it can cause problematic Garbage Collection otherwise!
      Me.ClearCaches()
      Return GH_Convert.ToGHBox(source, GH_Conversion.Secondary, Me)
    End Function
    ''' <summary>
    ''' We try to cast to the following type:
    ''' Rhino.Geometry.Box
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      'Target type is box
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_box) Then
        ' A generic T cannot be cast from Box directly. Boxing the structure into Object first
        ' lets CType convert to Box or to any type Box is assignable to.
        Dim ptr As Object = m_value
        target = CType(ptr, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "I/O methods"
    ''' <summary>
    ''' Handles custom serialization.
    ''' For more info read the following article: http://en.wikipedia.org/wiki/Serialization
    ''' </summary>
    ''' <param name="writer">The New format serialization writer.</param>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The reference ID is written even when it is empty. For referenced geometry that is not
      ' loaded, the box is written as Box.Unset.
      writer.SetGuid("RefID", m_ref_id)

      ' Only the origin and the X and Y axes are stored. The Z axis of a plane follows from these
      ' two.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(
                      m_value.Plane.Origin.X,
                      m_value.Plane.Origin.Y,
                      m_value.Plane.Origin.Z,
                      m_value.Plane.XAxis.X,
                      m_value.Plane.XAxis.Y,
                      m_value.Plane.XAxis.Z,
                      m_value.Plane.YAxis.X,
                      m_value.Plane.YAxis.Y,
                      m_value.Plane.YAxis.Z))

      writer.SetInterval1D("X", New GH_IO.Types.GH_Interval1D(m_value.X(0), m_value.X(1)))
      writer.SetInterval1D("Y", New GH_IO.Types.GH_Interval1D(m_value.Y(0), m_value.Y(1)))
      writer.SetInterval1D("Z", New GH_IO.Types.GH_Interval1D(m_value.Z(0), m_value.Z(1)))

      Return True
    End Function
#End Region

#Region "Rhino document I/O"
    ''' <summary>
    ''' Bake the box into a rhino document.
    ''' </summary>
    ''' <param name="doc">The document to bake to.</param>
    ''' <param name="att">The attributes to use for baking.</param>
    ''' <param name="obj_guid">The identifier of the new object is set to this location.</param>
    ''' <returns>True on success or False on error.</returns>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' bx is a copy, so repairing it does not change the value stored in this instance.
      Dim bx As Box = Me.Value
      If Not (bx.IsValid) Then bx.MakeValid()
      If Not (bx.IsValid) Then Return False

      Dim Xflat As Boolean = bx.X.Length = 0
      Dim Yflat As Boolean = bx.Y.Length = 0
      Dim Zflat As Boolean = bx.Z.Length = 0

      If Xflat And Yflat And Zflat Then
        obj_guid = doc.Objects.AddPoint(bx.PointAt(0.5, 0.5, 0.5), att)
        Return True
      End If

      If (Xflat And Yflat) Or (Xflat And Zflat) Or (Yflat And Zflat) Then
        ' With two flat axes the diagonal equals the one non-flat edge. For example, with X and Y
        ' of length 0, PointAt(1,1,1) is the same point as PointAt(0,0,1), so this adds the edge
        ' along Z.
        obj_guid = doc.Objects.AddLine(bx.PointAt(0, 0, 0), bx.PointAt(1, 1, 1), att)
        Return True
      End If

      Dim brepbox As Brep = New GH_Box(bx).Brep()
      If (brepbox Is Nothing) Then Return False
      obj_guid = doc.Objects.AddBrep(brepbox, att)
      Return True
    End Function
#End Region

#Region "IGH_PreviewData Members"

    ''' <summary>
    ''' This is a lazily built preview mesh. It is owned by this instance and released only in
    ''' ClearCaches.
    ''' </summary>
    Dim m_mesh As Mesh

    ''' <summary>
    ''' Gets the clipping box of the preview data.
    ''' </summary>
    ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Draws the mesh on the viewport.
    ''' </summary>
    ''' <param name="vp">The viewport to draw in.</param>
    ''' <param name="pl">The display pipeline used for drawing.</param>
    ''' <param name="material">The material to shade the mesh with.</param>
    Public Sub DrawViewportMeshes(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      If (m_mesh Is Nothing) Then m_mesh = Me.Mesh
      If (m_mesh Is Nothing) Then Exit Sub

      pl.DrawMeshShaded(m_mesh, material)
    End Sub

    ''' <summary>
    ''' Draws the wires on the viewport.
    ''' </summary>
    ''' <param name="vp">The viewport to draw in.</param>
    ''' <param name="pl">The display pipeline used for drawing.</param>
    ''' <param name="color">The wire colour.</param>
    ''' <param name="thickness">The wire thickness.</param>
    Public Sub DrawViewportWires(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, color As Drawing.Color, thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      pl.DrawBox(m_value, color, thickness)
    End Sub

#End Region

#Region "Custom UI"
    ''' <summary>
    ''' Emits a proxy able to enable deeper user interface controls for GH_Box objects.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function
    ''' <summary>
    ''' NOT FOR PUBLIC USE. 3D Box proxy.
    ''' </summary>
    Public Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)

      ''' <summary>
      ''' Initializes a new instance of the <see cref="GH_BoxProxy"/> class.
      ''' </summary>
      Public Sub New(Value As GH_Box)
        MyBase.New(Value)
      End Sub

      <Description("Object ID of referenced geometry"), Category("Reference"), DisplayName("Object ID"), RefreshProperties(RefreshProperties.All)> Public Overloads Property ObjectID() As String
        Get
          ' This shows "none" rather than an empty GUID for local boxes.
          If Not m_owner.IsReferencedGeometry Then Return "none"
          Return String.Format("{0}", m_owner.ReferenceID)
        End Get
        Set(ByVal value As String)
          ' Only geometry that is already referenced can be pointed at a different object. A local
          ' box cannot be turned into a reference here.
          If Not (m_owner.IsReferencedGeometry) Then Exit Property
          Try
            ' An unparsable string throws before ReferenceID is assigned, so the old reference is
            ' kept.
            Dim ID As New Guid(value)
            ' Setting the ID discards the box, and LoadGeometry then fetches it from the document
            ' for the new ID.
            m_owner.ReferenceID = ID
            m_owner.ClearCaches()
            m_owner.LoadGeometry()
          Catch ex As Exception

          End Try
        End Set
      End Property

      <Description("Area of box"), Category("Properties")> Public ReadOnly Property Area() As String
        Get
          If Not (m_owner.IsValid) Then Return "unset"
          Return String.Format("{0:0.000} {1}²", m_owner.Value.Area, GH_Format.RhinoUnitSymbol)
        End Get
      End Property
      <Description("Volume of box"), Category("Properties")> Public ReadOnly Property Volume() As String
        Get
          If Not (m_owner.IsValid) Then Return "unset"
          Return String.Format("{0:0.000} {1}³", m_owner.Value.Volume, GH_Format.RhinoUnitSymbol)
        End Get
      End Property
      <Description("Box base-plane origin"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property Origin As GH_Point3d_Wrapper
        Get
          ' Edits through this proxy write straight to m_owner.m_value and bypass the Value
          ' setter, so MakeValid is not applied to them.
          Dim pl As Plane = m_owner.m_value.Plane
          Return New GH_Point3d_Wrapper(pl.Origin, AddressOf O_Changed)
        End Get
      End Property
      Private Sub O_Changed(sender As GH_Point3d_Wrapper, point As Point3d)
        ' Plane is a structure, so changing the Origin of the returned copy alone would change
        ' nothing. The edited plane has to be written back to m_value.
        Dim pl As Plane = m_owner.m_value.Plane
        pl.Origin = point : m_owner.m_value.Plane = pl
      End Sub
      <Description("Box base-plane X-axis"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property XAxis As GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = m_owner.m_value.Plane
          Return New GH_Vector3d_Wrapper(pln.XAxis, AddressOf X_Changed)
        End Get
      End Property
      Private Sub X_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim pl As Plane = m_owner.m_value.Plane
        pl = GH_PlaneModifier.Set_X(pl, vector)
        m_owner.m_value.Plane = pl
      End Sub
      <Description("Box base-plane Y-axis"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property YAxis As GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = m_owner.m_value.Plane
          Return New GH_Vector3d_Wrapper(pln.YAxis, AddressOf Y_Changed)
        End Get
      End Property
      Private Sub Y_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim pl As Plane = m_owner.m_value.Plane
        pl = GH_PlaneModifier.Set_Y(pl, vector)
        m_owner.m_value.Plane = pl
      End Sub
      <Description("Box base-plane Z-axis"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = m_owner.m_value.Plane
          Return New GH_Vector3d_Wrapper(pln.ZAxis, AddressOf Z_Changed)
        End Get
      End Property
      Private Sub Z_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim pl As Plane = m_owner.m_value.Plane
        pl = GH_PlaneModifier.Set_Z(pl, vector)
        m_owner.m_value.Plane = pl
      End Sub
      <Description("Width of the box (dimension in base plane x-direction)"), Category("Dimensions"), DisplayName("X Size"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property XSize As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(m_owner.m_value.X, AddressOf W_Changed)
        End Get
      End Property
      Private Sub W_Changed(sender As GH_Interval_Wrapper, int As Interval)
        ' The interval is stored as given, including a decreasing one. No MakeValid is applied.
        m_owner.m_value.X = int
      End Sub
      <Description("Depth of the box (dimension in base plane y-direction)"), Category("Dimensions"), DisplayName("Y Size"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property YSize As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(m_owner.m_value.Y, AddressOf D_Changed)
        End Get
      End Property
      Private Sub D_Changed(sender As GH_Interval_Wrapper, int As Interval)
        m_owner.m_value.Y = int
      End Sub
      <Description("Height of the box (dimension in base plane z-direction)"), Category("Dimensions"), DisplayName("Z Size"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property ZSize As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(m_owner.m_value.Z, AddressOf H_Changed)
        End Get
      End Property
      Private Sub H_Changed(sender As GH_Interval_Wrapper, int As Interval)
        m_owner.m_value.Z = int
      End Sub
    End Class
#End Region

  End Class
End Namespace
