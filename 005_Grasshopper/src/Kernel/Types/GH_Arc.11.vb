' Wraps a Rhino arc as Grasshopper geometric data: it duplicates, transforms, casts, serializes,
' bakes and previews the held value m_value, and exposes it for editing through a nested proxy.
' Similarity transforms change the arc in place. Non-similar transforms and space morphs instead
' return a new GH_Curve built from a NURBS copy, since the result may no longer be circular. The
' proxy's properties read the owner's arc directly and write edits straight back into it, either
' through setters or through callbacks handed to point and vector wrappers. Every proxy edit
' therefore mutates the owning GH_Arc.
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Types
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Arc)
    Implements IGH_PreviewData, IGH_BakeAwareData

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_Arc class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new instance of the GH_Arc class.
    ''' </summary>
    ''' <param name="arc">Arc to wrap.</param>
    Public Sub New(arc As Rhino.Geometry.Arc)
      MyBase.New(arc)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the GH_Arc class as a copy of an existing instance.
    ''' </summary>
    ''' <param name="other">Other instance to duplicate.</param>
    Public Sub New(other As GH_Arc)
      ' A null source throws rather than yielding an empty arc; both the value and the ReferenceID
      ' are carried over to the new instance.
      If other Is Nothing Then Throw New ArgumentNullException("other")
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>A new instance that is a copy of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Duplicate and DuplicateGeometry both route through DuplicateArc, so every copy is made by
      ' the copy constructor above.
      Return DuplicateArc()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function

    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
#End Region

#Region "Properties"

    Public ReadOnly Property IsValid As Boolean Implements IGH_BakeAwareData.IsValid
      Get
        ' Transform and BakeGeometry both use this as their guard before touching the arc.
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String Implements IGH_BakeAwareData.IsValidWhyNot
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox()
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      Dim curve As Rhino.Geometry.Curve
      ' The arc is converted to a NURBS curve so the box can be computed for the transformed
      ' shape; the Arc structure itself only offers an untransformed box.
      curve = m_value.ToNurbsCurve()
      Return curve.GetBoundingBox(xform)
    End Function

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

#End Region

#Region "Methods"
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As Grasshopper.Kernel.Types.IGH_GeometricGoo
      ' An invalid arc yields Nothing instead of a transformed value, so callers must handle a
      ' null result.
      If (Not (IsValid)) Then Return Nothing
      ' A non-similarity transform such as a shear or a non-uniform scale can turn a circle into a
      ' non-circular curve. In that case a NURBS copy is transformed and returned as a GH_Curve,
      ' leaving this arc untouched.
      If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) Then
        Dim c As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
        c.Transform(xform)
        Return New GH_Curve(c)
      End If

      ' Rotation, translation, uniform scale and reflection keep the arc circular, so this
      ' instance itself is modified and returned, not a copy.
      Me.m_value.Transform(xform)
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As Grasshopper.Kernel.Types.IGH_GeometricGoo
      ' Morph never checks validity and always returns a new GH_Curve from a morphed NURBS copy;
      ' the arc held here is left unchanged.
      Dim c As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(c)
      Return New GH_Curve(c)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Conversion is delegated to GH_Convert.ToGHArc at the Secondary level, which writes any
      ' result into this instance.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Secondary, Me)
    End Function
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' The cast succeeds only when Q can accept the type in GH_TypeLib.t_rc_arc, for example Q
      ' equal to that type or Object.
      If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        ' Boxing through Object lets CType convert to the generic Q, which the compiler would not
        ' allow directly from the arc type.
        Dim tmp As Object = m_value
        target = CType(tmp, Q)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The plane is stored as its origin plus the X and Y axes; the Z axis is not written.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      ' Both angle-domain ends share the key "Angle" and are told apart by index 0 for Min and 1
      ' for Max.
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)
      Return True
    End Function

#End Region


    Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid arc returns False and leaves obj_guid unchanged.
      If (Not (IsValid)) Then Return False
      obj_guid = doc.Objects.AddArc(m_value, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements Rhino.Display.IPreviewData.ClippingBox
      Get
        ' The clipping box is the untransformed bounding box of the arc.
        Return Boundingbox
      End Get
    End Property

    Sub DrawViewportMeshes(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, material As Rhino.Display.DisplayMaterial) Implements Rhino.Display.IPreviewData.DrawViewportMeshes
    End Sub

    Sub DrawViewportWires(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, color As Color, thickness As Integer) Implements Rhino.Display.IPreviewData.DrawViewportWires
      Dim l As Rhino.Geometry.Arc = m_value
      pl.DrawArc(l, color, thickness)
    End Sub

#Region "Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Arc.GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Property-grid proxy whose members edit the owner's m_value in place, so changes show up on
    ''' the GH_Arc immediately.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor is faded out while the user picks an arc interactively. The Finally block
          ' restores it even if GetArc throws.
          GH_InstanceServer.DocumentEditorFadeOut()
          Dim arc As GH_Arc = Grasshopper.Getters.GH_ArcGetter.GetArc()
          ' A Nothing result leaves the owner's arc exactly as it was.
          If (Not (arc Is Nothing)) Then
            Me.Owner.Value = arc.Value
          End If
        Finally
          GH_InstanceServer.DocumentEditorFadeIn()
        End Try


      End Sub

      ''' <summary>
      ''' RefreshProperties.All makes the grid re-read every property after an edit, so derived
      ''' values such as Length stay in step with the arc.
      ''' </summary>
      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Arc base plane origin")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public ReadOnly Property Center As GH_Point3d_Wrapper
        Get
          ' A new wrapper is built on each read. Edits made through it reach the owner only via
          ' the CenterChanged callback.
          Return New GH_Point3d_Wrapper(Me.Owner.m_value.Center, AddressOf CenterChanged)
        End Get
      End Property
      Private Sub CenterChanged(sender As GH_Point3d_Wrapper, point As Rhino.Geometry.Point3d)
        Me.Owner.m_value.Center = point
      End Sub

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      <System.ComponentModel.Description("Arc base plane normal")> _
      Public ReadOnly Property Normal As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Me.Owner.m_value.Plane.ZAxis, AddressOf NormalChanged)
        End Get
      End Property
      Private Sub NormalChanged(sender As GH_Vector3d_Wrapper, vector As Rhino.Geometry.Vector3d)
        ' The owner's plane is replaced by whatever GH_PlaneModifier.Set_Z returns for the old
        ' plane and the new vector.
        Me.Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Me.Owner.m_value.Plane, vector)
      End Sub

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Radius of arc")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property Radius As String
        Get
          Return NumberToString(Me.Owner.m_value.Radius)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          ' Text that does not parse to a valid double resets the radius to 0, whereas the angle
          ' setters below ignore such input.
          If (Rhino.RhinoMath.IsValidDouble(val)) Then
            Me.Owner.m_value.Radius = val
          Else
            Me.Owner.m_value.Radius = 0
          End If

        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("length of arc")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public ReadOnly Property Length As String
        Get
          ' Length is read-only because it is derived from the radius and angle domain.
          Return NumberToString(Me.Owner.m_value.Length)
        End Get
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Start angle of arc in degrees")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      <System.ComponentModel.DisplayName("Start degrees")> _
      Public Property StartDegrees As String
        Get
          Dim degrees As Double = Me.Owner.m_value.StartAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(value As String)
          ' Invalid input is ignored and keeps the current angle. For a valid value, Rhino
          ' converts degrees to the radian angle, so 90 is stored as about 1.5708.
          Dim degrees As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(degrees)) Then
            Me.Owner.m_value.StartAngleDegrees = degrees
          End If

        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("end angle of arc in degrees")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      <System.ComponentModel.DisplayName("End degrees")> _
      Public Property EndDegrees As String
        Get
          Dim degrees As Double = Me.Owner.m_value.EndAngleDegrees
          Return NumberToString(degrees)
        End Get
        Set(value As String)
          Dim degrees As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(degrees)) Then
            Me.Owner.m_value.EndAngleDegrees = degrees
          End If

        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Start angle of arc in radians")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      <System.ComponentModel.DisplayName("Start radians")> _
      Public Property StartRadians As String
        Get
          ' StartAngle is already in radians, so this value is shown as is, for example 1.5708 for
          ' a quarter turn.
          Dim degrees As Double = Me.Owner.m_value.StartAngle
          Return NumberToString(degrees)
        End Get
        Set(value As String)
          Dim degrees As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(degrees)) Then
            Me.Owner.m_value.StartAngle = degrees
          End If

        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("End angle of arc in radians")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      <System.ComponentModel.DisplayName("End radians")> _
      Public Property EndRadians As String
        Get
          Dim degrees As Double = Me.Owner.m_value.EndAngle
          Return NumberToString(degrees)
        End Get
        Set(value As String)
          ' As with the degree setters, only input that passes IsValidDouble changes the end
          ' angle; anything else is silently dropped.
          Dim degrees As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(degrees)) Then
            Me.Owner.m_value.EndAngle = degrees
          End If

        End Set
      End Property

    End Class
#End Region

  End Class
End Namespace
