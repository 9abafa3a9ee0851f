Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Goo wrapper around a plane: an origin with an orthonormal frame.
  ''' </summary>
  Public Class GH_Plane
    Inherits GH_GeometricGoo(Of Plane)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    ''' <summary>
    ''' A default plane is WorldXY, not an invalid or zeroed plane.
    ''' </summary>
    Public Sub New()
      MyBase.New(Plane.WorldXY)
    End Sub
    Public Sub New(ByVal plane As Plane)
      MyBase.New(plane)
    End Sub
    Public Sub New(ByVal other As GH_Plane)
      MyBase.New(other.Value)
    End Sub
    ''' <summary>
    ''' The arguments are the origin, then the X-axis direction, then the Y-axis direction. The
    ''' Plane constructor builds the frame from them, so the Z axis comes from that frame rather
    ''' than from an argument.
    ''' </summary>
    Public Sub New(ByVal ox As Double, ByVal oy As Double, ByVal oz As Double,
                   ByVal xx As Double, ByVal xy As Double, ByVal xz As Double,
                   ByVal yx As Double, ByVal yy As Double, ByVal yz As Double)
      MyBase.New(New Plane(New Point3d(ox, oy, oz), New Vector3d(xx, xy, xz), New Vector3d(yx, yy, yz)))
    End Sub
#End Region

#Region "Goo"
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicatePlane()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicatePlane()
    End Function
    ''' <summary>
    ''' Plane is a structure, so passing m_value copies it and the duplicate shares no state.
    ''' </summary>
    Public Function DuplicatePlane() As GH_Plane
      Return New GH_Plane(m_value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatPlaneValidity(m_value)
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Plane"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A 3D plane (origin and frame)"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatPlane(m_value)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim plane As Plane
      If GH_Convert.ToPlane(source, plane, GH_Conversion.Both) Then
        m_value = plane
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Tests run in order. A request for Object receives the Plane itself, and a GH_Point request
    ''' gets only the origin, losing the axes.
    ''' </summary>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      If GetType(Q).IsAssignableFrom(GetType(Plane)) Then
        Dim obj As Object = m_value
        target = DirectCast(obj, Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Point)) Then
        Dim obj As Object = New GH_Point(m_value.Origin)
        target = DirectCast(obj, Q)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "Geometry"
    ''' <summary>
    ''' A plane has no extent; its box is the origin alone.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return New BoundingBox(m_value.Origin, m_value.Origin)
      End Get
    End Property
    ''' <summary>
    ''' Only the origin is transformed, giving a zero-size box at the moved origin. origin is a
    ''' local copy, so m_value is untouched.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      Dim origin As Point3d = m_value.Origin
      origin.Transform(xform)
      Return New BoundingBox(origin, origin)
    End Function
    ''' <summary>
    ''' The local plane is a copy of m_value, so transforming it leaves this goo unchanged and the
    ''' result is a new goo.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      Dim plane As Plane = m_value
      plane.Transform(xform)
      Return New GH_Plane(plane)
    End Function
    ''' <summary>
    ''' Only the origin passes through the morph and the axes are kept as they were, so a bending
    ''' morph moves the plane without turning it.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim origin As Point3d = xmorph.MorphPoint(m_value.Origin)
      Dim plane As Plane = m_value
      plane.Origin = origin
      Return New GH_Plane(plane)
    End Function
#End Region

#Region "Preview and baking"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>Colours of the plane's x, y and z axes in previews.</summary>
    Public Shared ReadOnly Property UAxisColor As Color = Color.FromArgb(150, 0, 0)
    Public Shared ReadOnly Property VAxisColor As Color = Color.FromArgb(0, 150, 0)
    Public Shared ReadOnly Property WAxisColor As Color = Color.FromArgb(0, 0, 150)

    ''' <summary>
    ''' Uses the preview radius from CentralSettings, a 4-cell grid each way, black grid lines and
    ''' the U and V axis colours.
    ''' </summary>
    Public Shared Sub DrawPlane(pipeline As Rhino.Display.DisplayPipeline, plane As Plane)
      DrawPlane(pipeline, plane, CentralSettings.PreviewPlaneRadius, 4, Color.Black, UAxisColor, VAxisColor)
    End Sub
    ''' <summary>
    ''' A square grid of gridCount cells each way out to the radius, with the x and y axes drawn in their colours.
    ''' </summary>
    Public Shared Sub DrawPlane(pipeline As Rhino.Display.DisplayPipeline, plane As Plane, radius As Double, gridCount As Integer,
                                gridColor As Color, xColor As Color, yColor As Color)
      ' Nothing is drawn for a missing pipeline, an invalid plane or fewer than one cell.
      If pipeline Is Nothing OrElse Not plane.IsValid OrElse gridCount < 1 Then Return
      ' Runs 2·gridCount+1 times and draws one line along each axis per step. For radius 10 and
      ' gridCount 4, t takes -10, -7.5, -5, -2.5, 0, 2.5, 5, 7.5 and 10, giving 9 lines each way.
      For i As Integer = -gridCount To gridCount
        Dim t As Double = radius * i / gridCount
        pipeline.DrawLine(plane.PointAt(-radius, t), plane.PointAt(radius, t), gridColor)
        pipeline.DrawLine(plane.PointAt(t, -radius), plane.PointAt(t, radius), gridColor)
      Next
      ' The axis lines are drawn after the grid, so they lie over the grid lines through the
      ' origin. Each runs from the origin out to the radius in the positive direction only.
      pipeline.DrawLine(plane.Origin, plane.PointAt(radius, 0), xColor)
      pipeline.DrawLine(plane.Origin, plane.PointAt(0, radius), yColor)
    End Sub

    ''' <summary>
    ''' Both preview methods draw nothing for a plane.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    ''' <summary>
    ''' A plane bakes as a point at its origin.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Missing attributes are replaced by the document's defaults.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      obj_guid = doc.Objects.AddPoint(m_value.Origin, att)
      ' Success is judged by AddPoint returning a non-empty id.
      Return obj_guid <> Guid.Empty
    End Function
#End Region

#Region "Serialization"
    ''' <summary>
    ''' Only the origin and the X and Y axes are stored. Read rebuilds the frame from these nine
    ''' numbers through the Plane constructor.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(
        m_value.OriginX, m_value.OriginY, m_value.OriginZ,
        m_value.XAxis.X, m_value.XAxis.Y, m_value.XAxis.Z,
        m_value.YAxis.X, m_value.YAxis.Y, m_value.YAxis.Z))
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reads the "Plane" key written by Write.
      Dim pl As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      m_value = New Plane(New Point3d(pl.Origin.x, pl.Origin.y, pl.Origin.z),
                          New Vector3d(pl.XAxis.x, pl.XAxis.y, pl.XAxis.z),
                          New Vector3d(pl.YAxis.x, pl.YAxis.y, pl.YAxis.z))
      Return True
    End Function
#End Region

  End Class
End Namespace
