' Wraps a Rhino Arc as geometric goo, covering copying, validation, bounding boxes, transforms,
' casts, serialization, baking and viewport preview. Arc is a structure, so Transform, Morph and
' GetBoundingBox work on a local copy and either return new goo or only measure, leaving m_value
' as it was. Validity needs both Arc.IsValid and a length above RhinoMath.SqrtEpsilon, and the
' wire preview is gated on that same test. The nested proxy exposes center, normal, radius, length
' and start and end angles for editing, and each edit builds a whole new Arc and assigns it
' through Owner.Value.
Imports System.ComponentModel
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData
    ''' <summary>
    ''' Duplicate and DuplicateGeometry both route through DuplicateArc, so a copy made through
    ''' either interface is the same kind of GH_Arc.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
    Public ReadOnly Property IsValid() As Boolean
      Get
        ' An arc counts as valid only when RhinoCommon accepts it and its length exceeds
        ' RhinoMath.SqrtEpsilon, so a near-zero arc is rejected here and is never drawn by
        ' DrawViewportWires.
        If [m_value].IsValid AndAlso [m_value].Length > RhinoMath.SqrtEpsilon Then Return True
        Return False
      End Get
    End Property 'IsValid
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' The checks follow IsValid in the same order: a passing arc yields an empty string, and a
        ' failed validity test is reported before the tiny-length case.
        If [m_value].IsValid AndAlso [m_value].Length > RhinoMath.SqrtEpsilon Then Return String.Empty
        If Not [m_value].IsValid Then Return "Arc fails validity testing"
        If [m_value].Length <= RhinoMath.SqrtEpsilon Then Return "Arc is tiny and might not be sufficiently precise"
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Dim bbox As BoundingBox
        bbox = [m_value].BoundingBox
        Return bbox
      End Get
    End Property 'Boundingbox
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      ' Assigning the structure copies it, so the transform moves only dup and the stored arc
      ' stays where it is.
      Dim dup As Arc = m_value
      dup.Transform(xform)
      Return dup.BoundingBox()
    End Function
    Public Overrides Function ToString() As String
      Return [m_value].ToString()
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a single curve arc"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property
    ''' <summary>
    ''' Returns new goo holding a transformed copy and leaves the current instance unmodified.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      Dim dup As Arc
      dup = Me.Value
      dup.Transform(xform)
      Return New GH_Arc(dup)
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim dup As Arc
      dup = Me.Value
      ' A null morph is accepted and yields an unchanged copy of the arc.
      If Not xmorph Is Nothing Then xmorph.Morph(dup)
      Return New GH_Arc(dup)
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' A bare Arc or another GH_Arc is taken directly, while null and unrelated objects fail and
      ' leave m_value as it was.
      If source Is Nothing Then Return False
      If (TypeOf source Is Arc) Then
        m_value = CType(source, Arc)
        Return True
      End If
      If (TypeOf source Is GH_Arc) Then
        m_value = CType(source, GH_Arc).Value
        Return True
      End If
      If (TypeOf source Is IGH_GeometricGoo) Then
        ' Other geometric goo is unwrapped to its script value and the cast is retried, so goo
        ' whose script value is an Arc also converts.
        Return CastFrom(CType(source, IGH_GeometricGoo).ScriptVariable())
      End If
      Return False
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Target types are matched by type id: Arc receives the stored value, NurbsCurve receives a
      ' fresh conversion from ToNurbsCurve, and every other type is handed to CastToPriv.
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(Arc))) Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(NurbsCurve))) Then
        target = CType(CObj(m_value.ToNurbsCurve()), T)
        Return True
      End If
      Return CastToPriv(target)
    End Function
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' m_value is reset to the default arc first, so an archive flagged Nulled yields that
      ' default rather than whatever was held before the read.
      m_value = Nothing
      Dim nulled As Boolean
      If reader.TryGetBoolean("Nulled", nulled) Then
        If nulled Then Return True
      End If
      Return MyBase.Read(reader)
    End Function
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' The arc is wrapped in an ArcCurve before it is added to the document. Guid.Empty from Add
      ' means the add failed, and obj_guid is then left unchanged.
      Dim arc_curve As New ArcCurve(Me.m_value)
      Dim id As Guid = doc.Objects.Add(arc_curve, att)
      If id = Guid.Empty Then Return False

      obj_guid = id
      Return True
    End Function
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the plain arc bounding box.
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Arcs have no shaded form, so the mesh pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Invalid or tiny arcs are skipped rather than drawn.
      If Not IsValid Then Return

      args.Pipeline.DrawArc(m_value, args.Color, args.Thickness)
    End Sub
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function


    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)
      Public Sub New(goo As GH_Arc)
        MyBase.New(goo)
      End Sub
      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub

      ' Properties -- General

      <Description("Arc base plane origin")> _
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Center() As GH_Point3d_Wrapper
        Get
          ' Moving the center rebuilds the arc on a plane at the new point with the old X and Y
          ' axes while keeping radius and angle domain, so the arc is translated without turning.
          Return New GH_Point3d_Wrapper(Owner.Value.Center, Sub(pt) Owner.Value = New Arc(New Circle(New Plane(pt, Owner.Value.Plane.XAxis, Owner.Value.Plane.YAxis), Owner.Value.Radius), Owner.Value.AngleDomain))
        End Get
      End Property
      <Description("Arc base plane normal")> _
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
        Get
          ' The new plane is built from center and normal alone, so its X and Y axes are derived
          ' from the new normal rather than copied from the old plane, and the point where the
          ' angle domain starts can move.
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.Normal, Sub(v) Owner.Value = New Arc(New Circle(New Plane(Owner.Value.Center, v), Owner.Value.Radius), Owner.Value.AngleDomain))
        End Get
      End Property
      <Description("Radius of arc")> _
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Radius() As String
        Get
          ' A radius of 2.5 is shown as "2.50 Units".
          Return String.Format("{0:0.00} Units", Owner.Value.Radius)
        End Get
        Set(radius_string As String)
          Dim new_radius As Double
          ' Text that does not parse, or a radius at or below RhinoMath.ZeroTolerance, is ignored
          ' and the arc stays as it was. Otherwise the plane and angle domain are kept.
          If Not GH_Convert.ToDouble_Secondary(radius_string, new_radius) Then Return
          If new_radius <= RhinoMath.ZeroTolerance Then Return
          Owner.Value = New Arc(New Circle(Owner.Value.Plane, new_radius), Owner.Value.AngleDomain)
        End Set
      End Property
      <Description("length of arc")> _
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Length() As String
        Get
          Return String.Format("{0:0.00} Units", Owner.Value.Length)
        End Get
      End Property
      <Description("Start angle of arc in degrees")> _
      <Category("Geometry")>
      <DisplayName("Start degrees")>
      <RefreshProperties(RefreshProperties.All)> _
      Public Property StartDegrees() As String
        Get
          Return String.Format("{0:0.00}", RhinoMath.ToDegrees(Owner.Value.StartAngle))
        End Get
        Set(a As String)
          Dim degrees As Double
          ' Degrees are converted to radians and paired with the current end angle, so "90" with
          ' an end of π gives the domain [π/2, π]. A candidate that fails Arc.IsValid is dropped
          ' without any message.
          If GH_Convert.ToDouble_Secondary(a, degrees) Then
            Dim r As Double = Owner.Value.EndAngle
            Dim new_arc As Arc = New Arc(New Circle(Owner.Value.Plane, Owner.Value.Radius), New Interval(RhinoMath.ToRadians(degrees), r))
            If new_arc.IsValid Then
              Owner.Value = New_Arc
            End If
          End If
        End Set
      End Property
      <Description("end angle of arc in degrees")> _
      <Category("Geometry")>
      <DisplayName("End degrees")>
      <RefreshProperties(RefreshProperties.All)> _
      Public Property EndDegrees() As String
        Get
          Return String.Format("{0:0.00}", RhinoMath.ToDegrees(Owner.Value.EndAngle))
        End Get
        Set(a As String)
          Dim degrees As Double
          ' Works like StartDegrees with the roles swapped: the start angle is kept, the new end
          ' angle replaces the old one, and invalid results are discarded.
          If GH_Convert.ToDouble_Secondary(a, degrees) Then
            Dim r As Double = Owner.Value.StartAngle
            Dim new_arc As Arc = New Arc(New Circle(Owner.Value.Plane, Owner.Value.Radius), New Interval(r, RhinoMath.ToRadians(degrees)))
            If new_arc.IsValid Then
              Owner.Value = New_Arc
            End If
          End If
        End Set
      End Property
      <Description("Start angle of arc in radians")> _
      <Category("Geometry")>
      <DisplayName("Start radians")>
      <RefreshProperties(RefreshProperties.All)> _
      Public Property StartRadians() As String
        Get
          ' Angles are shown in radians to two decimals, so π appears as 3.14.
          Return String.Format("{0:0.00}", Owner.Value.StartAngle)
        End Get
        Set(a As String)
          Dim radians As Double
          ' Same as StartDegrees, except the text is taken as radians with no conversion.
          If GH_Convert.ToDouble_Secondary(a, radians) Then
            Dim r As Double = Owner.Value.EndAngle
            Dim new_arc As Arc = New Arc(New Circle(Owner.Value.Plane, Owner.Value.Radius), New Interval(radians, r))
            If new_arc.IsValid Then
              Owner.Value = New_Arc
            End If
          End If
        End Set
      End Property
      <Description("End angle of arc in radians")> _
      <Category("Geometry")>
      <DisplayName("End radians")>
      <RefreshProperties(RefreshProperties.All)> _
      Public Property EndRadians() As String
        Get
          Return String.Format("{0:0.00}", Owner.Value.EndAngle)
        End Get
        Set(a As String)
          Dim radians As Double
          ' The start angle is kept and the text becomes the new end angle in radians. The arc is
          ' only replaced when the result passes Arc.IsValid.
          If GH_Convert.ToDouble_Secondary(a, radians) Then
            Dim r As Double = Owner.Value.StartAngle
            Dim new_arc As Arc = New Arc(New Circle(Owner.Value.Plane, Owner.Value.Radius), New Interval(r, radians))
            If new_arc.IsValid Then
              Owner.Value = New_Arc
            End If
          End If
        End Set
      End Property

    End Class
  End Class
End Namespace
