' Wraps a Rhino arc value as Grasshopper geometry data and supports copying it, measuring it,
' transforming it, casting it, serializing it, baking it to a Rhino document and drawing its
' preview. Duplicate and DuplicateGeometry both go through the copy constructor. Transform and
' Morph either change the stored arc in place or hand back a new GH_Curve built from a NURBS
' version of it. The nested proxy exposes editable properties whose setters and callbacks write
' straight into the owner's stored arc, so edits made through the proxy change the GH_Arc they
' were emitted from.
Imports System
Imports System.Drawing

Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility ' For proxy

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Data structure for arcs.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"

    '''<summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"/> class.
    '''</summary>
    Public Sub New()
      MyBase.New()
    End Sub
    '''<summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"/> class.
    '''</summary>
    Public Sub New(ByVal arc As Rhino.Geometry.Arc)
      MyBase.New(arc)
    End Sub
    '''<summary>
    ''' Initializes a new instance of the <see cref="GH_Arc"/> class.
    ''' This is a non-shallow, deep copy.
    '''</summary>
    Public Sub New(ByVal other As GH_Arc)
      ' A null source is rejected before any field is read. The new instance takes both the arc
      ' value and the ReferenceID, so a duplicate keeps the same reference as its source.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

#End Region

#Region "Duplication"

    '''<summary>
    ''' Overriden only to make the <see cref="Grasshopper.Kernel.Types.GH_Arc"/>
    ''' Type Safe. All actual functionality is found in the <see cref="DuplicateArc"/> method.
    '''</summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateArc
    End Function
    '''<summary>
    ''' Overriden only to make the <see cref="Grasshopper.Kernel.Types.GH_Arc"/>
    ''' Type Safe. All actual functionality is found in the <see cref="DuplicateArc"/> method.
    '''</summary>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateArc
    End Function

    '''<summary>
    ''' Duplicates this instance.
    '''</summary>
    Public Function DuplicateArc() As GH_Arc
      ' Each duplication path ends here, so any change to what the copy constructor carries over
      ' affects Duplicate and DuplicateGeometry alike.
      Return New GH_Arc(Me)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Transform and BakeGeometry both check this first and stop early when the stored arc reports
    ''' itself invalid.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return Me.m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return Me.m_value.BoundingBox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' The arc is converted to a NURBS curve so that the curve's transform-aware bounding box can
      ' be used; only the temporary curve is involved, and the stored arc is left unchanged.
      Dim crv As Rhino.Geometry.Curve = Me.m_value.ToNurbsCurve
      Return crv.GetBoundingBox(xform)
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(Me.m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D circular arc"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property

#End Region

#Region "Methods"

    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo

      ' An invalid arc yields Nothing instead of a transformed goo, so callers must handle a null
      ' result.
      If Not Me.IsValid Then Return Nothing

      ' A transform that is not a similarity, such as a non-uniform scale or a shear, generally
      ' cannot keep the shape circular, so the result becomes a NURBS curve wrapped in a GH_Curve
      ' instead of an arc.
      If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) Then

        Dim crv As NurbsCurve = Me.m_value.ToNurbsCurve
        crv.Transform(xform)
        Return New GH_Curve(crv)

      Else

        ' For similarity transforms, the stored arc is changed in place and this same instance is
        ' returned, so the caller receives the original object, now modified, rather than a copy.
        Me.m_value.Transform(xform)
        Return Me

      End If

    End Function
    ''' <summary>
    ''' Always returns a new GH_Curve built from a NURBS copy, whatever the morph does; the stored
    ''' arc is left as it was, and no validity check is made first.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo

      Dim crv As NurbsCurve = Me.m_value.ToNurbsCurve
      xmorph.Morph(crv)
      Return New GH_Curve(crv)

    End Function

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      ' All source-type handling is delegated to GH_Convert.ToGHArc, with both conversion modes
      ' allowed and this instance passed as the target to fill.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)

    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Succeeds only when T can be assigned from the type held in GH_TypeLib.t_rc_arc, for
      ' example T declared as that arc type or as Object.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then

        ' The arc is boxed as Object first so that it can be converted to the generic T.
        Dim obj As Object = Me.m_value
        target = CType(obj, T)
        Return True

      End If

      ' For any other T, target is left untouched and False is returned.
      Return False

    End Function

#End Region

#Region "Serialization"

    '''<summary>
    ''' Override for performance.
    '''</summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

      ' The plane is stored as nine doubles: the origin, then the X axis, then the Y axis. No Z
      ' axis is written, so the normal is carried only by the two axes.
      writer.SetPlane("Plane", New GH_Plane(Me.m_value.Plane.Origin.X, Me.m_value.Plane.Origin.Y, Me.m_value.Plane.Origin.Z, Me.m_value.Plane.XAxis.X, Me.m_value.Plane.XAxis.Y, Me.m_value.Plane.XAxis.Z, Me.m_value.Plane.YAxis.X, Me.m_value.Plane.YAxis.Y, Me.m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", Me.m_value.Radius)
      ' Both angle bounds go under the single key "Angle", as indexed items 0 (minimum) and 1
      ' (maximum) of the angle domain.
      writer.SetDouble("Angle", 0, Me.m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, Me.m_value.AngleDomain.Max)
      Return True

    End Function

#End Region

#Region "IGH_PreviewData Members"

    Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      ' An invalid arc is not added to the document; False is returned and obj_guid is left
      ' unassigned.
      If Not Me.IsValid Then Return False

      ' obj_guid receives whatever id the document's AddArc call returns, and True is reported
      ' after the call.
      obj_guid = doc.Objects.AddArc(Me.m_value, att)
      Return True

    End Function

    ''' <summary>
    ''' The preview clipping box reuses the untransformed bounding box of the stored arc.
    ''' </summary>
    ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Arcs draw nothing in the mesh pass; only the wire pass below draws them.
    ''' </summary>
    Sub DrawViewportMeshes(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Sub DrawViewportWires(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires

      ' The arc is drawn with the colour and thickness the pipeline passes in.
      pl.DrawArc(Me.m_value, color, thickness)

    End Sub

#End Region

#Region "Proxy"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      ' Each call builds a new proxy bound to this instance, and edits made through it change this
      ' object's stored arc.
      Return New GH_Arc.GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      ''' <summary>
      ''' Initializes a new instance of the GH_Proxy class.
      ''' </summary>
      ''' <param name="nOwner">The Goo class to manipulate.</param>
      Public Sub New(ByVal nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Arc base plane origin")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public ReadOnly Property Center() As Utility.GH_Point3d_Wrapper
        Get
          With Me.m_owner
            ' The wrapper is given the current center and a callback, so an edit made through the
            ' wrapper is routed to CenterChanged and written back into the owner.
            Return New Utility.GH_Point3d_Wrapper(.m_value.Center, AddressOf Me.CenterChanged)
          End With
        End Get
      End Property
      Private Sub CenterChanged(ByVal sender As Utility.GH_Point3d_Wrapper, ByVal point As Rhino.Geometry.Point3d)
        ' Assigning Center moves the arc to the new point.
        Me.m_owner.m_value.Center = point
      End Sub

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Arc base plane normal")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public ReadOnly Property Normal() As Utility.GH_Vector3d_Wrapper
        Get
          With Me.m_owner.m_value.Plane
            ' Exposes the plane's Z axis; an edit comes back through NormalChanged.
            Return New Utility.GH_Vector3d_Wrapper(.ZAxis, AddressOf Me.NormalChanged)
          End With
        End Get
      End Property
      Private Sub NormalChanged(ByVal sender As Utility.GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
        ' The whole plane is replaced by the result of GH_PlaneModifier.Set_Z given the edited
        ' vector, and the arc keeps its other fields.
        Me.m_owner.m_value.Plane = Utility.GH_PlaneModifier.Set_Z(Me.m_owner.m_value.Plane, vector)
      End Sub

      <System.ComponentModel.Description("Radius of arc")> _
      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public Property Radius() As String
        Get
          Return NumberToString(Me.m_owner.m_value.Radius)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          ' Unlike the angle setters below, text that StringToNumber turns into a value
          ' IsValidDouble rejects does not leave the old radius in place; the radius is set to 0
          ' instead.
          If (Rhino.RhinoMath.IsValidDouble(num)) Then
            Me.m_owner.m_value.Radius = num
          Else
            ' Default value
            Me.m_owner.m_value.Radius = 0
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("length of arc")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public ReadOnly Property Length() As String
        Get
          ' Read-only, because the length is derived from the arc's current radius and angles; it
          ' is shown again after any edit because of RefreshProperties.All.
          Return NumberToString(Me.m_owner.m_value.Length)
        End Get
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Start angle of arc in degrees")> _
      <System.ComponentModel.DisplayName("Start degrees")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public Property StartDegrees() As String
        Get
          ' The degree and radian properties read and write the same underlying angles. Setting
          ' Start degrees to 90, for example, makes Start radians show about 1.5708 once the grid
          ' refreshes.
          Dim d As Double = Me.m_owner.m_value.StartAngleDegrees
          Return NumberToString(d)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          ' Text that does not give a valid double is ignored, and the start angle keeps its
          ' previous value.
          If (Rhino.RhinoMath.IsValidDouble(num)) Then
            Me.m_owner.m_value.StartAngleDegrees = num
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("end angle of arc in degrees")> _
      <System.ComponentModel.DisplayName("End degrees")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public Property EndDegrees() As String
        Get
          Dim d As Double = Me.m_owner.m_value.EndAngleDegrees
          Return NumberToString(d)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(num)) Then
            Me.m_owner.m_value.EndAngleDegrees = num
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("Start angle of arc in radians")> _
      <System.ComponentModel.DisplayName("Start radians")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public Property StartRadians() As String
        Get
          ' The radian properties go through StartAngle and EndAngle directly, so values typed
          ' here are applied without any conversion.
          Dim d As Double = Me.m_owner.m_value.StartAngle
          Return NumberToString(d)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(num)) Then
            Me.m_owner.m_value.StartAngle = num
          End If
        End Set
      End Property

      <System.ComponentModel.Category("Geometry")> _
      <System.ComponentModel.Description("End angle of arc in radians")> _
      <System.ComponentModel.DisplayName("End radians")> _
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)> _
      Public Property EndRadians() As String
        Get
          Dim d As Double = Me.m_owner.m_value.EndAngle
          Return NumberToString(d)
        End Get
        Set(ByVal value As String)
          Dim num As Double = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(num)) Then
            Me.m_owner.m_value.EndAngle = num
          End If
        End Set
      End Property

    End Class

#End Region

  End Class
End Namespace
