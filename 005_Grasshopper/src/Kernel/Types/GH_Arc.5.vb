Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility

Imports Rhino
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_Arc wraps a Rhino.Geometry.Arc as a Goo, making it available to Grasshopper.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region "Constructors"
    ''' <summary>
    ''' Constructs a new instance of a Grasshopper Arc container.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal arc As Arc)
      MyBase.New(arc)
    End Sub
    ''' <summary>
    ''' Constructs a new instance of a Grasshopper Arc container, which duplicates a supplied instance.
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(ByVal other As GH_Arc)
      ' Other must not be Nothing. Arc is a structure, so assigning Value copies the geometry. The
      ' reference ID is carried over as well.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Value = other.Value
      ReferenceID = other.ReferenceID
    End Sub
#End Region

    ''' <summary>
    ''' Creates a shallow duplicate of this object.
    ''' </summary>
    ''' <returns>A new Grasshopper Arc which duplicates this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateArc()
    End Function

    ''' <summary>
    ''' Provides a non-interface implementation of Duplicate.
    ''' </summary>
    ''' <returns></returns>
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function


    ''' <summary>
    ''' Gets a value indicating whether or not this Grasshopper type wrapper
    ''' contains a valid Rhino Arc.
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Arc is a structure, so there is always a value to test.
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "圆弧")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return m_value.BoundingBox()
      End Get
    End Property
    ''' <summary>
    ''' The result is computed on a NURBS copy so the transform acts on the curve itself.
    ''' Transforming the arc's world-aligned box instead would not give the same result.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      Return m_value.ToNurbsCurve().GetBoundingBox(xform)
    End Function


    ''' <summary>
    ''' Gets a string representation of the Grasshopper Arc object.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function

    ''' <summary>
    ''' Provides a name for the type of this object.
    ''' </summary>
    ''' <value>
    ''' The name of the object type.
    ''' </value>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "空间圆弧"
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of this type of Goo.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Arc"
      End Get
    End Property

    ''' <summary>
    ''' <para>Attempts to perform a transformation of this Grasshopper Arc.</para>
    ''' <para>If the transformation is not a similarity, the native curve type is returned.</para>
    ''' </summary>
    ''' <param name="xform"></param>
    ''' <returns></returns>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo

      ' An invalid arc is not transformed, and the result is Nothing.
      If (Not IsValid) Then Return Nothing

      ' Only a similarity keeps an arc circular. Shear or non-uniform scale turns it into a
      ' general curve, so the result is a new GH_Curve and this instance is left unchanged.
      Select Case (xform.SimilarityType)
        Case TransformSimilarityType.NotSimilarity
          Dim gcurve = m_value.ToNurbsCurve()
          gcurve.Transform(xform)
          Return New GH_Curve(gcurve)
        Case Else
          ' A similarity is applied in place. This instance changes and is returned itself, not a
          ' copy.
          m_value.Transform(xform)
          Return Me
      End Select

    End Function

    ''' <summary>
    ''' Morphs this Arc by a given morphing operator.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      ' A morph can bend the arc into any shape, so the result is always a GH_Curve and this
      ' instance stays unchanged.
      Dim nurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(nurbsCurve)
      Return New GH_Curve(nurbsCurve)
    End Function

    ''' <summary>
    ''' Attempts to cast the given source to this class.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The conversion fills this instance directly.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' Attempts to cast this instance to a target type.
    ''' </summary>
    ''' <typeparam name="T">Target type for the cast. This type must be assignable to IGH_Goo.</typeparam>
    ''' <param name="target"></param>
    ''' <returns></returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        ' Arc is a structure, so the target gets its own copy.
        Dim obj = CObj(m_value)
        target = DirectCast(obj, T)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Writes this Arc to a GH_IWriter object.
    ''' </summary>
    ''' <param name="writer">Writer to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The plane is stored as its origin plus the X and Y axes. Read rebuilds the normal from
      ' those two axes.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, _
                                            m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, _
                                            m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      ' The start and end angles share the "Angle" key, at index 0 and index 1.
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)
      Return True
    End Function

    ''' <summary>
    ''' Reads this Arc from a GH_IReader object.
    ''' </summary>
    ''' <param name="reader">Reader to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

      Dim myPlane = reader.GetPlane("Plane")
      Dim Orig = New Point3d(myPlane.Origin.x, myPlane.Origin.y, myPlane.Origin.z)
      Dim X = New Vector3d(myPlane.XAxis.x, myPlane.XAxis.y, myPlane.XAxis.z)
      Dim Y = New Vector3d(myPlane.YAxis.x, myPlane.YAxis.y, myPlane.YAxis.z)
      ' The angle passed here is replaced on the next line. Setting the domain brings back the
      ' exact stored start and end angles, not just the sweep.
      m_value = New Arc(New Rhino.Geometry.Plane(Orig, X, Y), reader.GetDouble("Radius"), Math.PI)
      m_value.AngleDomain = New Interval(reader.GetDouble("Angle", 0), reader.GetDouble("Angle", 1))

      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean _
                         Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid arc is not baked, and obj_guid is then left as it was.
      If (Not Me.IsValid) Then Return False

      obj_guid = doc.Objects.AddArc(Me.m_value, att)

      Return True
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' An arc has no surface, so there is nothing to shade.
    ''' </summary>
    Public Overloads Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Overloads Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      args.Pipeline.DrawArc(Me.m_value, args.Color, args.Thickness)
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

#Region "Proxy Class"

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Public Sub New(ByVal nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor fades out while the user picks an arc in the viewport. The Finally block
          ' brings it back even when picking is cancelled or throws.
          Instances.DocumentEditorFadeOut()
          Dim myArc = GH_ArcGetter.GetArc()
          ' A cancelled pick leaves the current arc unchanged.
          If (myArc Is Nothing) Then Return
          Owner.Value = myArc.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Description("Arc base plane origin"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Center() As GH_Point3d_Wrapper
        Get
          ' When the user edits the wrapper, it calls CenterChanged, which writes the point back
          ' into the owner's arc.
          Return New GH_Point3d_Wrapper(Owner.m_value.Center, AddressOf CenterChanged)
        End Get
      End Property
      Private Sub CenterChanged(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
        Owner.m_value.Center = point
      End Sub

      <Description("Arc base plane normal"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
        Get
          Dim vari = Owner.m_value.Plane
          Return New GH_Vector3d_Wrapper(vari.ZAxis, AddressOf NormalChanged)
        End Get
      End Property
      Private Sub NormalChanged(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
        ' Only the plane's Z axis is replaced, and GH_PlaneModifier.Set_Z builds the new plane.
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      <Description("Radius of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(value As String)
          ' Text that does not parse to a valid number sets the radius to 0. The old radius is not
          ' kept.
          Dim number As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(number) Then
            Owner.m_value.Radius = number
          Else
            Owner.m_value.Radius = 0
          End If
        End Set
      End Property

      <Description("length of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property

      <Description("Start angle of arc in degrees"), DisplayName("Start degrees"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public Property StartDegrees() As String
        Get
          Dim degrees = Owner.m_value.StartAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(ByVal value As String)
          Dim degrees As Double = StringToNumber(value)
          ' Text that does not parse to a valid number is ignored, and the angle keeps its value.
          ' The other three angle setters follow the same rule.
          If (RhinoMath.IsValidDouble(degrees)) Then
            Owner.m_value.StartAngleDegrees = degrees
          End If
        End Set
      End Property

      <Description("end angle of arc in degrees"), DisplayName("End degrees"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public Property EndDegrees() As String
        Get
          Dim degrees = Owner.m_value.EndAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(ByVal value As String)
          Dim degrees As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(degrees)) Then
            Owner.m_value.EndAngleDegrees = degrees
          End If
        End Set
      End Property

      <Description("Start angle of arc in radians"), DisplayName("Start radians"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public Property StartRadians() As String
        Get
          Dim radians = Owner.m_value.StartAngle
          Return NumberToString(radians)
        End Get
        Set(ByVal value As String)
          Dim radians As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(radians)) Then
            Owner.m_value.StartAngle = radians
          End If
        End Set
      End Property

      <Description("End angle of arc in radians"), DisplayName("End radians"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
      Public Property EndRadians() As String
        Get
          Dim radians = Owner.m_value.EndAngle
          Return NumberToString(radians)
        End Get
        Set(ByVal value As String)
          Dim radians As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(radians)) Then
            Owner.m_value.EndAngle = radians
          End If
        End Set
      End Property


    End Class

#End Region

  End Class

End Namespace
