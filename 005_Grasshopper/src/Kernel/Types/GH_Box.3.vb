' Wraps a Rhino Box as geometric goo, with validation, transforms, casts to Brep, Mesh and a
' diagonal line, baking as a Brep, shaded and wire preview, and render output. Box is a structure,
' so Transform and Morph change a copy and return new goo. Assignments through Value and
' ReferenceID call ClearCaches first, so base-class cached data is dropped along with the old box.
' Shaded preview and render read CurrentMesh from the base class, while baking builds a fresh Brep
' each time. The nested proxy shows area and volume and lets the origin, axes and per-axis
' intervals be edited, each edit rebuilding the box through Owner.Value.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Geometry
Imports Rhino.Display
Imports Rhino.Geometry
Imports System.ComponentModel


Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Box
    Inherits GH_GeometricGoo(Of Box)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_RenderAwareData
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBox()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBox()
    End Function
    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>An exact copy of this instance.</returns>
    Public Function DuplicateBox() As GH_Box
      Return New GH_Box(Me)
    End Function
    Public Overrides Property Value() As Box
      Get
        Return m_value
      End Get
      Set(value As Box)
        Me.ClearCaches()
        m_value = value
      End Set
    End Property
    ''' <summary>
    ''' Each of the three intervals must be longer than RhinoMath.ZeroTolerance. Because
    ''' Interval.Length is signed, a reversed interval also fails, and a flat box with a zero height
    ''' is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Not [m_value].IsValid Then Return False
        If [m_value].X.Length <= RhinoMath.ZeroTolerance Then Return False
        If [m_value].Y.Length <= RhinoMath.ZeroTolerance Then Return False
        If [m_value].Z.Length <= RhinoMath.ZeroTolerance Then Return False
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' Reports the first failing check in the same order as IsValid and names the dimension
        ' that is too small.
        If Not [m_value].IsValid Then Return "Box definition fails validity testing"
        If [m_value].X.Length <= RhinoMath.ZeroTolerance Then Return "X dimension is miniscule and might not be sufficiently precise"
        If [m_value].Y.Length <= RhinoMath.ZeroTolerance Then Return "Y dimension is miniscule and might not be sufficiently precise"
        If [m_value].Z.Length <= RhinoMath.ZeroTolerance Then Return "Z dimension is miniscule and might not be sufficiently precise"
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Dim bbox As BoundingBox
        bbox = [m_value].BoundingBox
        Return bbox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      ' Copying the structure keeps the stored box in place while its transformed bounds are
      ' measured.
      Dim dup As Box = m_value
      dup.Transform(xform)
      Return dup.BoundingBox
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a 3D box"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Box"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return [m_value].ToString()
    End Function
    Public Overrides Property ReferenceID As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set
        ' Changing the referenced object clears caches before the new id is stored.
        ClearCaches()
        MyBase.ReferenceID = Value
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return MyBase.IsGeometryLoaded
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      Return MyBase.LoadGeometry(doc)
    End Function

    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
    End Sub

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      Dim dup As Box

      dup = Me.Value
      dup.Transform(xform)

      Return New GH_Box(dup)
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim dup As Box

      dup = Me.Value
      If Not xmorph Is Nothing Then xmorph.Morph(dup)

      Return New GH_Box(dup)
    End Function
    Public Function Brep() As Brep
      ' A new Brep is built from the box on every call, so each caller gets its own object.
      Return Brep.CreateFromBox(m_value)
    End Function
    ''' <summary>
    ''' The box is turned into a Brep and meshed with the render-quality preset, and Append merges
    ''' the mesh array from CreateFromBrep into one mesh.
    ''' </summary>
    Public Function Mesh() As Mesh
      Dim dup As New Brep
      dup = Rhino.Geometry.Brep.CreateFromBox(m_value)

      Dim param As MeshingParameters
      param = Rhino.Geometry.MeshingParameters.QualityRenderMesh

      Dim msh As New Mesh
      msh.Append(Rhino.Geometry.Mesh.CreateFromBrep(dup, param))

      Dim i As Integer
      ' The For limit is evaluated once, so only faces that existed before splitting are visited.
      ' Each visited face is passed to SplitQuadFace, and faces the splits add are not revisited.
      For i = 0 To msh.Faces.Count - 1
        msh.Faces.SplitQuadFace(i)
      Next
      Return msh
    End Function
    Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Point) As Boolean
      ' Only brp is assigned, crv and pt keep whatever the caller passed, and the function returns
      ' True in every case.
      brp = Me.Brep()
      Return True
    End Function
    ''' <summary>
    ''' Accepts a Box, another GH_Box, or geometric goo whose script value is one of these. On
    ''' failure m_value is not changed.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If source Is Nothing Then Return False

      If (TypeOf source Is Box) Then
        m_value = CType(source, Box)
        Return True
      End If
      If (TypeOf source Is GH_Box) Then
        m_value = CType(source, GH_Box).Value
        Return True
      End If
      If (TypeOf source Is IGH_GeometricGoo) Then
        Return CastFrom(CType(source, IGH_GeometricGoo).ScriptVariable())
      End If
      Return False
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Box receives the stored value, while Brep and Mesh are built fresh by the methods above.
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(Box))) Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(Brep))) Then
        target = CType(CObj(Brep()), T)
        Return True
      End If
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(Mesh))) Then
        target = CType(CObj(Mesh()), T)
        Return True
      End If
      ' A valid box can become the diagonal of its bounding box, from Min to Max. For example, a
      ' box on the world XY plane spanning 0 to 2, 0 to 3 and 0 to 1 gives the line from (0,0,0)
      ' to (2,3,1). For a rotated box this line runs across the axis-aligned bounds, not the box
      ' corners.
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(GH_Line))) AndAlso m_value.IsValid Then
        Dim diag = New GH_Line(New Line(m_value.BoundingBox.Min, m_value.BoundingBox.Max))
        target = CType(CObj(diag), T)
        Return True
      End If

      Return CastToPriv(target)
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Resetting to the default box first means an archive flagged Nulled leaves that default
      ' rather than older data.
      m_value = Nothing

      Dim nulled As Boolean
      If reader.TryGetBoolean("Nulled", nulled) Then
        If nulled Then Return True
      End If
      Return MyBase.Read(reader)
    End Function
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid boxes are refused before any Brep is built. A null Brep or Guid.Empty from AddBrep
      ' also fails, and obj_guid is set only on success.
      If Not m_value.IsValid Then Return False
      Dim brep As Brep = Me.Brep()
      If brep Is Nothing Then Return False
      Dim id As Guid = doc.Objects.AddBrep(brep, att)
      If id = Guid.Empty Then Return False
      obj_guid = id
      Return True
    End Function
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' A union with the empty box yields the box bounds themselves.
        Dim bbox = BoundingBox.Empty
        bbox.Union(m_value.BoundingBox)
        Return bbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Not Me.IsValid Then Return
      ' Shading needs both a valid box and a cached mesh, and nothing is drawn when either is
      ' missing.
      If CurrentMesh Is Nothing Then Return

      args.Pipeline.DrawMeshShaded(CurrentMesh, args.Material)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not Me.IsValid Then Return
      ' Wires are drawn from the box itself and need no mesh.
      args.Pipeline.DrawBox(Me.m_value, args.Color, args.Thickness)
    End Sub
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Render output uses the same cached mesh as the shaded preview.
      args.AppendMesh(CurrentMesh, args.Color, materialHint)
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BoxProxy(Me)
    End Function

    Public Class GH_BoxProxy
      Inherits GH_GooProxy(Of GH_Box)
      Public Sub New(goo As GH_Box)
        MyBase.New(goo)
      End Sub

      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub
      ' Properties -- General

      <Description("Object ID of referenced geometry")> _
      <Category("Reference")> _
      <DisplayName("Object ID")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          Return Owner.ReferenceID.ToString("D")
        End Get
        Set(str As String)
          ' New Guid throws a FormatException on text that is not a GUID.
          Owner.ReferenceID = New Guid(str)
        End Set
      End Property
      <Description("Area of box")> _
      <Category("Properties")> _
      Public ReadOnly Property Area() As String
        Get
          ' Surface area is 2(xy + xz + yz) from the three interval lengths, so sizes 2, 3 and 1
          ' give 2(6 + 2 + 3) = "22.00 Units" with the square suffix.
          Return (2 * (Owner.Value.X.Length * Owner.Value.Y.Length + Owner.Value.X.Length * Owner.Value.Z.Length + Owner.Value.Z.Length * Owner.Value.Y.Length)).ToString("0.00") & " Units" & GH_Units.SquareSuffix
        End Get
      End Property
      <Description("Volume of box")> _
      <Category("Properties")> _
      Public ReadOnly Property Volume() As String
        Get
          ' Volume is the product of the three lengths, which gives 6.00 for the 2 by 3 by 1 box.
          Return (Owner.Value.X.Length * Owner.Value.Y.Length * Owner.Value.Z.Length).ToString("0.00") & " Units" & GH_Units.CubicSuffix
        End Get
      End Property
      <Description("Box base-plane origin")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Origin() As GH_Point3d_Wrapper
        Get
          ' Moving the origin keeps the axes and intervals, so the whole box translates.
          Return New GH_Point3d_Wrapper(Owner.Value.Plane.Origin, Sub(pt) Owner.Value = New Box(New Plane(pt, Owner.Value.Plane.XAxis, Owner.Value.Plane.YAxis), Owner.Value.X, Owner.Value.Y, Owner.Value.Z))
        End Get
      End Property
      <Description("Box base-plane X-axis")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
        Get
          ' The new X direction is paired with the current Y axis, and the Plane constructor
          ' derives the final axes from those two vectors.
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.XAxis, Sub(v) Owner.Value = New Box(New Plane(Owner.Value.Plane.Origin, v, Owner.Value.Plane.YAxis), Owner.Value.X, Owner.Value.Y, Owner.Value.Z))
        End Get
      End Property
      <Description("Box base-plane Y-axis")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.YAxis, Sub(v) Owner.Value = New Box(New Plane(Owner.Value.Plane.Origin, Owner.Value.Plane.XAxis, v), Owner.Value.X, Owner.Value.Y, Owner.Value.Z))
        End Get
      End Property
      <Description("Box base-plane Z-axis")> _
      <Category("Geometry")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZAxis() As GH_Vector3d_Wrapper
        Get
          ' Only a normal is given here, so the X and Y axes are derived from it and the box may
          ' turn about its new Z axis.
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.ZAxis, Sub(v) Owner.Value = New Box(New Plane(Owner.Value.Plane.Origin, v), Owner.Value.X, Owner.Value.Y, Owner.Value.Z))
        End Get
      End Property
      <Description("Width of the box (dimension in base plane x-direction)")> _
      <Category("Dimensions")> _
      <DisplayName("X Size")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XSize() As GH_Interval_Wrapper
        Get
          ' Each size wrapper replaces one interval, measured along that plane axis from the plane
          ' origin, and keeps the other two.
          Return New GH_Interval_Wrapper(Owner.Value.X, Sub(k) Owner.Value = New Box(Owner.Value.Plane, k, Owner.Value.Y, Owner.Value.Z))
        End Get
      End Property
      <Description("Depth of the box (dimension in base plane y-direction)")> _
      <Category("Dimensions")> _
      <DisplayName("Y Size")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YSize() As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.Value.Y, Sub(k) Owner.Value = New Box(Owner.Value.Plane, Owner.Value.X, k, Owner.Value.Z))
        End Get
      End Property
      <Description("Height of the box (dimension in base plane z-direction)")> _
      <Category("Dimensions")> _
      <DisplayName("Z Size")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZSize() As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.Value.Z, Sub(k) Owner.Value = New Box(Owner.Value.Plane, Owner.Value.X, Owner.Value.Y, k))
        End Get
      End Property

    End Class
  End Class
End Namespace
