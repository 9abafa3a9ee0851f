' Wraps a Rhino Arc value so it can travel through Grasshopper as geometric data, with validity
' reporting, formatting, casting, serialization, baking, viewport drawing and a property-grid
' proxy. Transforms that keep the arc circular edit the stored value in place. Non-similarity
' transforms and space morphs convert a copy to a NURBS curve and return a GH_Curve instead. Write
' and Read must agree on the keys Plane, Radius and the two indexed Angle entries. The nested
' proxy edits the owner's stored arc directly through its grid properties.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Input

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Class that expresses arcs as a data type.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a new goo instance from an existing arc.
    ''' </summary>
    ''' <param name="arc"></param>
    Public Sub New(arc As Arc)
      MyBase.New(arc)
    End Sub

    ''' <summary>
    ''' Duplicates an instance of this class.
    ''' </summary>
    ''' <param name="other">Other arc.</param>
    Public Sub New(other As GH_Arc)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      ' Copies both the arc and the reference id, so the duplicate still points at the same
      ' referenced object.
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Duplicates this object.
    ''' </summary>
    ''' <returns>Duplicate copy of this object.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Duplicate and DuplicateGeometry both route through DuplicateArc, so every copy goes
      ' through the copy constructor.
      Return DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Me.m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property

    ''' <summary>
    ''' Gets the Boundingbox of the goo in local coordinates.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Return Me.m_value.BoundingBox
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox
      ' The transformed box is taken from a NURBS copy of the arc; the stored arc itself is not
      ' changed by this call.
      Return Me.m_value.ToNurbsCurve.GetBoundingBox(xform)
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function

    ''' <summary>
    ''' Gets a user friendly type description for this instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D circular arc"
      End Get
    End Property

    ''' <summary>
    ''' Gets a user friendly type name for this instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Applies a spatial transform to this arc. 
    ''' Transforms that are not similarities turn the arc into a nurbs curve.
    ''' </summary>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' Invalid arcs yield Nothing rather than a transformed result.
      If Not Me.IsValid Then Return Nothing

      ' Only similarity transforms (moves, rotations, uniform scales, mirrors) keep an arc
      ' circular. Anything else, such as scaling by 2 in X and 1 in Y, would make it elliptical,
      ' so a NURBS copy is transformed and returned as a GH_Curve while this instance stays
      ' unchanged.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim nc As NurbsCurve = Me.m_value.ToNurbsCurve
        nc.Transform(xform)
        Return New GH_Curve(nc)
      End If

      ' For similarities the arc is modified in place and this same instance is returned, so
      ' callers that need the original must duplicate it first.
      Me.m_value.Transform(xform)
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As Types.IGH_GeometricGoo
      ' Morphs can bend the arc arbitrarily, so the result is always a new GH_Curve built from a
      ' NURBS copy and this instance is left as it was.
      Dim nc As NurbsCurve = Me.m_value.ToNurbsCurve
      xmorph.Morph(nc)
      Return New GH_Curve(nc)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Delegates to GH_Convert, which fills this instance using the Both conversion level.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' Succeeds when Q can hold an Arc, such as Arc itself or Object; the arc is boxed through
      ' Object so DirectCast can produce Q.
      If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        Dim obj As Object = Me.m_value
        target = DirectCast(obj, Q)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Serialization utility
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The plane is stored as its origin plus X and Y axes; the normal is not written because
      ' Read rebuilds the plane from these two axes.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(Me.m_value.Plane.Origin.X, Me.m_value.Plane.Origin.Y, Me.m_value.Plane.Origin.Z, Me.m_value.Plane.XAxis.X, Me.m_value.Plane.XAxis.Y, Me.m_value.Plane.XAxis.Z, Me.m_value.Plane.YAxis.X, Me.m_value.Plane.YAxis.Y, Me.m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", Me.m_value.Radius)
      ' The angle domain goes into two indexed entries under one key: index 0 holds the start and
      ' index 1 holds the end.
      writer.SetDouble("Angle", 0, Me.m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, Me.m_value.AngleDomain.Max)
      Return True
    End Function

    ''' <summary>
    ''' Deserialze the object from a stream
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim arcPlane As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      Dim origin As Point3d = New Point3d(arcPlane.Origin.x, arcPlane.Origin.y, arcPlane.Origin.z)
      Dim xaxis As Vector3d = New Vector3d(arcPlane.XAxis.x, arcPlane.XAxis.y, arcPlane.XAxis.z)
      Dim yaxis As Vector3d = New Vector3d(arcPlane.YAxis.x, arcPlane.YAxis.y, arcPlane.YAxis.z)
      ' The angle passed here is overwritten on the next line by the stored domain, so only the
      ' plane and radius survive from this constructor call.
      Me.m_value = New Arc(New Plane(origin, xaxis, yaxis), reader.GetDouble("Radius"), Math.PI)
      Me.m_value.AngleDomain = New Interval(reader.GetDouble("Angle", 0), reader.GetDouble("Angle", 1))
      Return True
    End Function
#End Region

#Region "Rendering"

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid arcs are not baked and obj_guid is left untouched; otherwise the id assigned by
      ' the document's object table is returned.
      If Not Me.IsValid Then Return False
      obj_guid = doc.Objects.AddArc(Me.m_value, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Preview clipping uses the same box as Boundingbox.
        Return Me.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Arcs have no shaded geometry, so the mesh pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Wires use the color and thickness supplied by the preview arguments.
      args.Pipeline.DrawArc(Me.m_value, args.Color, args.Thickness)
    End Sub

#End Region

#Region "Proxy"
    ''' <summary>
    ''' Emit a custom instance proxy for this class
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Each editable property reads and writes the owner's stored arc. RefreshProperties.All makes
    ''' the grid reread every value after an edit, because changing one value, such as the radius,
    ''' also changes others, such as the length.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Public Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        ' The Finally block restores the editor even if the interactive getter throws.
        Try
          Instances.DocumentEditorFadeOut()
          Dim arc As GH_Arc = Grasshopper.Getters.GH_ArcGetter.GetArc()
          ' A cancelled pick returns Nothing and leaves the owner's arc unchanged.
          If arc IsNot Nothing Then
            Owner.Value = arc.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Description("Arc base plane origin"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Center As GH_Point3d_Wrapper
        Get
          ' The wrapper calls CenterChanged when the user edits the point, and that handler writes
          ' the new center back into the owner's arc.
          Return New GH_Point3d_Wrapper(Owner.m_value.Center, AddressOf CenterChanged)
        End Get
      End Property
      Private Sub CenterChanged(sender As GH_Point3d_Wrapper,
                           point As Point3d)
        Owner.m_value.Center = point
      End Sub
      <Description("Arc base plane normal"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Normal As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.m_value.Plane.ZAxis, AddressOf NormalChanged)
        End Get
      End Property
      Private Sub NormalChanged(sender As GH_Vector3d_Wrapper,
                           vector As Vector3d)
        ' Replaces the plane's Z axis with the edited vector through GH_PlaneModifier, which
        ' reorients the arc around the new normal.
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub
      <Description("Radius of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(ByVal value As String)
          ' Text that does not parse to a valid double sets the radius to 0, unlike the angle
          ' setters below, which ignore such input.
          Dim r As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(r) Then
            Owner.m_value.Radius = r
          Else
            Owner.m_value.Radius = 0.0
          End If
        End Set
      End Property

      <Description("length of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property

      <Description("Start angle of arc in degrees"), Category("Geometry"), DisplayName("Start degrees"), RefreshProperties(RefreshProperties.All)>
      Public Property StartDegrees() As String
        Get
          Dim x As Double = Owner.m_value.StartAngleDegrees
          Return NumberToString(x)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          ' Invalid numbers are ignored and the angle keeps its previous value; the end and radian
          ' setters follow the same rule.
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.StartAngleDegrees = x
          End If
        End Set
      End Property

      <Description("end angle of arc in degrees"), Category("Geometry"), DisplayName("End degrees"), RefreshProperties(RefreshProperties.All)>
      Public Property EndDegrees() As String
        Get
          Dim x As Double = Owner.m_value.EndAngleDegrees
          Return NumberToString(x)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.EndAngleDegrees = x
          End If
        End Set
      End Property

      <Description("Start angle of arc in radians"), Category("Geometry"), DisplayName("Start radians"), RefreshProperties(RefreshProperties.All)>
      Public Property StartRadians() As String
        Get
          Dim x As Double = Owner.m_value.StartAngle
          Return NumberToString(x)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(x) Then Owner.m_value.StartAngle = x
        End Set
      End Property

      <Description("End angle of arc in radians"), Category("Geometry"), DisplayName("End radians"), RefreshProperties(RefreshProperties.All)>
      Public Property EndRadians() As String
        Get
          Dim x As Double = Owner.m_value.EndAngle
          Return NumberToString(x)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.EndAngle = x
          End If
        End Set
      End Property

    End Class
#End Region

  End Class

End Namespace
