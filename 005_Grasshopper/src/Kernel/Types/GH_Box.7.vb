' GH_Box wraps a Rhino Box as Grasshopper goo. It holds either a local box or a document reference
' id, in which case the box stays unset until a value is assigned. Geometry and Brep turn boxes
' with collapsed intervals into a point, a line or a planar surface. Transform and Morph use them
' whenever the result can no longer be an oriented box. A preview mesh is built lazily into m_mesh
' and disposed by DropMesh or ClearCaches whenever the box changes. The nested proxy gives
' property-grid editors whose callbacks write straight into the owner's box and drop that mesh.
Imports System.Linq

Imports System.ComponentModel
Imports Grasshopper.Kernel.Utility
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Public Class GH_Box
    Inherits GH_GeometricGoo(Of Box)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal box As Box)
      MyBase.New(box)
    End Sub

    ''' <summary>
    ''' Referenced form: only the id is kept and the box is unset, so IsValid and IsGeometryLoaded
    ''' report False until a value is supplied.
    ''' </summary>
    Public Sub New(ByVal id As System.Guid)
      m_ref_id = id
      m_value = Box.Unset
    End Sub

    ''' <summary>
    ''' Value is copied before ReferenceID, and the ReferenceID setter unsets the box for a
    ''' non-empty id. So a copy of a referenced box ends up holding only the id, while a local box
    ''' keeps its value.
    ''' </summary>
    Public Sub New(ByVal other As GH_Box)
      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      End If
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

#End Region

#Region "Duplication Methods"

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateBox()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateBox()
    End Function

    ''' <summary>
    ''' Both Duplicate overrides route here, so every duplicate goes through the copy constructor
    ''' above.
    ''' </summary>
    Public Function DuplicateBox() As GH_Box
      Return New GH_Box(Me)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' An unset box yields BoundingBox.Empty rather than reading the bounds of Box.Unset, so an
    ''' invalid value adds nothing to unions.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        If Not m_value.IsValid Then Return Rhino.Geometry.BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' The eight corners are transformed, not the box itself, so m_value is untouched. For example,
    ''' a 0..1 square box rotated 45° about world Z moves corner (1,1) to (0, 1.414), giving X from
    ''' -0.707 to 0.707 and Y from 0 to 1.414.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If Not m_value.IsValid Then Return Rhino.Geometry.BoundingBox.Empty
      Dim corners = m_value.GetCorners()
      Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty

      Dim i As Integer
      For i = 0 To corners.Length - 1
        corners(i).Transform(xform)
        bbox.Union(corners(i))
      Next i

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

#End Region

#Region "Methods"

    Public Overrides Function ToString() As String
      Return GH_Format.FormatBox(Me)
    End Function

    ''' <summary>
    ''' A non-empty id discards any local box so the referenced object is the only source. An empty
    ''' id keeps the current value. The preview mesh is dropped in both cases.
    ''' </summary>
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_id
      End Get
      Set(ByVal value As Guid)
        m_ref_id = value
        If Not m_ref_id.Equals(Guid.Empty) Then
          m_value = Box.Unset
        End If
        ClearCaches()
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Referenced boxes lose their value and must be assigned again, while local boxes keep theirs.
    ''' Both lose the cached preview mesh.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then
        m_value = Box.Unset
      End If
      DropMesh()
    End Sub
    ''' <summary>
    ''' Disposes and forgets only the preview mesh, leaving the box value alone. The proxy editors
    ''' rely on this after writing a new value that must survive.
    ''' </summary>
    Private Sub DropMesh()
      If m_mesh IsNot Nothing Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Only similarity transforms keep a box a box, so they are applied in place and Me is
    ''' returned. Shear, non-uniform scale and projection go through Geometry and return new Brep,
    ''' Curve or Point goo, leaving this instance unchanged. If Geometry produces nothing, the code
    ''' falls through to the in-place path.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim brp As Rhino.Geometry.Brep = Nothing, crv As Curve = Nothing, pt As Rhino.Geometry.Point = Nothing
        Geometry(brp, crv, pt)

        If brp IsNot Nothing Then
          brp.Transform(xform)
          Return New GH_Brep(brp)
        ElseIf crv IsNot Nothing Then
          crv.Transform(xform)
          Return New GH_Curve(crv)
        ElseIf pt IsNot Nothing Then
          pt.Transform(xform)
          Return New GH_Point(pt.Location)
        End If
      End If

      ' The id is cleared because the result no longer matches the document object, and
      ' ClearCaches then discards the stale mesh.
      m_value.Transform(xform)
      m_ref_id = Guid.Empty
      ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' A space morph can bend the box, so the result is always converted geometry; an unset box is
    ''' returned as itself and an empty conversion yields Nothing.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Me
      Dim brp As Rhino.Geometry.Brep = Nothing, crv As Curve = Nothing, pt As Rhino.Geometry.Point = Nothing
      Geometry(brp, crv, pt)

      If brp IsNot Nothing Then
        xmorph.Morph(brp)
        Return New GH_Brep(brp)
      ElseIf crv IsNot Nothing Then
        ' The line curve is turned into a NURBS curve before morphing, so the morph works on
        ' control points rather than only the two ends.
        crv = crv.ToNurbsCurve()
        xmorph.Morph(crv)
        Return New GH_Curve(crv)
      ElseIf pt IsNot Nothing Then
        xmorph.Morph(pt)
        Return New GH_Point(pt.Location)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' With two or three singleton intervals the box is a line or a point, not a surface, so
    ''' Nothing is returned and Geometry handles those cases. One singleton gives a planar
    ''' four-corner patch; otherwise a closed box brep is built.
    ''' </summary>
    Public Function Brep() As Rhino.Geometry.Brep
      Dim ptx0 As Boolean = m_value.X.IsSingleton
      Dim ptx1 As Boolean = m_value.Y.IsSingleton
      Dim ptx2 As Boolean = m_value.Z.IsSingleton

      If ptx0 And ptx1 And ptx2 Then Return Nothing
      If ptx0 And ptx1 Then Return Nothing
      If ptx0 And ptx2 Then Return Nothing
      If ptx1 And ptx2 Then Return Nothing

      ' The pair checks above ensure at most one of the following blocks runs. PointAt takes
      ' normalized 0..1 parameters, so for a flat X the four corners are PointAt(0, {0,1}, {0,1}),
      ' a rectangle spanning Y and Z.
      Dim pts As Point3d() = Nothing
      If ptx0 Then
        pts = New Point3d(3) {}
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(0, 1, 0)
        pts(2) = m_value.PointAt(0, 1, 1)
        pts(3) = m_value.PointAt(0, 0, 1)
      End If
      If ptx1 Then
        pts = New Point3d(3) {}
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(1, 0, 0)
        pts(2) = m_value.PointAt(1, 0, 1)
        pts(3) = m_value.PointAt(0, 0, 1)
      End If
      If ptx2 Then
        pts = New Point3d(3) {}
        pts(0) = m_value.PointAt(0, 0, 0)
        pts(1) = m_value.PointAt(1, 0, 0)
        pts(2) = m_value.PointAt(1, 1, 0)
        pts(3) = m_value.PointAt(0, 1, 0)
      End If

      ' 0.001 is the tolerance handed to the corner-point surface constructor.
      If pts IsNot Nothing Then Return Rhino.Geometry.Brep.CreateFromCornerPoints(pts(0), pts(1), pts(2), pts(3), 0.001)

      Return Rhino.Geometry.Brep.CreateFromBox(m_value)
    End Function

    ''' <summary>
    ''' Each of the six quads gets its own four vertices, 24 in total, instead of sharing the 8
    ''' corners. ComputeNormals therefore gives flat per-face normals and hard shaded edges.
    ''' </summary>
    Public Function Mesh() As Rhino.Geometry.Mesh
      Dim output As New Rhino.Geometry.Mesh()
      Dim ptb0 = m_value.PointAt(0, 0, 0)
      Dim ptb1 = m_value.PointAt(1, 0, 0)
      Dim ptb2 = m_value.PointAt(1, 1, 0)
      Dim ptb3 = m_value.PointAt(0, 1, 0)
      Dim ptt0 = m_value.PointAt(0, 0, 1)
      Dim ptt1 = m_value.PointAt(1, 0, 1)
      Dim ptt2 = m_value.PointAt(1, 1, 1)
      Dim ptt3 = m_value.PointAt(0, 1, 1)

      ' The bottom is wound b0, b3, b2, b1, the reverse of the top's t0 to t3 order, so the two
      ' caps' normals point away from each other.
      output.Vertices.Add(ptb0)
      output.Vertices.Add(ptb3)
      output.Vertices.Add(ptb2)
      output.Vertices.Add(ptb1)
      output.Faces.AddFace(0, 1, 2, 3)

      output.Vertices.Add(ptb3)
      output.Vertices.Add(ptb0)
      output.Vertices.Add(ptt0)
      output.Vertices.Add(ptt3)
      output.Faces.AddFace(4, 5, 6, 7)

      output.Vertices.Add(ptb0)
      output.Vertices.Add(ptb1)
      output.Vertices.Add(ptt1)
      output.Vertices.Add(ptt0)
      output.Faces.AddFace(8, 9, 10, 11)

      output.Vertices.Add(ptb1)
      output.Vertices.Add(ptb2)
      output.Vertices.Add(ptt2)
      output.Vertices.Add(ptt1)
      output.Faces.AddFace(12, 13, 14, 15)

      output.Vertices.Add(ptb2)
      output.Vertices.Add(ptb3)
      output.Vertices.Add(ptt3)
      output.Vertices.Add(ptt2)
      output.Faces.AddFace(16, 17, 18, 19)

      output.Vertices.Add(ptt0)
      output.Vertices.Add(ptt1)
      output.Vertices.Add(ptt2)
      output.Vertices.Add(ptt3)
      output.Faces.AddFace(20, 21, 22, 23)

      output.Normals.ComputeNormals()

      Return output
    End Function

    ''' <summary>
    ''' Sets exactly one output or leaves all three Nothing, and returns True when one was set. For
    ''' example, singleton X and Y collapse the box to a line along the base-plane Z direction, from
    ''' PointAt(0,0,0) to PointAt(0,0,1).
    ''' </summary>
    Public Function Geometry(ByRef brp As Rhino.Geometry.Brep, ByRef crv As Curve, ByRef pt As Rhino.Geometry.Point) As Boolean
      brp = Nothing
      crv = Nothing
      pt = Nothing

      Dim ptx0 As Boolean = m_value.X.IsSingleton
      Dim ptx1 As Boolean = m_value.Y.IsSingleton
      Dim ptx2 As Boolean = m_value.Z.IsSingleton

      If ptx0 And ptx1 And ptx2 Then
        pt = New Rhino.Geometry.Point(Value.Center)
        Return True
      ElseIf ptx0 And ptx1 Then
        crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(0, 0, 1))
        Return True
      ElseIf ptx0 And ptx2 Then
        crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(0, 1, 0))
        Return True
      ElseIf ptx1 And ptx2 Then
        crv = New LineCurve(Value.PointAt(0, 0, 0), Value.PointAt(1, 0, 0))
        Return True
      End If

      ' With at most one flat direction left, the brep path decides between a planar patch and a
      ' solid box.
      brp = Brep()
      Return (brp IsNot Nothing)
    End Function

    ''' <summary>
    ''' Caches are cleared first because a successful conversion writes the new box into this
    ''' instance.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ClearCaches()
      Return GH_Convert.ToGHBox(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Only a target type that can hold the type in GH_TypeLib.t_rc_box is served, by boxing
    ''' m_value and casting it; every other request fails.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_box) Then
        Dim ptr As Object = m_value
        target = CType(ptr, T)
        Return True
      End If
      Return False
    End Function

#End Region

#Region "Archive I/O"

    ''' <summary>
    ''' The plane is saved as its origin plus X and Y axes only. Intervals are saved by their start
    ''' and end values, not their length, so their direction is preserved.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_id)
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane( _
        m_value.Plane.Origin.X, _
        m_value.Plane.Origin.Y, _
        m_value.Plane.Origin.Z, _
        m_value.Plane.XAxis.X, _
        m_value.Plane.XAxis.Y, _
        m_value.Plane.XAxis.Z, _
        m_value.Plane.YAxis.X, _
        m_value.Plane.YAxis.Y, _
        m_value.Plane.YAxis.Z))

      writer.SetInterval1D("X", New GH_IO.Types.GH_Interval1D(m_value.X(0), m_value.X(1)))
      writer.SetInterval1D("Y", New GH_IO.Types.GH_Interval1D(m_value.Y(0), m_value.Y(1)))
      writer.SetInterval1D("Z", New GH_IO.Types.GH_Interval1D(m_value.Z(0), m_value.Z(1)))

      Return True
    End Function
#End Region

#Region "3D Conversion"

    ''' <summary>
    ''' Bake collapse is tested by zero length instead of IsSingleton. A full collapse bakes the
    ''' centre point, and two collapsed axes bake the diagonal PointAt(0,0,0) to PointAt(1,1,1),
    ''' which then runs along the one remaining axis. Otherwise a brep is added, planar when one
    ''' axis is flat.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False

      Dim ptx0 = (m_value.X.Length = 0)
      Dim ptx1 = (m_value.Y.Length = 0)
      Dim ptx2 = (m_value.Z.Length = 0)

      If ptx0 And ptx1 And ptx2 Then
        obj_guid = doc.Objects.AddPoint(m_value.PointAt(0.5, 0.5, 0.5), att)
        Return True
      ElseIf (ptx0 And ptx1) Or (ptx0 And ptx2) Or (ptx1 And ptx2) Then
        obj_guid = doc.Objects.AddLine(m_value.PointAt(0, 0, 0), m_value.PointAt(1, 1, 1), att)
        Return True
      Else
        Dim brp = Me.Brep()
        If brp Is Nothing Then Return False
        obj_guid = doc.Objects.AddBrep(brp, att)
        Return True
      End If
    End Function

#End Region

#Region "Previews"

    ''' <summary>
    ''' The preview clipping volume is the untransformed bounding box, so unset boxes clip to
    ''' nothing.
    ''' </summary>
    Public ReadOnly _
    Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Cached preview mesh built by DrawViewportMeshes. Anything that changes m_value must dispose
    ''' it through DropMesh or ClearCaches.
    ''' </summary>
    Private m_mesh As Rhino.Geometry.Mesh

    ''' <summary>
    ''' Built once and reused on later redraws until a value change drops it.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      If m_mesh Is Nothing Then m_mesh = Me.Mesh()
      If m_mesh Is Nothing Then Return
      pl.DrawMeshShaded(m_mesh, material)
    End Sub

    ''' <summary>
    ''' Wires are drawn straight from the box on every redraw and use no cache.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      pl.DrawBox(m_value, color, thickness)
    End Sub

#End Region

#Region "Proxy"

    Public Overloads Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid view of a GH_Box. Each editable getter hands out a wrapper holding the current
    ''' component together with a callback. Editing the wrapper calls the matching Changed routine,
    ''' which writes into the owner's m_value and drops its mesh.
    ''' </summary>
    Public Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)
      Public Sub New(ByVal Value As GH_Box)
        MyBase.New(Value)
      End Sub

      <RefreshProperties(RefreshProperties.All), Category("Reference"), DisplayName("Object ID"), Description("Object ID of referenced geometry")> _
      Public Property ObjectID() As String
        Get
          ' Shown as "none" when the box is local, so the grid never displays an empty id.
          If m_owner.IsReferencedGeometry Then
            Return String.Format("{0}", m_owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(ByVal value As String)
          ' Only a referenced box can be re-pointed. A string that is not a valid Guid makes the
          ' constructor throw, and the catch swallows it, leaving the old id in place.
          If Not m_owner.IsReferencedGeometry Then Return
          Try
            Dim id = New System.Guid(value)
            m_owner.ReferenceID = id
            m_owner.ClearCaches()
            ' The new id has already unset the box through the ReferenceID setter, so geometry is
            ' requested again for the new object.
            m_owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property

      ''' <summary>
      ''' Three decimals plus the document unit symbol; a 2 by 3 by 4 box gives "52.000" followed by
      ''' the squared symbol.
      ''' </summary>
      <Category("Properties"), Description("Area of box")> _
      Public ReadOnly Property Area() As String
        Get
          If Not m_owner.IsValid Then Return "unset"
          Return String.Format("{0:0.000} {1}²", m_owner.Value.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      ''' <summary>
      ''' The same 2 by 3 by 4 box gives "24.000" followed by the cubed symbol.
      ''' </summary>
      <Category("Properties"), Description("Volume of box")> _
      Public ReadOnly Property Volume() As String
        Get
          If Not m_owner.IsValid Then Return "unset"
          Return String.Format("{0:0.000} {1}³", m_owner.Value.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry"), Description("Box base-plane origin"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Origin() As GH_Point3d_Wrapper
        Get
          Dim p = m_owner.m_value.Plane
          Dim point = p.Origin
          Dim stub = New GH_Point3d_Wrapper(point, AddressOf O_Changed)
          p.Origin = point
          Return stub
        End Get
      End Property
      ''' <summary>
      ''' Plane is a structure, so it is copied, edited and assigned back; changing
      ''' m_value.Plane.Origin directly would only alter a temporary copy.
      ''' </summary>
      Private Sub O_Changed(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
        Dim p = m_owner.m_value.Plane
        p.Origin = point
        m_owner.m_value.Plane = p
        m_owner.DropMesh()
      End Sub

      <Category("Geometry"), Description("Box base-plane X-axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
        Get
          Dim p = m_owner.m_value.Plane
          Dim vector = p.XAxis
          Dim stub = New GH_Vector3d_Wrapper(vector, AddressOf X_Changed)
          p.XAxis = vector
          Return stub
        End Get
      End Property
      ''' <summary>
      ''' The new axis goes through GH_PlaneModifier.Set_X and the whole plane is reassigned, for
      ''' the same structure-copy reason as the origin.
      ''' </summary>
      Private Sub X_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim p = m_owner.m_value.Plane
        p = GH_PlaneModifier.Set_X(p, vector)
        m_owner.m_value.Plane = p
        m_owner.DropMesh()
      End Sub

      <Category("Geometry"), Description("Box base-plane Y-axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
        Get
          Dim p = m_owner.m_value.Plane
          Dim vector = p.YAxis
          Dim stub = New GH_Vector3d_Wrapper(vector, AddressOf Y_Changed)
          p.YAxis = vector
          Return stub
        End Get
      End Property

      ''' <summary>
      ''' Same write-back pattern as X_Changed, using Set_Y.
      ''' </summary>
      Private Sub Y_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim p = m_owner.m_value.Plane
        p = GH_PlaneModifier.Set_Y(p, vector)
        m_owner.m_value.Plane = p
        m_owner.DropMesh()
      End Sub

      <Category("Geometry"), Description("Box base-plane Z-axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZAxis() As GH_Vector3d_Wrapper
        Get
          Dim p = m_owner.m_value.Plane
          Dim vector = p.ZAxis
          Dim stub = New GH_Vector3d_Wrapper(vector, AddressOf Z_Changed)
          p.ZAxis = vector
          Return stub
        End Get
      End Property

      ''' <summary>
      ''' Same write-back pattern as X_Changed, using Set_Z.
      ''' </summary>
      Private Sub Z_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        Dim p = m_owner.m_value.Plane
        p = GH_PlaneModifier.Set_Z(p, vector)
        m_owner.m_value.Plane = p
        m_owner.DropMesh()
      End Sub

      <Category("Dimensions"), DisplayName("X Size"), Description("Width of the box (dimension in base plane x-direction)"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XSize() As GH_Interval_Wrapper
        Get
          Dim target = m_owner
          Dim interval = target.m_value.X
          Dim stub = New GH_Interval_Wrapper(interval, AddressOf W_Changed)
          target.m_value.X = interval
          Return stub
        End Get
      End Property

      ''' <summary>
      ''' The interval is replaced wholesale. A singleton interval makes the box flat, so Brep and
      ''' Geometry then return a planar patch instead of a solid.
      ''' </summary>
      Private Sub W_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        m_owner.m_value.X = int
        m_owner.DropMesh()
      End Sub
      <Category("Dimensions"), DisplayName("Y Size"), Description("Depth of the box (dimension in base plane y-direction)"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YSize() As GH_Interval_Wrapper
        Get
          Dim target = m_owner
          Dim interval = target.m_value.Y
          Dim stub = New GH_Interval_Wrapper(interval, AddressOf D_Changed)
          target.m_value.Y = interval
          Return stub
        End Get
      End Property

      ''' <summary>
      ''' Same as W_Changed for the Y interval.
      ''' </summary>
      Private Sub D_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        m_owner.m_value.Y = int
        m_owner.DropMesh()
      End Sub

      <Category("Dimensions"), DisplayName("Z Size"), Description("Height of the box (dimension in base plane z-direction)"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZSize() As GH_Interval_Wrapper
        Get
          Dim target = m_owner
          Dim interval = target.m_value.Z
          Dim stub = New GH_Interval_Wrapper(interval, AddressOf H_Changed)
          target.m_value.Z = interval
          Return stub
        End Get
      End Property

      ''' <summary>
      ''' Same as W_Changed for the Z interval.
      ''' </summary>
      Private Sub H_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
        m_owner.m_value.Z = int
        m_owner.DropMesh()
      End Sub
    End Class

#End Region

  End Class

End Namespace
