' Wraps a RhinoCommon Arc as Grasshopper geometric data, covering duplication, validity, bounding
' boxes, transforms, casting, serialization, baking and wire preview. Transforms that preserve
' similarity change this arc in place and return it. Other transforms, and every morph, convert
' the arc to a NURBS curve and return a new GH_Curve. The nested proxy shows the centre, normal,
' radius, length and angles in a property grid, and writes edits straight back into the owner's
' m_value.
Imports System.ComponentModel
Imports System.Drawing
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(arc As Rhino.Geometry.Arc)
      MyBase.New(arc)
    End Sub
    ''' <summary>
    ''' Copies the arc value and the ReferenceID. Arc is a structure, so the duplicate does not
    ''' share geometry with the source.
    ''' </summary>
    Public Sub New(other As GH_Arc)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      m_value = other.m_value
      Me.ReferenceID = other.ReferenceID
    End Sub

    ''' <summary>
    ''' Both duplicate routes go through the copy constructor.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateArc()
    End Function
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
#End Region

#Region "properties"
    Public ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return m_value.BoundingBox()
      End Get
    End Property
    ''' <summary>
    ''' Works on a NURBS copy, so the transformed box is measured without changing m_value.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      Dim temp As NurbsCurve = m_value.ToNurbsCurve()
      Return temp.GetBoundingBox(xform)
    End Function
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function
#End Region

#Region "properties (ProxyHelper)"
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

#Region "casting methods"
    ''' <summary>
    ''' Invalid arcs cannot be transformed and return Nothing.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A non-similarity transform, such as non-uniform scaling, cannot keep the shape circular.
      ' The result is returned as a new GH_Curve and this arc is left unchanged.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim temp As NurbsCurve = m_value.ToNurbsCurve()
        temp.Transform(xform)
        Return New GH_Curve(temp)
      End If
      ' A similarity transform changes this instance and returns Me, so anyone holding this object
      ' sees the change.
      m_value.Transform(xform)
      Return Me
    End Function
    ''' <summary>
    ''' Morphing always produces a new curve and never alters the arc.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim temp As NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(temp)
      Return New GH_Curve(temp)
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' Succeeds only when T is assignable from GH_TypeLib.t_rc_arc. The value is boxed to Object so
    ''' that DirectCast can convert it to the generic T.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc) Then
        Dim ptr As Object = CType(m_value, Object)
        target = DirectCast(ptr, T)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Stores the plane as its origin plus X and Y axes, followed by the radius and the angle
    ''' domain as "Angle" items 0 (start) and 1 (end).
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)
      Return True
    End Function
#End Region

#Region "bake & preview"
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Invalid arcs are not baked; otherwise obj_guid receives the id of the arc added to the
    ''' document.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False
      obj_guid = doc.Objects.AddArc(m_value, att)
      Return True
    End Function

    ''' <summary>
    ''' Draws nothing, so the arc shows only in the wire preview.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      args.Pipeline.DrawArc(Me.m_value, args.Color, args.Thickness)
    End Sub
#End Region

#Region "proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Arc.GH_Proxy(Me)
    End Function
    Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_Arc)
      Public Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      ''' <summary>
      ''' Fades the document editor out while the user picks an arc, and the Finally block fades it
      ''' back in even if picking throws. A Nothing result leaves the value unchanged.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim arc As GH_Arc = Getters.GH_ArcGetter.GetArc()
          If arc IsNot Nothing Then Owner.Value = arc.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      ''' <summary>
      ''' Returns a wrapper around a copy of the centre; edits reach the arc only through the
      ''' CenterChanged callback.
      ''' </summary>
      <Category("Geometry")>
      <Description("Arc base plane origin")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Center As GH_Point3d_Wrapper
        Get
          With Owner
            Dim cen As Point3d = .m_value.Center
            Dim ptr As New GH_Point3d_Wrapper(cen, AddressOf Me.CenterChanged)
            .m_value.Center = cen
            Return ptr
          End With
        End Get
      End Property
      ''' <summary>
      ''' Assigns the edited point as the arc's centre.
      ''' </summary>
      Private Sub CenterChanged(sender As GH_Point3d_Wrapper, point As Point3d)
        Owner.m_value.Center = point
      End Sub

      ''' <summary>
      ''' Shows the plane's Z axis. Edits go through NormalChanged, which rebuilds the plane around
      ''' the new Z via GH_PlaneModifier.Set_Z.
      ''' </summary>
      <Category("Geometry")>
      <Description("Arc base plane normal")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Normal As GH_Vector3d_Wrapper
        Get
          Dim pln As Plane = Owner.m_value.Plane
          Dim ptr As New GH_Vector3d_Wrapper(pln.ZAxis, AddressOf Me.NormalChanged)
          Return ptr
        End Get
      End Property
      Private Sub NormalChanged(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      ''' <summary>
      ''' Radius is edited as text. Input that StringToNumber cannot turn into a valid double sets
      ''' the radius to 0, whereas the angle setters ignore such input.
      ''' </summary>
      <Category("Geometry")>
      <Description("Radius of arc")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Radius As String
        Get
          Return Me.NumberToString(Owner.m_value.Radius)
        End Get
        Set(value As String)
          Dim val As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(val) Then
            Owner.m_value.Radius = val
          Else
            Owner.m_value.Radius = 0.0
          End If
        End Set
      End Property

      ''' <summary>
      ''' Read-only, because the length is computed from the current radius and angles.
      ''' </summary>
      <Category("Geometry")>
      <Description("length of arc")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Length As String
        Get
          Return Me.NumberToString(Owner.m_value.Length)
        End Get
      End Property

      ''' <summary>
      ''' Invalid input leaves the start angle as it was. RefreshProperties.All makes the grid
      ''' reread every property, so the radian view updates too.
      ''' </summary>
      <Category("Geometry")>
      <Description("Start angle of arc in degrees")>
      <RefreshProperties(RefreshProperties.All)>
      <DisplayName("Start degrees")>
      Public Property StartDegrees As String
        Get
          Dim num As Double = Owner.m_value.StartAngleDegrees
          Return Me.NumberToString(num)
        End Get
        Set(value As String)
          Dim val As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(val) Then
            Owner.m_value.StartAngleDegrees = val
          End If
        End Set
      End Property

      <Category("Geometry")>
      <Description("end angle of arc in degrees")>
      <RefreshProperties(RefreshProperties.All)>
      <DisplayName("End degrees")>
      Public Property EndDegrees As String
        Get
          Dim num As Double = Owner.m_value.EndAngleDegrees
          Return Me.NumberToString(num)
        End Get
        Set(value As String)
          Dim val As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(val) Then
            Owner.m_value.EndAngleDegrees = val
          End If
        End Set
      End Property

      ''' <summary>
      ''' Shows the same start angle as the degree property in radians; editing either one changes
      ''' both.
      ''' </summary>
      <Category("Geometry")>
      <Description("Start angle of arc in radians")>
      <RefreshProperties(RefreshProperties.All)>
      <DisplayName("Start radians")>
      Public Property StartRadians As String
        Get
          Dim num As Double = Owner.m_value.StartAngle
          Return Me.NumberToString(num)
        End Get
        Set(value As String)
          Dim val As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(val) Then
            Owner.m_value.StartAngle = val
          End If
        End Set
      End Property

      ''' <summary>
      ''' Radian counterpart of EndDegrees; invalid input leaves the end angle unchanged.
      ''' </summary>
      <Category("Geometry")>
      <Description("End angle of arc in radians")>
      <RefreshProperties(RefreshProperties.All)>
      <DisplayName("End radians")>
      Public Property EndRadians As String
        Get
          Dim num As Double = Owner.m_value.EndAngle
          Return Me.NumberToString(num)
        End Get
        Set(value As String)
          Dim val As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(val) Then
            Owner.m_value.EndAngle = val
          End If
        End Set
      End Property
    End Class
#End Region

  End Class
End Namespace
