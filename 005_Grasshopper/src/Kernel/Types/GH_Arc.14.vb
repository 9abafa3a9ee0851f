' Wraps an OpenNURBS arc as Grasshopper goo, so that it can be copied, cast, transformed, shown in
' a property grid, serialized and baked into a Rhino document. Every constructor and `Read` go
' through the `Set` overloads, which leave the current arc untouched when any input is Nothing (or
' the radius is NaN). The geometry lives in memory rather than being referenced from a document,
' so the cache and reference members do nothing. The nested proxy edits the owning arc directly
' through the plane, radius and angle domain fields.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Documentation
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types.Transforms
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Undo
Imports System.Runtime.InteropServices
Imports Grasshopper.GUI.HTML
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Types
Public Class GH_Arc
  Inherits RMA.OpenNURBS.OnArc
  Implements IGH_GeometricGoo, IGH_BakeAwareData

#Region "Constructors"
  Sub New()
  End Sub
  Public Sub New(ByVal nPlane As RMA.OpenNURBS.IOnPlane, nRadius As Double, ByVal nRadians As RMA.OpenNURBS.OnInterval)
    [Set](nPlane, nRadius, nRadians)
  End Sub

  Public Sub New(nCircle As RMA.OpenNURBS.IOnCircle)

    [Set](nCircle)

  End Sub

  Public Sub New(ByVal nArc As RMA.OpenNURBS.IOnArc)

    [Set](nArc)

  End Sub
#End Region

#Region "Overrides"
  ''' <summary>
  ''' Replaces plane, radius and angle domain only when all three inputs are usable. Otherwise it
  ''' returns quietly and the previous arc stays in place.
  ''' </summary>
  Public Overloads Sub [Set](ByVal nPlane As RMA.OpenNURBS.IOnPlane, ByVal nRadius As Double, ByVal nRadians As RMA.OpenNURBS.OnInterval)

    If (nPlane Is Nothing) Then
    Else
      If (Double.IsNaN(nRadius)) Then

      Else
        If (nRadians Is Nothing) Then

        Else

          plane = New RMA.OpenNURBS.OnPlane(nPlane)
          radius = nRadius
          Me.SetAngleIntervalRadians(nRadians)

        End If
      End If
    End If


  End Sub
  ''' <summary>
  ''' Copies the circle's plane and radius and gives it the full 0 to 2π domain, so the result is a
  ''' closed arc.
  ''' </summary>
  Public Overloads Sub [Set](ByVal nBase As RMA.OpenNURBS.IOnCircle)

    If (nBase Is Nothing) Then

    Else

      plane = New RMA.OpenNURBS.OnPlane(nBase.plane)
      radius = nBase.radius
      SetAngleIntervalRadians(New RMA.OpenNURBS.OnInterval(0.0, 2.0 * Math.PI))

    End If

  End Sub
  ''' <summary>
  ''' Copies plane, radius and angle domain from another arc. `DuplicateArc` and the copy
  ''' constructor rely on this.
  ''' </summary>
  Public Overloads Sub [Set](ByVal nBase As RMA.OpenNURBS.IOnArc)

    If (nBase Is Nothing) Then

    Else

      plane = New RMA.OpenNURBS.OnPlane(nBase.plane)
      radius = nBase.radius
      SetAngleIntervalRadians(nBase.DomainRadians())

    End If

  End Sub
  ''' <summary>
  ''' Builds a temporary three-point OnArc and copies it through the arc overload. Nothing changes
  ''' if any point is missing.
  ''' </summary>
  Public Overloads Sub [Set](ByVal pStart As RMA.OpenNURBS.IOn3dPoint, ByVal pMid As RMA.OpenNURBS.IOn3dPoint, ByVal pEnd As RMA.OpenNURBS.IOn3dPoint)

    If (pStart Is Nothing) Then
    ElseIf (pEnd Is Nothing) Then
    ElseIf (pMid Is Nothing) Then
    Else

      [Set](DirectCast(New RMA.OpenNURBS.OnArc(pStart, pMid, pEnd), RMA.OpenNURBS.IOnArc))

    End If


  End Sub
  ''' <summary>
  ''' Builds the arc from its start point, its tangent at the start and its end point. It does this
  ''' by finding the arc's midpoint and passing the three points to the overload above.
  ''' </summary>
  Public Overloads Sub [Set](ByVal pStart As RMA.OpenNURBS.IOn3dPoint, ByVal vDir As RMA.OpenNURBS.IOn3dVector, ByVal pEnd As RMA.OpenNURBS.IOn3dPoint)

    If (pStart Is Nothing) Then

    ElseIf (pEnd Is Nothing) Then

    ElseIf (vDir Is Nothing) Then

    Else

            Dim Start As New RMA.OpenNURBS.On3dPoint(pStart)
            Dim [End] As New RMA.OpenNURBS.On3dPoint(pEnd)
            Dim vMid As RMA.OpenNURBS.On3dVector
            Dim vNext As RMA.OpenNURBS.On3dVector
            Dim d As Double
            Dim vDir2 As New RMA.OpenNURBS.On3dVector(vDir)

            vNext = [End] - Start

            ' A zero-length chord, or a tangent parallel or antiparallel to the chord, fixes no
            ' arc. In those cases the method returns and leaves the arc unchanged.
            If vNext.LengthSquared() = 0 Then Return

            If vNext.IsParallelTo(vDir2) <> 0 Then Return

            vNext.Unitize()
            vDir2.Unitize()

            ' The unit sum bisects the angle between tangent and chord, which is the direction
            ' from the start to the arc's midpoint.
            vMid = vNext + vDir2
            vMid.Unitize()

            ' The dot product is the cosine of the half-angle, so d becomes the distance from the
            ' start to the arc midpoint. Example: start (0,0,0), end (2,0,0), tangent (0,1,0)
            ' gives vMid (0.707,0.707,0) and d = 1/0.707 = 1.414. The midpoint is then (1,1,0), a
            ' half circle of radius 1.
            d = 0.5 * Start.DistanceTo([End]) / (vMid * vDir2)
            vMid *= d

            [Set](pStart, Start + vMid, pEnd)

    End If


  End Sub
#End Region

#Region "GH_IGoo"
  Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
    Return DuplicateArc()
  End Function

#End Region

#Region "GH_IGeometry"
  Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
    Return DuplicateArc()
  End Function

  ''' <summary>
  ''' Copies the arc into a new, independent instance. `Duplicate` and `DuplicateGeometry` both
  ''' return this.
  ''' </summary>
  Public Shadows Function DuplicateArc() As GH_Arc
    Return New GH_Arc(DirectCast(Me, RMA.OpenNURBS.IOnArc))
  End Function


  Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
    Return New GH_ArcProxy(Me)
  End Function

  Public Shadows ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
    Get
      Return MyBase.IsValid()
    End Get
  End Property


  Public Overrides Function ToString() As String
    Return GH_Format.FormatArc(Me)
  End Function

  Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
    Get
      Return "3D circular arc"
    End Get
  End Property

  Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
    Get
      Return "Arc"
    End Get
  End Property
  Public Overloads Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
  End Sub

  Public ReadOnly Property IsGeometryLoaded() As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
    Get
      Return True
    End Get
  End Property

  Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
    Return True
  End Function

  Public ReadOnly Property IsReferencedGeometry() As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
    Get
      Return False
    End Get
  End Property

  Public Property ReferenceID() As Guid Implements IGH_GeometricGoo.ReferenceID
    Get
      Return Guid.Empty
    End Get
    Set(ByVal value As Guid)
    End Set
  End Property

  ''' <summary>
  ''' Builds a fresh tight box on each call. `Boundingbox` uses it with no caching.
  ''' </summary>
  Public Function CalculateBoundingBox() As RMA.OpenNURBS.OnBoundingBox
    Dim bbox As New RMA.OpenNURBS.OnBoundingBox()
    GetTightBoundingBox(bbox)
    Return bbox
  End Function
  Public ReadOnly Property Boundingbox() As RMA.OpenNURBS.OnBoundingBox Implements IGH_GeometricGoo.Boundingbox
    Get
      Return CalculateBoundingBox()
    End Get
  End Property

  ''' <summary>
  ''' A similarity keeps the arc circular, so the transform is applied in place and the method
  ''' returns Nothing. Any other transform turns a NURBS copy into a new GH_Curve and leaves this
  ''' arc unchanged.
  ''' </summary>
  Public Shadows Function Transform(ByVal xForm As RMA.OpenNURBS.IOnXform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
    If (xForm.IsSimilarity() = 0) Then
      Dim crv As New RMA.OpenNURBS.OnNurbsCurve()
      GetNurbForm(crv)
      crv.Transform(xForm)
      Return New GH_Curve(crv)
    End If
    MyBase.Transform(xForm)
    Me.ClearCaches()
    Return Nothing
  End Function

  ''' <summary>
  ''' A space morph can bend the arc out of a circle, so it always works on a NURBS copy. It returns
  ''' a GH_Curve, or Nothing if the morph fails.
  ''' </summary>
  Public Function Morph(ByVal xMorph As RMA.OpenNURBS.IOnSpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
    Dim crv As New RMA.OpenNURBS.OnNurbsCurve()
    GetNurbForm(crv)

    If (crv.Morph(xMorph)) Then
      Return New GH_Curve(crv)
    End If

    Return Nothing
  End Function
  Public Shadows Sub Translate(ByVal vMove As RMA.OpenNURBS.IOn3dVector) Implements IGH_GeometricGoo.Translate
    MyBase.Translate(vMove)
    Me.ClearCaches()
  End Sub


  Public Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
    Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
  End Function

  Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
    ' Only targets that can hold the type in `GH_TypeLib.t_on_arc` succeed. The target receives a
    ' new OnArc copy, not this instance.
    If (GetType(T).IsAssignableFrom(GH_TypeLib.t_on_arc)) Then
      If (Not LoadGeometry()) Then Return False
      Dim ptr As Object = New RMA.OpenNURBS.OnArc(DirectCast(Me, RMA.OpenNURBS.IOnArc))
      target = DirectCast(ptr, T)
      Return True
    End If
    Return False
  End Function
#End Region

#Region "IO_Methods"

  ''' <summary>
  ''' Stores only the origin and the x and y axes of the plane. Read rebuilds the plane from those,
  ''' so the z axis follows from them. The domain goes into two indexed "Angle" entries, 0 for the
  ''' minimum and 1 for the maximum.
  ''' </summary>
  Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.Serialization.IGH_Writeable.Write
    writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(plane.origin.x, plane.origin.y, plane.origin.z, plane.xaxis.x, plane.xaxis.y, plane.xaxis.z, plane.yaxis.x, plane.yaxis.y, plane.yaxis.z))
    writer.SetDouble("Radius", radius)
    writer.SetDouble("Angle", 0, DomainRadians().Min())
    writer.SetDouble("Angle", 1, DomainRadians().Max())

    Return True
  End Function
  ''' <summary>
  ''' Rebuilds the arc through `Set`, so a NaN radius keeps the previous arc. The method still
  ''' returns True in that case.
  ''' </summary>
  Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.Serialization.IGH_Readable.Read
    Dim pln As GH_Plane = reader.GetPlane("Plane")
    [Set](New RMA.OpenNURBS.OnPlane(New RMA.OpenNURBS.On3dPoint(pln.Origin.x, pln.Origin.y, pln.Origin.z), New RMA.OpenNURBS.On3dVector(pln.XAxis.x, pln.XAxis.y, pln.XAxis.z), New RMA.OpenNURBS.On3dVector(pln.YAxis.x, pln.YAxis.y, pln.YAxis.z)), reader.GetDouble("Radius"), New RMA.OpenNURBS.OnInterval(reader.GetDouble("Angle", 0), reader.GetDouble("Angle", 1)))
    Return True
  End Function
#End Region

#Region "Special Attributes"
#Region "GH_ArcProxy"
  ''' <summary>
  ''' Exposes the owning arc to a property grid. Every setter writes straight into `m_owner`, and
  ''' RefreshProperties.All makes the grid re-read all values after a change.
  ''' </summary>
  Public Class GH_ArcProxy
    Inherits GH_GooProxy(Of GH_Arc)

    Sub New(ByVal nOwner As GH_Arc)
      MyBase.New(nOwner)
    End Sub

    <Description("Arc base plane origin")> _
    <Category("Geometry")> _
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Center() As GH_On3dPoint_Wrapper
      Get
        ' The wrapper gets the origin together with a callback, and the origin is assigned back to
        ' the plane before the wrapper is returned.
        With (Me.m_owner.plane)
          Dim _center = .origin
          Dim wpt As New GH_On3dPoint_Wrapper(_center, AddressOf CenterChanged)
          .origin = _center
          Return wpt
        End With
      End Get
    End Property
    Protected Sub CenterChanged(ByVal sender As GH_WrapperBase)
      ' Recomputes the plane equation after the wrapped origin is edited, keeping it in step with
      ' the new origin.
      Call Me.m_owner.plane.UpdateEquation()
    End Sub

    <Description("Arc base plane normal")> _
    <Category("Geometry")> _
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Normal() As GH_On3dVector_Wrapper
      Get
        With (Me.m_owner.plane)
          Dim _normal = .zaxis
          Dim wpt As New GH_On3dVector_Wrapper(_normal, AddressOf NormalChanged)
          .zaxis = _normal
          Return wpt
        End With
      End Get
    End Property
    Protected Sub NormalChanged(ByVal sender As GH_WrapperBase)
      Dim _normal = DirectCast(sender, GH_On3dVector_Wrapper)
      ' Passes the edited vector to `GH_OnPlaneModifier.Set_Z`, which sets it as the z axis of the
      ' owner's plane.
      Call GH_OnPlaneModifier.Set_Z(Me.m_owner.plane, _normal.InternalVector())
    End Sub

    <RefreshProperties(RefreshProperties.All)>
    <Description("Radius of arc")>
    <Category("Geometry")>
    Public Property Radius() As Double
      Get
        Return Me.m_owner.radius
      End Get
      Set(ByVal value As Double)
        ' Writes the radius with no checks. Zero or negative values are accepted here, though
        ' `BakeGeometry` later refuses them.
        Me.m_owner.radius = value
      End Set
    End Property

    <Description("length of arc")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Circumference() As Double
      Get
        ' Returns the arc length of the current domain, not the full circle's circumference.
        Return Me.m_owner.Length()
      End Get
    End Property

    <Description("Start angle of arc in degrees")>
    <Category("Geometry")>
    <DisplayName("Start degrees")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property StartDegrees() As Double
      Get
        Return Me.m_owner.DomainDegrees().m_t(0)
      End Get
      Set(ByVal value As Double)
        ' Converts degrees to radians and keeps the current end angle. `MakeIncreasing` swaps the
        ' ends when the new start passes the end. Example: domain [0, π/2] with start set to 180°
        ' gives [π, π/2], which becomes [π/2, π].
        value = Math.PI * (value / 180.0)
        Dim d As New RMA.OpenNURBS.OnInterval(value, Me.m_owner.DomainRadians().m_t(1))
        d.MakeIncreasing()
        Me.m_owner.SetAngleIntervalRadians(d)
      End Set
    End Property

    <Description("end angle of arc in degrees")>
    <Category("Geometry")>
    <DisplayName("End degrees")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property EndDegrees() As Double
      Get
        Return Me.m_owner.DomainDegrees().m_t(1)
      End Get
      Set(ByVal value As Double)
        ' Same scheme as the start angle: 90° becomes π/2, combined with the existing start and
        ' reordered if needed.
        value = Math.PI * (value / 180.0)
        Dim d As New RMA.OpenNURBS.OnInterval(Me.m_owner.DomainRadians().m_t(0), value)
        d.MakeIncreasing()
        Me.m_owner.SetAngleIntervalRadians(d)
      End Set
    End Property

    <Description("Start angle of arc in radians")>
    <Category("Geometry")>
    <DisplayName("Start radians")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property StartRadians() As Double
      Get
        Return Me.m_owner.DomainRadians().m_t(0)
      End Get
      Set(ByVal value As Double)
        ' Takes radians directly. The interval is reordered so the start never ends up above the
        ' end.
        Dim d As New RMA.OpenNURBS.OnInterval(value, Me.m_owner.DomainRadians().m_t(1))
        d.MakeIncreasing()
        Me.m_owner.SetAngleIntervalRadians(d)
      End Set
    End Property

    <Description("End angle of arc in radians")>
    <Category("Geometry")>
    <DisplayName("End radians")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property EndRadians() As Double
      Get
        Return Me.m_owner.DomainRadians().m_t(1)
      End Get
      Set(ByVal value As Double)
        ' Combines the new end with the existing start. If the end falls below the start, the two
        ' swap roles.
        Dim d As New RMA.OpenNURBS.OnInterval(Me.m_owner.DomainRadians().m_t(0), value)
        d.MakeIncreasing()
        Me.m_owner.SetAngleIntervalRadians(d)
      End Set
    End Property

  End Class
#End Region


#End Region

#Region "Bake Geometry"
  ''' <summary>
  ''' Refuses to bake an arc with a non-positive radius or a zero sweep angle, returning False
  ''' without touching the document. Otherwise it adds the arc as a curve object and reports its id
  ''' from the new object's attributes.
  ''' </summary>
  Public Function BakeGeometry(ByVal doc As RMA.Rhino.MRhinoDoc, ByVal att As RMA.Rhino.IRhinoObjectAttributes, ByRef obj_guid As System.Guid, ByRef obj_inst As RMA.Rhino.IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    If (radius <= 0.0) Then Return False
    If (AngleRadians() = 0.0) Then Return False
    obj_inst = doc.AddCurveObject(DirectCast(Me, RMA.OpenNURBS.IOnArc), DirectCast(att, RMA.OpenNURBS.IOn3dmObjectAttributes))
    obj_guid = DirectCast(obj_inst.Attributes(), RMA.OpenNURBS.IOn3dmObjectAttributes).m_uuid
    Return True
  End Function
#End Region
End Class
End Namespace
