Imports System.ComponentModel
Imports Rhino.Geometry
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Goo wrapper for Rhino.Geometry.Circle.
  ''' </summary>
  Public Class GH_Circle : Inherits GH_GeometricGoo(Of Circle)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    ''' <summary>
    ''' Circle.Unset is not a valid circle, so a new empty instance reports IsValid as False until a
    ''' real circle is set.
    ''' </summary>
    Public Sub New()
      MyBase.New(Circle.Unset)
    End Sub
    Public Sub New(circle As Circle)
      MyBase.New(circle)
    End Sub
    ''' <summary>
    ''' The order matters: assigning MyBase.Value duplicates the circle and clears ReferenceID, so
    ''' the reference is copied only afterwards. Swapping the two lines would lose it.
    ''' </summary>
    Public Sub New(other As GH_Circle)
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      MyBase.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Duplicate and DuplicateGeometry both go through DuplicateCircle, so each gives a GH_Circle
    ''' that keeps the reference id.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateCircle()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateCircle()
    End Function
    Public Function DuplicateCircle() As GH_Circle
      Return New GH_Circle(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatCircleValidity(m_value, "Circle")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property
    ''' <summary>
    ''' Invalid circles give an empty box. Otherwise the box is measured on a NURBS copy under
    ''' xform, which leaves m_value untouched.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Empty
      Return m_value.ToNurbsCurve().GetBoundingBox(xform)
    End Function
    Public Overrides Function ToString() As String
      Return GH_Format.FormatCircle(m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D circle"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Circle"
      End Get
    End Property

    ''' <summary>
    ''' A similarity changes this instance in place and returns it. Any other transform returns a
    ''' new GH_Curve and leaves this circle as it was. For example, a uniform scale of 2 doubles the
    ''' radius, but scaling X by 2 and Y by 1 turns the circle into an ellipse, returned as a curve.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Only a similarity keeps a circle circular; anything else yields a curve.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim nc As NurbsCurve = m_value.ToNurbsCurve()
        nc.Transform(xform)
        Return New GH_Curve(nc)
      End If
      m_value.Transform(xform)
      Return Me
    End Function
    ''' <summary>
    ''' Unlike Transform, this always returns a new GH_Curve and does not check IsValid first.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim nc As NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(nc)
      Return New GH_Curve(nc)
    End Function
#End Region

#Region "Casting"
    ''' <summary>
    ''' The conversion writes straight into m_value, so unlike the Value setter it does not clear
    ''' ReferenceID.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToCircle(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' The tests run from the most specific target to the least. A target of Object matches the
    ''' first test and receives the Circle itself. A Plane target receives only the circle's plane,
    ''' so the radius is lost.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_circle) Then
        Dim rc As Object = m_value
        target = DirectCast(rc, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_plane) Then
        Dim rc As Object = m_value.Plane
        target = DirectCast(rc, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_curve) Then
        Dim rc As Object = New GH_Curve(m_value.ToNurbsCurve())
        target = DirectCast(rc, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(Curve)) Then
        Dim rc As Object = m_value.ToNurbsCurve()
        target = DirectCast(rc, T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "I/O"
    ''' <summary>
    ''' Only the plane origin, its X and Y axes and the radius are stored. The Z axis is rebuilt
    ''' from them on Read, and the key names must match those in Read.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim pl As Plane = m_value.Plane
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(pl.Origin.X, pl.Origin.Y, pl.Origin.Z,
                                                       pl.XAxis.X, pl.XAxis.Y, pl.XAxis.Z,
                                                       pl.YAxis.X, pl.YAxis.Y, pl.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      Return True
    End Function
    ''' <summary>
    ''' The whole circle is replaced, but ReferenceID is not changed here.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim gp As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      Dim p As New Point3d(gp.Origin.x, gp.Origin.y, gp.Origin.z)
      Dim x As New Vector3d(gp.XAxis.x, gp.XAxis.y, gp.XAxis.z)
      Dim y As New Vector3d(gp.YAxis.x, gp.YAxis.y, gp.YAxis.z)
      m_value = New Circle(New Plane(p, x, y), reader.GetDouble("Radius"))
      Return True
    End Function
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Invalid circles are not baked, and obj_guid is assigned only when the circle is added.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False
      obj_guid = doc.Objects.AddCircle(m_value, att)
      Return True
    End Function
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' A circle has no surface, so nothing is drawn in the mesh pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' A pen thickness of zero hides the wire. Otherwise CInt converts the thickness to whole
      ' pixels.
      If args.CurvePen.Thickness <> 0 Then
        args.Pipeline.DrawCircle(m_value, args.CurvePen.Color, CInt(args.CurvePen.Thickness))
      End If
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_Circle)
      Public Sub New(nOwner As GH_Circle)
        MyBase.New(nOwner)
      End Sub
      Public Overrides Sub Construct()
        ' The Finally block brings the editor back even when picking fails. A picked circle goes
        ' through the Value setter, which duplicates it and clears the reference.
        Try
          Instances.DocumentEditorFadeOut()
          Dim c As GH_Circle = GH_CircleGetter.GetCircle()
          If c IsNot Nothing Then Owner.Value = c.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      ''' <summary>
      ''' The radius is shown as text in the property grid. Text that does not give a valid double
      ''' is ignored, and a valid value is written directly into m_value, so the reference id stays.
      ''' </summary>
      <Description("Radius of circle"), Category("Geometry")>
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(ByVal Value As String)
          Dim r As Double = StringToNumber(Value)
          If Rhino.RhinoMath.IsValidDouble(r) Then Owner.m_value.Radius = r
        End Set
      End Property
    End Class
#End Region
  End Class

End Namespace
