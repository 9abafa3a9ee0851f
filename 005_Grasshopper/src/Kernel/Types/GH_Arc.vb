Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Exceptions
Imports System.Drawing
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System
Imports System.ComponentModel
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Data
Imports Rhino.Display
Imports GH_IO.Types
Imports Grasshopper.Kernel.Parameters
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Utility

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a new Grasshopper ArcGoo type.
  ''' ArcGoo can store a Rhino.Geometry.Arc object.
  ''' </summary>
  Public Class GH_Arc : Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"></see> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"></see> class.
    ''' </summary>
    ''' <param name="arc">Arc to wrap.</param>
    Public Sub New(arc As Arc)
      ' The wrapped arc is taken as given; it is not checked here, so IsValid may be False
      ' afterwards.
      MyBase.New(arc)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"></see> class.
    ''' </summary>
    ''' <param name="other">Other arc to duplicate.</param>
    Public Sub New(other As GH_Arc)
      ' The argument must not be Nothing. ReferenceID is copied along with the arc, so a duplicate
      ' keeps the same reference.
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      MyBase.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A duplicate of this instance.
    '''  </returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateArc()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateArc()
    End Function

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A duplicate of this instance.
    '''  </returns>
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' The arc's own validity rule decides; IsValidWhyNot gives the matching explanation text.
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property

    ''' <summary>
    ''' Overrides <see cref="M:Grasshopper.Kernel.Types.IGH_GeometricGoo.get_Boundingbox">IGH_GeometricGoo.Boundingbox</see>.
    ''' </summary>
    ''' <returns>A BoundingBox that encloses this geometry.
    '''  </returns>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return m_value.BoundingBox()
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Empty
      ' The arc is converted to a NURBS curve so the transformed box is computed on the curve
      ' itself.
      Return m_value.ToNurbsCurve.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A textual representation of this instance.
    '''  </returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D circular arc"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Arc"
      End Get
    End Property

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo

      ' An invalid arc is not transformed; callers get Nothing and must check for it.
      If Not IsValid Then Return Nothing

      ' A transform that is not a similarity, such as a non-uniform scale or a shear, cannot keep
      ' a circle circular. The result is then a GH_Curve rather than a GH_Arc, and this instance
      ' is left as it was.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim nc As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
        nc.Transform(xform)
        Return New GH_Curve(nc)
      Else
        ' A similarity keeps the arc circular, so this instance is changed in place and returned
        ' rather than copied.
        m_value.Transform(xform)
        Return Me
      End If

    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      ' A space morph always turns the arc into a NURBS curve and returns a GH_Curve. Unlike
      ' Transform, validity is not checked first.
      Dim nc As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(nc)
      Return New GH_Curve(nc)
    End Function

#End Region

#Region "Casting methods"

    ''' <summary>
    ''' IGH_Goo override. This function attempts to cast input data so that it conforms
    ''' to the type of this Goo instance.
    ''' </summary>
    ''' <param name="source">Data source</param>
    ''' <returns></returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Only secondary conversions are tried, and the result is written into this instance.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Secondary, Me)
    End Function
    ''' <summary>
    ''' IGH_Goo override. This function attempts to cast the data in this instance to conform
    '''  with the input type. This function involves the evaluation of the Domain expressed by 
    '''  the constraint on the target data type and will therefore fail if this Goo instance 
    '''  contains data outside the domain.
    ''' </summary>
    ''' <typeparam name="T">Input data type.</typeparam>
    ''' <param name="target">Target data holder. 
    '''  This may be flat out of range if the operation fails.</param>
    ''' <returns>True if the cast was successful, false otherwise.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The cast succeeds only when T can hold a Rhino Arc, for example Arc or Object. Otherwise
      ' target is left untouched.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc) Then
        Dim rc As Object = CObj(Me.m_value)
        target = DirectCast(rc, T)
        Return True
      Else
        Return False
      End If
    End Function

#End Region

#Region "I/O"

    ''' <summary>
    ''' IGH_Goo override. We need to provide valid serialization routines for all our Goo.
    ''' </summary>
    ''' <param name="writer">Writer object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      ' Plane
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z,
                                            m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z,
                                            m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      ' Radius
      writer.SetDouble("Radius", m_value.Radius)

      ' The angle domain is stored as two indexed "Angle" entries, 0 for Min and 1 for Max. Read
      ' expects these exact keys and indices.
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)

      Return True
    End Function

    ''' <summary>
    ''' IGH_Goo override. We need to provide valid deserialization routines for all our Goo.
    ''' </summary>
    ''' <param name="reader">Reader object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      ' Plane
      Dim gp As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      ' The plane is rebuilt from its origin and X and Y axes; the Z axis is not stored.
      Dim p As Point3d = New Point3d(gp.Origin.x, gp.Origin.y, gp.Origin.z)
      Dim x As Vector3d = New Vector3d(gp.XAxis.x, gp.XAxis.y, gp.XAxis.z)
      Dim y As Vector3d = New Vector3d(gp.YAxis.x, gp.YAxis.y, gp.YAxis.z)

      ' Radius
      Dim r As Double = reader.GetDouble("Radius")

      m_value = New Arc(New Plane(p, x, y), r, Math.PI)
      ' This is set after construction, so the stored domain and not the constructor's angle
      ' decides the sweep. For example, 0 and 1.5708 give a quarter arc.
      m_value.AngleDomain = New Interval(reader.GetDouble("Angle", 0), reader.GetDouble("Angle", 1))

      Return True
    End Function

#End Region

#Region "Interfaces"

    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      ' An invalid arc is not baked; obj_guid is left unchanged and False is returned.
      If Not IsValid Then
        Return False
      Else
        obj_guid = doc.Objects.AddArc(m_value, att)
        Return True
      End If

    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' This is the untransformed bounding box, the same as Boundingbox.
        Return Me.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' An arc has no surface to shade, so only wires are drawn.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Do nothing.
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.IsGeometryLoaded Then
        ' A zero-thickness pen means wires are hidden. The thickness is truncated to an Integer,
        ' so 1.7 draws as 1.
        If (args.CurvePen.Thickness <> 0) Then
          args.Pipeline.DrawArc(m_value, args.CurvePen.Color, CInt(args.CurvePen.Thickness))
        End If
      End If
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_Arc)

      Public Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

#Region "Functions"

      ''' <summary>
      ''' Invokes a Get_Arc dialog window, and uses the obtained input to set the geometry value.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          ' The editor is faded while the user picks an arc in the viewport. Finally restores it
          ' even if the getter throws.
          Instances.DocumentEditorFadeOut()
          Dim gh_a As GH_Arc = GH_ArcGetter.GetArc()
          ' Nothing means the pick was cancelled, so the current value is kept.
          If gh_a IsNot Nothing Then
            Owner.Value = gh_a.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

#End Region

#Region "Properties"

      ''' <summary>
      ''' RefreshProperties.All makes the grid reread every property after an edit, so Length and
      ''' the angles show current values.
      ''' </summary>
      <Description("Arc base plane origin"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Center() As GH_Point3d_Wrapper
        Get
          Return New GH_Point3d_Wrapper(Owner.m_value.Center, AddressOf CenterChanged)
        End Get
      End Property
      ''' <summary>
      ''' The wrapper calls back here after an edit, which writes the new centre into the owner's
      ''' arc.
      ''' </summary>
      Private Sub CenterChanged(sender As GH_Point3d_Wrapper, point As Point3d)
        Owner.m_value.Center = point
      End Sub

      <Description("Arc base plane normal"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.m_value.Plane.ZAxis, AddressOf NormalChanged)
        End Get
      End Property
      Private Sub NormalChanged(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        ' Only the plane's Z axis is replaced; the radius and angles are kept.
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      <Description("Radius of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(ByVal Value As String)
          Dim r As Double = StringToNumber(Value)
          ' Input that is not a valid number sets the radius to 0, unlike the angle setters, which
          ' ignore such input.
          If Rhino.RhinoMath.IsValidDouble(r) Then
            Owner.m_value.Radius = r
          Else
            Owner.m_value.Radius = 0.0
          End If
        End Set
      End Property

      <Description("length of arc"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Length() As String
        Get
          ' Length has no setter because it follows from the radius and the angles.
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property

      <Description("Start angle of arc in degrees"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      <DisplayName("Start degrees")>
      Public Property StartDegrees() As String
        Get
          Dim degrees As Double = Owner.m_value.StartAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(ByVal Value As String)
          Dim d As Double = StringToNumber(Value)
          ' An invalid number leaves the start angle unchanged.
          If Rhino.RhinoMath.IsValidDouble(d) Then
            Owner.m_value.StartAngleDegrees = d
          End If
        End Set
      End Property

      <Description("end angle of arc in degrees"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      <DisplayName("End degrees")>
      Public Property EndDegrees() As String
        Get
          Dim degrees As Double = Owner.m_value.EndAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(ByVal Value As String)
          Dim d As Double = StringToNumber(Value)
          ' An invalid number leaves the end angle unchanged.
          If Rhino.RhinoMath.IsValidDouble(d) Then
            Owner.m_value.EndAngleDegrees = d
          End If
        End Set
      End Property

      <Description("Start angle of arc in radians"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      <DisplayName("Start radians")>
      Public Property StartRadians() As String
        Get
          Dim radians As Double = Owner.m_value.StartAngle
          Return NumberToString(radians)
        End Get
        Set(ByVal Value As String)
          Dim d As Double = StringToNumber(Value)
          ' The value is in radians and an invalid number is ignored.
          If Rhino.RhinoMath.IsValidDouble(d) Then
            Owner.m_value.StartAngle = d
          End If
        End Set
      End Property

      <Description("End angle of arc in radians"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      <DisplayName("End radians")>
      Public Property EndRadians() As String
        Get
          Dim radians As Double = Owner.m_value.EndAngle
          Return NumberToString(radians)
        End Get
        Set(ByVal Value As String)
          Dim d As Double = StringToNumber(Value)
          ' The value is in radians and an invalid number is ignored.
          If Rhino.RhinoMath.IsValidDouble(d) Then
            Owner.m_value.EndAngle = d
          End If
        End Set
      End Property

#End Region

    End Class


#End Region


  End Class
End Namespace
