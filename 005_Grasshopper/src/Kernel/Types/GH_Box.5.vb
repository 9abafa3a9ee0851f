' Wraps a Rhino oriented box as Grasshopper geometric data, either held locally or tied to a
' document object through a reference ID that unsets the value until geometry is reloaded.
' Degenerate boxes, with one, two or three zero-width intervals, are turned into a planar surface,
' a line or a point by Geometry, and that result feeds Transform, Morph and baking. Previews draw
' a shaded mesh that is built lazily and cached in m_mesh, so every change to the box must drop
' that mesh through ClearCaches or DropMesh. The nested proxy exposes the box to a property grid,
' and edits write straight into the owner's fields.
Option Strict On
Imports System.Linq
Imports System.ComponentModel

Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime

Imports GH_IO.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  Public Class GH_Box
    Inherits GH_GeometricGoo(Of Box)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Constructors "

    Public Sub New()
      m_ref_id = Guid.Empty
    End Sub

    Public Sub New(ByVal box As Box)
      MyBase.New(box)
      m_ref_id = Guid.Empty
      ' Box is a structure, so MakeValid repairs this instance's copy and leaves the caller's box
      ' untouched.
      If (Not m_value.IsValid) Then m_value.MakeValid()
    End Sub

    Public Sub New(ByVal id As Guid)
      ' An unloaded reference starts as Box.Unset, so IsValid and IsGeometryLoaded stay False
      ' until the referenced geometry is loaded.
      m_ref_id = Guid.Empty

      m_ref_id = id
      m_value = Box.Unset
    End Sub

    Public Sub New(ByVal other As GH_Box)
      m_ref_id = Guid.Empty

      ' Both assignments go through the property setters. Because ReferenceID is set last, copying
      ' a box with a non-empty ID also resets the copied value to Box.Unset in that setter.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Value = other.Value
      ReferenceID = other.ReferenceID
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Both duplicate methods return a new instance built by the copy constructor, so they share
    ''' its handling of references.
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

    Public Overrides Property Value() As Box
      Get
        Return MyBase.Value
      End Get
      Set(ByVal value As Box)
        ' Invalid boxes are repaired before storage. The parameter is a copy, so the caller's
        ' value is not changed.
        If (Not value.IsValid) Then value.MakeValid()
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' The text comes from GH_Format and describes why m_value fails validation, using "Box" as
        ' the subject name.
        Return GH_Format.FormatBoxValidity(m_value, "Box")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        ' An invalid box yields BoundingBox.Empty instead of a box computed from unset intervals.
        If Not Me.m_value.IsValid Then Return Rhino.Geometry.BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If Not Me.m_value.IsValid Then Return Rhino.Geometry.BoundingBox.Empty
      ' The eight corners fully bound an oriented box. Transforming each one and taking their
      ' union gives the axis-aligned bounds of the transformed box without transforming the box
      ' itself.
      Dim pts() As Point3d = Me.m_value.GetCorners

      Dim rc As BoundingBox = Rhino.Geometry.BoundingBox.Empty
      For i As Integer = 0 To pts.Length - 1
        pts(i).Transform(xform)
        ' Union grows rc to include the point. Starting from Empty, the first union makes a
        ' zero-size box at that corner, and later unions widen it.
        rc.Union(pts(i))
      Next

      Return rc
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

#Region " GH_GeometricGoo Members "

    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_id
      End Get
      Set(ByVal value As Guid)
        m_ref_id = value
        ' A non-empty ID means the value must come from the referenced object, so the local box is
        ' unset. An empty ID keeps the current value as local geometry.
        If Not m_ref_id.Equals(Guid.Empty) Then
          m_value = Box.Unset
        End If
        ClearCaches()
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return Me.m_value.IsValid
      End Get
    End Property
    Public Overrides Sub ClearCaches()
      ' Local boxes keep their value, and only referenced ones are unset. The preview mesh is
      ' always dropped because it may no longer match the box.
      If Me.IsReferencedGeometry Then m_value = Box.Unset
      DropMesh()
    End Sub
    Private Sub DropMesh()
      ' The mesh is disposed before the reference is cleared, and the next DrawViewportMeshes call
      ' rebuilds it.
      If Me.m_mesh IsNot Nothing Then
        Me.m_mesh.Dispose()
        Me.m_mesh = Nothing
      End If
    End Sub

    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo

      If Not Me.IsValid Then Return Nothing
      ' A non-similarity, such as a shear or a non-uniform scale, can't be stored as an oriented
      ' box. The box is therefore turned into a brep, line or point, and that converted geometry
      ' is transformed and returned in place of this instance.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim brep As Brep = Nothing
        Dim crv As Curve = Nothing
        Dim pt As Rhino.Geometry.Point = Nothing
        Geometry(brep, crv, pt)

        If brep IsNot Nothing Then
          brep.Transform(xform)
          Return New GH_Brep(brep)
        End If

        If crv IsNot Nothing Then
          crv.Transform(xform)
          Return New GH_Curve(crv)
        End If

        If pt IsNot Nothing Then
          pt.Transform(xform)
          Return New GH_Point(pt.Location)
        End If
      End If

      ' Similarity transforms are applied to this instance in place, and Me is returned.
      ' Non-similar transforms also reach this point when Geometry produced nothing to convert.
      Me.m_value.Transform(xform)
      Me.m_value.MakeValid()
      ' The transformed value no longer matches any referenced object, so the instance becomes
      ' local geometry and its stale mesh is dropped.
      Me.m_ref_id = Guid.Empty
      ClearCaches()
      Return Me

    End Function
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      ' A space morph can bend the box, so the box is always converted to a brep, line or point
      ' first. Nothing is returned when no geometry results.
      If Not Me.IsValid Then Return Me

      Dim brep As Brep = Nothing
      Dim crv As Curve = Nothing
      Dim pt As Rhino.Geometry.Point = Nothing
      Geometry(brep, crv, pt)

      If brep IsNot Nothing Then
        xmorph.Morph(brep)
        Return New GH_Brep(brep)
      End If

      If crv IsNot Nothing Then
        ' The straight LineCurve is converted to a NURBS curve first, which gives the morph
        ' control points it can move.
        crv = crv.ToNurbsCurve
        xmorph.Morph(crv)
        Return New GH_Curve(crv)
      End If

      If pt IsNot Nothing Then
        xmorph.Morph(pt)
        Return New GH_Point(pt.Location)
      End If

      Return Nothing

    End Function

#End Region

#End Region

#Region " Methods "

    Public Function Brep() As Brep
      ' IsSingleton marks an interval whose two ends are equal, which means the box has zero width
      ' along that axis.
      Dim IsXAxisSingleton As Boolean = m_value.X.IsSingleton
      Dim IsYAxisSingleton As Boolean = m_value.Y.IsSingleton
      Dim IsZAxisSingleton As Boolean = m_value.Z.IsSingleton

      ' With two or three zero-width axes, the box is a point or a line and has no surface to
      ' build, so Nothing is returned. Geometry handles those cases itself.
      If IsXAxisSingleton And IsYAxisSingleton And IsZAxisSingleton Then
        Return Nothing

      ElseIf IsXAxisSingleton And IsYAxisSingleton Then
        Return Nothing

      ElseIf IsXAxisSingleton And IsZAxisSingleton Then
        Return Nothing

      ElseIf IsYAxisSingleton And IsZAxisSingleton Then
        Return Nothing

      Else
        Dim pts() As Point3d = Nothing
        ' At most one of the following three blocks runs, because two or more zero-width axes were
        ' already handled above. pts therefore stays Nothing only for a solid box.
        If IsXAxisSingleton Then
          'The Box is a panel whose normal direction is X
          pts = New Point3d(3) {}
          pts(0) = m_value.PointAt(0.0, 0.0, 0.0) '0
          pts(1) = m_value.PointAt(0.0, 1.0, 0.0) '1
          pts(2) = m_value.PointAt(0.0, 1.0, 1.0) '2
          pts(3) = m_value.PointAt(0.0, 0.0, 1.0) '3
        End If

        If IsYAxisSingleton Then
          'The Box is a panel whose normal direction is Y
          pts = New Point3d(3) {}
          pts(0) = m_value.PointAt(0.0, 0.0, 0.0) '0
          pts(1) = m_value.PointAt(1.0, 0.0, 0.0) '1
          pts(2) = m_value.PointAt(1.0, 0.0, 1.0) '2
          pts(3) = m_value.PointAt(0.0, 0.0, 1.0) '3
        End If

        If IsZAxisSingleton Then
          'The Box is a panel whose normal direction is Z
          pts = New Point3d(3) {}
          pts(0) = m_value.PointAt(0.0, 0.0, 0.0) '0
          pts(1) = m_value.PointAt(1.0, 0.0, 0.0) '1
          pts(2) = m_value.PointAt(1.0, 1.0, 0.0) '2
          pts(3) = m_value.PointAt(0.0, 1.0, 0.0) '3
        End If

        If Not pts Is Nothing Then
          ' The four corners of the flat side are joined into a single planar surface, using a
          ' tolerance of 0.001.
          Return Rhino.Geometry.Brep.CreateFromCornerPoints(pts(0), pts(1), pts(2), pts(3), 0.001)

        Else
          Return Rhino.Geometry.Brep.CreateFromBox(m_value)

        End If
      End If
    End Function
    Public Function Mesh() As Mesh
      ' The mesh has 24 vertices, with four separate vertices for each of the six quad faces. Face
      ' k uses vertices 4k to 4k+3, so the bottom face is 0 to 3 and the top face is 20 to 23.
      Dim rc As Mesh = New Mesh()

      'Cache the box corner points.
      Dim p000 As Point3d = m_value.PointAt(0.0, 0.0, 0.0) '0
      Dim p100 As Point3d = m_value.PointAt(1.0, 0.0, 0.0) '1
      Dim p110 As Point3d = m_value.PointAt(1.0, 1.0, 0.0) '2
      Dim p010 As Point3d = m_value.PointAt(0.0, 1.0, 0.0) '3

      Dim p001 As Point3d = m_value.PointAt(0.0, 0.0, 1.0) '4
      Dim p101 As Point3d = m_value.PointAt(1.0, 0.0, 1.0) '5
      Dim p111 As Point3d = m_value.PointAt(1.0, 1.0, 1.0) '6
      Dim p011 As Point3d = m_value.PointAt(0.0, 1.0, 1.0) '7

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p000)
      rc.Vertices.Add(p010)
      rc.Vertices.Add(p110)
      rc.Vertices.Add(p100)

      ' The bottom face lists corners in the order p000, p010, p110, p100. With increasing
      ' intervals, its normal points to -Z, away from the box, and the other faces are wound
      ' outward in the same way.
      rc.Faces.AddFace(0, 1, 2, 3)

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p010)
      rc.Vertices.Add(p000)
      rc.Vertices.Add(p001)
      rc.Vertices.Add(p011)

      rc.Faces.AddFace(4, 5, 6, 7)

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p000)
      rc.Vertices.Add(p100)
      rc.Vertices.Add(p101)
      rc.Vertices.Add(p001)

      rc.Faces.AddFace(8, 9, 10, 11)

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p100)
      rc.Vertices.Add(p110)
      rc.Vertices.Add(p111)
      rc.Vertices.Add(p101)

      rc.Faces.AddFace(12, 13, 14, 15)

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p110)
      rc.Vertices.Add(p010)
      rc.Vertices.Add(p011)
      rc.Vertices.Add(p111)

      rc.Faces.AddFace(16, 17, 18, 19)

      'Add 4 vertices to the mesh.
      rc.Vertices.Add(p001)
      rc.Vertices.Add(p101)
      rc.Vertices.Add(p111)
      rc.Vertices.Add(p011)

      rc.Faces.AddFace(20, 21, 22, 23)

      ' No vertex is shared between faces, so each computed vertex normal comes from one face
      ' only. The box therefore shades with flat faces and sharp edges.
      rc.Normals.ComputeNormals()

      Return rc
    End Function

    ''' <summary>
    ''' Result out-parameters are cleared first, so at most one of brp, crv and pt is set on return.
    ''' The function returns False only when a brep was attempted and Brep returned Nothing.
    ''' </summary>
    Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Rhino.Geometry.Point) As Boolean
      brp = Nothing
      crv = Nothing
      pt = Nothing


      Dim IsXAxisSingleton As Boolean = m_value.X.IsSingleton
      Dim IsYAxisSingleton As Boolean = m_value.Y.IsSingleton
      Dim IsZAxisSingleton As Boolean = m_value.Z.IsSingleton

      If IsXAxisSingleton And IsYAxisSingleton And IsZAxisSingleton Then

        ' When all three axes have zero width, the box collapses to its center point.
        pt = New Rhino.Geometry.Point(Value.Center)
        Return True

      ElseIf IsXAxisSingleton And IsYAxisSingleton Then

        ' Only Z has width here, so the line runs along the box Z direction from parameter 0 to 1.
        ' The two branches below do the same for Y and X.
        crv = New LineCurve(Value.PointAt(0.0, 0.0, 0.0), Value.PointAt(0.0, 0.0, 1.0))
        Return True

      ElseIf IsXAxisSingleton And IsZAxisSingleton Then

        crv = New LineCurve(Value.PointAt(0.0, 0.0, 0.0), Value.PointAt(0.0, 1.0, 0.0))
        Return True

      ElseIf IsYAxisSingleton And IsZAxisSingleton Then

        crv = New LineCurve(Value.PointAt(0.0, 0.0, 0.0), Value.PointAt(1.0, 0.0, 0.0))
        Return True

      Else
        ' A solid box, or one with a single zero-width axis, becomes a closed box brep or a planar
        ' surface.
        brp = Me.Brep()

        Return (brp IsNot Nothing)
      End If
    End Function

#Region " Casting operators "

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Caches are cleared before conversion, so a mesh from the old value can't survive a
      ' successful cast. The conversion itself writes the result into Me.
      ClearCaches()
      Return GH_Convert.ToGHBox(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of TQ)(ByRef target As TQ) As Boolean
      ' Only targets that can hold the type in GH_TypeLib.t_rc_box are accepted. The value is
      ' boxed to Object, so CType can convert it to the generic TQ.
      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_rc_box) Then
        Dim x As Object = m_value
        target = CType(x, TQ)
        Return True
      End If

      Return False
    End Function

#End Region

#End Region

#Region " Serialization interface "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Call writer.SetGuid("RefID", m_ref_id)
      ' Only the plane origin and its X and Y axes are written, which is nine numbers. The Z axis
      ' is not stored separately.
      Call writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      Call writer.SetInterval1D("X", New GH_IO.Types.GH_Interval1D(m_value.X.T0, m_value.X.T1))
      Call writer.SetInterval1D("Y", New GH_IO.Types.GH_Interval1D(m_value.Y.T0, m_value.Y.T1))
      Call writer.SetInterval1D("Z", New GH_IO.Types.GH_Interval1D(m_value.Z.T0, m_value.Z.T1))

      Return True
    End Function

#End Region

#Region " Baking interface "

    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' mbox is a copy of the value, so repairing it here doesn't change the stored box.
      Dim mbox As Box = Me.Value
      If Not mbox.IsValid Then mbox.MakeValid()
      If Not mbox.IsValid Then Return False

      ' Zero widths are tested with exact equality. A box that is thin but not flat therefore
      ' still bakes as a brep.
      Dim ix_zero As Boolean = mbox.X.Length = 0.0
      Dim iy_zero As Boolean = mbox.Y.Length = 0.0
      Dim iz_zero As Boolean = mbox.Z.Length = 0.0

      If ix_zero And iy_zero And iz_zero Then
        'Bake a point.
        obj_guid = doc.Objects.AddPoint(mbox.PointAt(0.5, 0.5, 0.5), att)
        Return True
      ElseIf (ix_zero And iy_zero) Or (ix_zero And iz_zero) Or (iy_zero And iz_zero) Then
        'Bake a line
        obj_guid = doc.Objects.AddLine(mbox.PointAt(0.0, 0.0, 0.0), mbox.PointAt(1, 1, 1), att)
        Return True
      Else
        'Bake a Brep
        Dim BoxAsBrep As Brep = Rhino.Geometry.Brep.CreateFromBox(mbox)
        If BoxAsBrep Is Nothing Then Return False
        obj_guid = doc.Objects.AddBrep(BoxAsBrep, att)
        Return True
      End If

    End Function

#End Region

#Region " Preview Interface "

    ''' <summary>
    ''' This is the cached shaded preview, created on first draw and released by DropMesh whenever
    ''' the box changes.
    ''' </summary>
    Private m_mesh As Mesh

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box follows Boundingbox, so an invalid box clips to BoundingBox.Empty.
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' The mesh is built only once and then reused on later redraws, until an edit or ClearCaches
      ' drops it.
      If m_mesh Is Nothing Then m_mesh = Mesh()
      If m_mesh Is Nothing Then Return
      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Wires are drawn directly from m_value on every call, so no cache is needed for them.
      args.Pipeline.DrawBox(m_value, args.Color, args.Thickness)
    End Sub

#End Region

#Region "Box Goo Proxy"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function

    Public Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)

      Public Sub New(ByVal Value As GH_Box)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The editor is faded while the user picks a box. Finally restores it even if the getter
      ''' throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()

          Dim vol As GH_Box = Grasshopper.Getters.GH_BoxGetter.GetBox()
          If Not vol Is Nothing Then
            ' The value and ID are copied straight into the owner's fields, which bypasses the
            ' Value setter's MakeValid. LoadGeometry then runs on the owner.
            Owner.m_value = vol.m_value
            Owner.m_ref_id = vol.m_ref_id
            Owner.LoadGeometry()
          End If

        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub


      <DisplayName("Object ID")> _
      <Description("Object ID of referenced geometry")> _
      <Category("Reference")> _
      <RefreshProperties( _
      System.ComponentModel.RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          If Me.Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Me.Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(ByVal value As String)
          ' Only boxes that are already referenced accept a new ID. Local boxes ignore edits to
          ' this field.
          If Not Me.Owner.IsReferencedGeometry Then Return

          Try
            ' A string that doesn't parse makes the Guid constructor throw before any assignment,
            ' and the empty Catch leaves the reference unchanged.
            Dim gID As Guid = New Guid(value)
            ' A non-empty ID unsets the owner's value through the ReferenceID setter, and
            ' LoadGeometry then reloads the value from that ID.
            Me.Owner.ReferenceID = gID
            Me.Owner.ClearCaches()
            Me.Owner.LoadGeometry()

          Catch
          End Try
        End Set
      End Property

      <Description("Area of box")> _
      <Category("Properties")> _
      Public ReadOnly Property Area() As String
        Get
          If Not Me.Owner.IsValid Then Return "unset"
          ' The area is formatted with three decimals, followed by the model unit symbol and ². An
          ' area of 12 therefore shows as "12.000" plus the unit symbol and ².
          Return String.Format("{0:0.000} {1}²", Me.Owner.Value.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
      <Description("Volume of box")> _
      <Category("Properties")> _
      Public ReadOnly Property Volume() As String
        Get
          If Not Me.Owner.IsValid Then Return "unset"
          Return String.Format("{0:0.000} {1}³", Me.Owner.Value.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <RefreshProperties( _
         System.ComponentModel.RefreshProperties.All)> _
      <Description("Box base-plane origin")> _
      <Category("Geometry")> _
      Public ReadOnly Property Origin() As Grasshopper.Kernel.Utility.GH_Point3d_Wrapper
        Get
          Dim pln As Plane = Owner.m_value.Plane
          Dim p3d As Point3d = pln.Origin
          ' The wrapper receives a copy of the origin and a callback. Grid edits reach the box
          ' only through O_Changed.
          Dim ghpt As New Grasshopper.Kernel.Utility.GH_Point3d_Wrapper(p3d, AddressOf O_Changed)
          pln.Origin = p3d
          Return ghpt
        End Get
      End Property
      Private Sub O_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Point3d_Wrapper, ByVal point As Point3d)
        ' Plane and Box are structures, so the plane is copied, edited and assigned back into
        ' m_value. The mesh is then dropped so the preview is rebuilt at the new position.
        Dim pln As Plane = Owner.m_value.Plane
        pln.Origin = point
        Owner.m_value.Plane = pln
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
    System.ComponentModel.RefreshProperties.All)> _
      <Description("Box base-plane X-axis")> _
      <Category("Geometry")> _
      Public ReadOnly Property XAxis() As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = Owner.m_value.Plane
          Dim vecX As Vector3d = pln.XAxis
          Dim ghvx As New Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper(vecX, AddressOf X_Changed)
          pln.XAxis = vecX
          Return ghvx
        End Get
      End Property
      Private Sub X_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim pln As Plane = Owner.m_value.Plane
        ' GH_PlaneModifier returns the adjusted plane, which replaces the box plane. The Y and Z
        ' handlers below work the same way.
        pln = Grasshopper.Kernel.Utility.GH_PlaneModifier.Set_X(pln, vector)
        Owner.m_value.Plane = pln
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
        System.ComponentModel.RefreshProperties.All)> _
      <Description("Box base-plane Y-axis")> _
      <Category("Geometry")> _
      Public ReadOnly Property YAxis() As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = Owner.m_value.Plane
          Dim vecY As Vector3d = pln.YAxis
          Dim ghvy As New Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper(vecY, AddressOf Y_Changed)
          pln.YAxis = vecY
          Return ghvy
        End Get
      End Property
      Private Sub Y_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim pln As Plane = Owner.m_value.Plane
        pln = Grasshopper.Kernel.Utility.GH_PlaneModifier.Set_Y(pln, vector)
        Owner.m_value.Plane = pln
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
        System.ComponentModel.RefreshProperties.All)> _
      <Description("Box base-plane Z-axis")> _
      <Category("Geometry")> _
      Public ReadOnly Property ZAxis() As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = Owner.m_value.Plane
          Dim vecZ As Vector3d = pln.ZAxis
          Dim ghvy As New Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper(vecZ, AddressOf Z_Changed)
          pln.ZAxis = vecZ
          Return ghvy
        End Get
      End Property
      Private Sub Z_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim pln As Plane = Owner.m_value.Plane
        pln = Grasshopper.Kernel.Utility.GH_PlaneModifier.Set_Z(pln, vector)
        Owner.m_value.Plane = pln
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
        System.ComponentModel.RefreshProperties.All)> _
      <DisplayName("X Size")> _
      <Category("Dimensions")> _
      <Description("Width of the box (dimension in base plane x-direction)")> _
      Public ReadOnly Property XSize() As Grasshopper.Kernel.Utility.GH_Interval_Wrapper
        Get
          With Me.Owner
            Dim x As Interval = .m_value.X
            ' Interval edits come back through W_Changed, which writes the new X interval directly
            ' into the owner's value.
            Dim ghiw As New Grasshopper.Kernel.Utility.GH_Interval_Wrapper(x, AddressOf W_Changed)
            .m_value.X = x
            Return ghiw
          End With

        End Get
      End Property
      Private Sub W_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Interval_Wrapper, ByVal int As Interval)
        ' The interval is stored as given, bypassing MakeValid in the Value setter. Dropping the
        ' mesh makes the next shaded preview use the new size.
        Me.Owner.m_value.X = int
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
        System.ComponentModel.RefreshProperties.All)> _
      <DisplayName("Y Size")> _
      <Category("Dimensions")> _
      <Description("Depth of the box (dimension in base plane y-direction)")> _
      Public ReadOnly Property YSize() As Grasshopper.Kernel.Utility.GH_Interval_Wrapper
        Get
          With Me.Owner
            Dim y As Interval = .m_value.Y
            Dim ghiy As New Grasshopper.Kernel.Utility.GH_Interval_Wrapper(y, AddressOf D_Changed)
            .m_value.Y = y
            Return ghiy
          End With
        End Get
      End Property
      Private Sub D_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Interval_Wrapper, ByVal int As Interval)
        ' This sets the Y (depth) interval and drops the cached mesh, in the same way as W_Changed
        ' does for X.
        Me.Owner.m_value.Y = int
        Owner.DropMesh()
      End Sub

      <RefreshProperties( _
        System.ComponentModel.RefreshProperties.All)> _
      <DisplayName("Z Size")> _
      <Category("Dimensions")> _
      <Description("Height of the box (dimension in base plane z-direction)")> _
      Public ReadOnly Property ZSize() As Grasshopper.Kernel.Utility.GH_Interval_Wrapper
        Get
          With Me.Owner
            Dim z As Interval = .m_value.Z
            Dim ghiz As New Grasshopper.Kernel.Utility.GH_Interval_Wrapper(z, AddressOf H_Changed)
            .m_value.Z = z
            Return ghiz
          End With
        End Get
      End Property
      Private Sub H_Changed(ByVal sender As Grasshopper.Kernel.Utility.GH_Interval_Wrapper, ByVal int As Interval)
        ' This sets the Z (height) interval and drops the cached mesh, in the same way as
        ' W_Changed does for X.
        Me.Owner.m_value.Z = int
        Owner.DropMesh()
      End Sub
    End Class

#End Region
  End Class
End Namespace
