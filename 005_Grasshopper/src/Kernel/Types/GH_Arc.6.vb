' Wraps a RhinoCommon Arc value as Grasshopper data and supplies duplication, validity text,
' bounding boxes, transforms, casting, serialization, baking into a Rhino document and viewport
' preview. Transforms that keep the arc's shape modify the wrapped value in place and return the
' same instance, while other transforms, and every morph, hand back a new GH_Curve built from a
' NURBS copy. A nested proxy exposes the centre, normal, radius and angles as editable text
' properties for a property grid, writing straight into the owner's value, and its Construct lets
' the user pick a replacement arc interactively.
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Getters

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects

Imports Rhino

Namespace Grasshopper.Kernel.Types
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region "constructors"
    Public Sub New()
    End Sub
    Public Sub New(arc As Arc)
      MyBase.New(arc)
    End Sub
    ''' <summary>
    ''' Null is rejected; otherwise the value and reference ID are copied. Arc is a structure, so
    ''' the new instance's value is independent of the original.
    ''' </summary>
    Public Sub New(other As GH_Arc)
      If (other Is Nothing) Then
        Throw New ArgumentNullException("other")
      End If
      Value = other.Value
      ReferenceID = other.ReferenceID
    End Sub
#End Region

#Region "methods"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
    ''' <summary>
    ''' Checked by Transform and BakeGeometry before they use the value.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' Measured on a NURBS copy of the arc, so the box is taken from the transformed curve itself.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      Dim arcNurb As NurbsCurve = m_value.ToNurbsCurve()
      Return arcNurb.GetBoundingBox(xform)
    End Function


    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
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
    ''' <summary>
    ''' An invalid arc gives Nothing. A similarity keeps a circular arc circular, so it is applied
    ''' in place and Me is returned; anything else, such as scaling by 2 along X only, returns a new
    ''' GH_Curve and leaves this arc untouched.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If (Not Me.IsValid) Then Return Nothing

      If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) Then
        ' Arcs don't like NonSimilarity transforms, convert to NurbsCurve
        Dim crv As NurbsCurve = Me.m_value.ToNurbsCurve
        crv.Transform(xform)
        Return New GH_Curve(crv)
      End If

      Me.m_value.Transform(xform)
      Return Me
    End Function

    ''' <summary>
    ''' A morph can bend the arc out of any circle, so the result is always a GH_Curve built from a
    ''' NURBS copy; this arc stays unchanged.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim crv As NurbsCurve = Me.m_value.ToNurbsCurve
      xmorph.Morph(crv)
      Return New GH_Curve(crv)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' Succeeds only when GH_TypeLib.t_rc_arc is assignable to T, and then hands out the wrapped
    ''' value; any other T returns False with target unchanged.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc) Then
        target = CType(CObj(m_value), T)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Stores the plane as origin, X axis and Y axis (nine numbers), then the radius, then the
    ''' angle domain as two indexed "Angle" entries: 0 for the start and 1 for the end. Always
    ''' returns True.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane( _
        Me.m_value.Plane.Origin.X, Me.m_value.Plane.Origin.Y, Me.m_value.Plane.Origin.Z, _
        Me.m_value.Plane.XAxis.X, Me.m_value.Plane.XAxis.Y, Me.m_value.Plane.XAxis.Z, _
        Me.m_value.Plane.YAxis.X, Me.m_value.Plane.YAxis.Y, Me.m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", Me.m_value.Radius)
      writer.SetDouble("Angle", 0, Me.m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, Me.m_value.AngleDomain.Max)
      Return True

    End Function
#End Region

    ''' <summary>
    ''' An invalid arc is not baked: False is returned and obj_guid keeps the value passed in.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (Not IsValid) Then Return False

      obj_guid = doc.Objects.AddArc(Value, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Arcs have no mesh preview, so this draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      args.Pipeline.DrawArc(Me.Value, args.Color, args.Thickness)
    End Sub
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

#Region "properties"
    ''' <summary>
    ''' Property-grid view of one GH_Arc; each setter writes straight into the owner's m_value.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Public Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub
      ''' <summary>
      ''' The document editor fades out while the user picks an arc and is faded back in by Finally
      ''' even if picking throws; a Nothing result leaves the value unchanged.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim picked As GH_Arc = GH_ArcGetter.GetArc
          If (Not picked Is Nothing) Then
            Owner.Value = picked.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      ''' <summary>
      ''' The wrapper is handed the current centre and CenterChanged, so grid edits to it arrive
      ''' there and move the arc's centre.
      ''' </summary>
      <Category("Geometry"), Description("Arc base plane origin"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Center() As GH_Point3d_Wrapper
        Get
          With Owner
            Dim pt As Point3d = .m_value.Center
            Dim wrap As New GH_Point3d_Wrapper(pt, AddressOf CenterChanged)
            .m_value.Center = pt
            Return wrap
          End With
        End Get
      End Property
      Private Sub CenterChanged(sender As GH_Point3d_Wrapper, point As Point3d)
        Owner.m_value.Center = point
      End Sub

      ''' <summary>
      ''' Edits to the returned vector arrive in NormalChanged, which replaces the plane through
      ''' GH_PlaneModifier.Set_Z.
      ''' </summary>
      <Category("Geometry"), Description("Arc base plane normal"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
        Get
          With Owner
            Dim basePlane As Plane = .m_value.Plane
            Dim nrml As Vector3d = basePlane.ZAxis
            Dim wrap As New GH_Vector3d_Wrapper(nrml, AddressOf NormalChanged)
            basePlane.ZAxis = nrml
            Return wrap
          End With
        End Get
      End Property
      Private Sub NormalChanged(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      ''' <summary>
      ''' Text that doesn't parse to a valid number sets the radius to 0 instead of keeping the old
      ''' one; the angle setters below ignore such input.
      ''' </summary>
      <Category("Geometry"), Description("Radius of arc"), RefreshProperties(RefreshProperties.All)>
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(value As String)
          Dim R As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(R) Then
            Owner.m_value.Radius = R
          Else
            Owner.m_value.Radius = 0
          End If
        End Set
      End Property
      ''' <summary>
      ''' Read-only, as it follows from the radius and the angle span.
      ''' </summary>
      <Category("Geometry"), Description("length of arc"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property
      ''' <summary>
      ''' Degrees and radians edit the same angle domain, so changing one changes what the other
      ''' shows; RefreshProperties.All makes the grid reread every property after an edit.
      ''' </summary>
      <Category("Geometry"), DisplayName("Start degrees"), Description("Start angle of arc in degrees"), RefreshProperties(RefreshProperties.All)>
      Public Property StartDegrees() As String
        Get
          Dim val As Double = Owner.m_value.StartAngleDegrees
          Return NumberToString(val)
        End Get
        Set(value As String)
          Dim A As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(A) Then
            Owner.m_value.StartAngleDegrees = A
          End If
        End Set
      End Property
      <Category("Geometry"), DisplayName("End degrees"), Description("end angle of arc in degrees"), RefreshProperties(RefreshProperties.All)>
      Public Property EndDegrees() As String
        Get
          Dim val As Double = Owner.m_value.EndAngleDegrees
          Return NumberToString(val)
        End Get
        Set(value As String)
          Dim A As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(A) Then
            Owner.m_value.EndAngleDegrees = A
          End If
        End Set
      End Property
      ''' <summary>
      ''' Same angle as Start degrees, in radians; e.g. entering 3.14159 here shows about 180 there.
      ''' </summary>
      <Category("Geometry"), DisplayName("Start radians"), Description("Start angle of arc in radians"), RefreshProperties(RefreshProperties.All)>
      Public Property StartRadians() As String
        Get
          Dim val As Double = Owner.m_value.StartAngle
          Return NumberToString(val)
        End Get
        Set(value As String)
          Dim A As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(A) Then
            Owner.m_value.StartAngle = A
          End If
        End Set
      End Property
      <Category("Geometry"), DisplayName("End radians"), Description("End angle of arc in radians"), RefreshProperties(RefreshProperties.All)>
      Public Property EndRadians() As String
        Get
          Dim val As Double = Owner.m_value.EndAngle
          Return NumberToString(val)
        End Get
        Set(value As String)
          Dim A As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(A) Then
            Owner.m_value.EndAngle = A
          End If
        End Set
      End Property
    End Class
#End Region

  End Class
End Namespace
