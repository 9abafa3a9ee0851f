' Wraps a Rhino Line as geometric goo whose validity depends on the absolute tolerance of
' RhinoDoc.ActiveDoc, read again on every check. IsValid gates the bounding boxes, ToString,
' baking and preview, so the same line can change validity when the active document or its
' tolerance changes. CastTo offers Line, PolylineCurve, LineCurve, Polyline and GH_Curve targets,
' while CastFrom accepts only a Line. Endpoints are stored as two points under "ln_a" and "ln_b".
' The nested proxy edits a copy of Owner.Value and assigns it back through the Value property.
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Represents a geometric line goo wrapper.
  ''' </summary>
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Line)
    Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    Public Sub New(ln As Line)
      ' Assigns through the Value property rather than the m_value field.
      Value = ln
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    Public Sub New(item As GH_Line)
      Value = item.Value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateLine()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateLine()
    End Function

    Public Function DuplicateLine() As GH_Line
      ' Duplicate and DuplicateGeometry both come here; Line is a structure, so the new wrapper
      ' holds an independent copy.
      Return New GH_Line(Value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' The comparison is strict: with a tolerance of 0.01, a line of length 0.01 is invalid and
        ' one of 0.011 is valid.
        If m_value.Length > RhinoDoc.ActiveDoc.ModelAbsoluteTolerance Then Return True
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Returns an empty string for a valid line; otherwise the only reason given is the
        ' tolerance test.
        If IsValid Then Return String.Empty
        Return "Length smaller than model absolute tolerance"
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        ' An invalid line reports BoundingBox.Empty rather than the box of its endpoints.
        If Not IsValid Then Return BoundingBox.Empty
        Return m_value.BoundingBox
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Empty
      ' Copying the structure into ln means the transform applies only to the local copy and
      ' m_value is left unchanged.
      Dim ln As Line = m_value
      ln.Transform(xform)
      Return ln.BoundingBox
    End Function

    Public Overrides Function ToString() As String
      If Not IsValid Then Return "Invalid Line"
      ' The text holds no coordinates: a valid line always prints "Line(Line)" because TypeName is
      ' "Line".
      Return String.Concat("Line(", TypeName, ")")
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a line primitive."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Line"
      End Get
    End Property

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      ' Applied in place without a validity check, and this same instance is returned.
      m_value.Transform(xform)
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      ' Only the two endpoints are morphed, so the result stays a straight GH_Line; this instance
      ' is changed and returned.
      m_value = New Line(xmorph.MorphPoint(m_value.From), xmorph.MorphPoint(m_value.[To]))
      Return Me
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Only a boxed Line is accepted; Nothing or any other type, such as a LineCurve, gives False
      ' and leaves the value unchanged.
      If source Is Nothing Then Return False

      If TypeOf source Is Line Then
        m_value = DirectCast(source, Line)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The branches are tried in order and the first match wins: T = Object gets a boxed Line, T
      ' = Curve gets a two-point PolylineCurve, and a LineCurve is produced only when T is
      ' LineCurve itself.
      If GetType(T).IsAssignableFrom(GetType(Line)) Then
        target = DirectCast(CType(m_value, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(PolylineCurve)) Then
        Dim plCurve As PolylineCurve = New PolylineCurve(New Point3d() {m_value.From, m_value.[To]})
        target = DirectCast(CType(plCurve, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(LineCurve)) Then
        Dim c As LineCurve = New LineCurve(m_value)
        target = DirectCast(CType(c, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(Polyline)) Then
        target = DirectCast(CType(New Polyline(New Point3d() {m_value.From, m_value.[To]}), Object), T)
        Return True
      ElseIf GetType(T) Is GetType(GH_Curve) Then
        Dim plCurve As PolylineCurve = New PolylineCurve(New Point3d() {m_value.From, m_value.[To]})
        Dim res As Object = New GH_Curve(plCurve)
        target = DirectCast(res, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The two endpoints go under separate keys, "ln_a" for From and "ln_b" for To, and Read must
      ' use the same keys.
      writer.SetPoint3D("ln_a", New Global.GH_IO.Types.GH_Point3D(m_value.FromX, m_value.FromY, m_value.FromZ))
      writer.SetPoint3D("ln_b", New Global.GH_IO.Types.GH_Point3D(m_value.ToX, m_value.ToY, m_value.ToZ))
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim a As Global.GH_IO.Types.GH_Point3D = reader.GetPoint3D("ln_a")
      Dim b As Global.GH_IO.Types.GH_Point3D = reader.GetPoint3D("ln_b")
      ' The line is rebuilt from the six coordinates and assigned through Value.
      Value = New Line(a.x, a.y, a.z, b.x, b.y, b.z)
      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False
      ' The line is baked as a LineCurve with AddCurve; True is returned for any valid line.
      Dim rc As Curve = New LineCurve(m_value)
      obj_guid = doc.Objects.AddCurve(rc, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Follows Boundingbox, so an invalid line gives an empty clipping box.
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' A line has no mesh preview.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Invalid lines are not drawn; otherwise the colour and thickness come from args unchanged.
      If Not IsValid Then Return
      args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_LineProxy(Me)
    End Function

    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)

      Public Overrides Sub Construct()
        ' Construction is left to the base proxy.
        MyBase.Construct()
      End Sub

      <DisplayName("X")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("Start")>
      <Description("X-component at start of line")>
      Public Property Ax() As String
        Get
          ' Formats with Double.ToString under the current culture.
          Return Owner.Value.FromX.ToString
        End Get
        Set(value As String)
          Dim v1 As Double
          ' Text that does not convert leaves the line unchanged.
          If GH_Convert.ToDouble(value, v1, GH_Conversion.Both) Then
            ' Owner.Value hands back a copy of the structure, so the changed copy has to be
            ' assigned back or the edit would be lost.
            Dim ln As Line = Owner.Value
            ln.From = New Point3d(v1, ln.FromY, ln.FromZ)
            Owner.Value = ln
          End If
        End Set
      End Property

      <DisplayName("Y")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("Start")>
      <Description("Y-component at start of line")>
      Public Property Ay() As String
        Get
          Return Owner.Value.FromY.ToString
        End Get
        Set(value As String)
          Dim v2 As Double
          If GH_Convert.ToDouble(value, v2, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ln.From = New Point3d(ln.FromX, v2, ln.FromZ)
            Owner.Value = ln
          End If
        End Set
      End Property

      <DisplayName("Z")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("Start")>
      <Description("Z-component at start of line")>
      Public Property Az() As String
        Get
          Return Owner.Value.FromZ.ToString
        End Get
        Set(value As String)
          Dim v3 As Double
          If GH_Convert.ToDouble(value, v3, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ln.From = New Point3d(ln.FromX, ln.FromY, v3)
            Owner.Value = ln
          End If
        End Set
      End Property

      <DisplayName("X")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("End")>
      <Description("X-component at end of line")>
      Public Property Bx() As String
        Get
          Return Owner.Value.ToX.ToString
        End Get
        Set(value As String)
          Dim v1 As Double
          If GH_Convert.ToDouble(value, v1, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ' The end-point setters follow the same copy, change and assign-back pattern as the
            ' start ones, changing only To.
            ln.[To] = New Point3d(v1, ln.ToY, ln.ToZ)
            Owner.Value = ln
          End If
        End Set
      End Property

      <DisplayName("Y")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("End")>
      <Description("Y-component at end of line")>
      Public Property [By]() As String
        Get
          Return Owner.Value.ToY.ToString
        End Get
        Set(value As String)
          Dim v2 As Double
          If GH_Convert.ToDouble(value, v2, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ln.[To] = New Point3d(ln.ToX, v2, ln.ToZ)
            Owner.Value = ln
          End If
        End Set
      End Property

      <DisplayName("Z")>
      <RefreshProperties(RefreshProperties.All)>
      <Category("End")>
      <Description("Z-component at end of line")>
      Public Property Bz() As String
        Get
          Return Owner.Value.ToZ.ToString
        End Get
        Set(value As String)
          Dim v3 As Double
          If GH_Convert.ToDouble(value, v3, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ln.[To] = New Point3d(ln.ToX, ln.ToY, v3)
            Owner.Value = ln
          End If
        End Set
      End Property

      <Category("Properties")>
      <Description("Length of line segment")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Length() As String
        Get
          Return Owner.Value.Length.ToString
        End Get
        Set(value As String)
          Dim v1 As Double
          If GH_Convert.ToDouble(value, v1, GH_Conversion.Both) Then
            Dim ln As Line = Owner.Value
            ' The length is changed on the copy and written back through Value like the
            ' coordinates.
            ln.Length = v1
            Owner.Value = ln
          End If
        End Set
      End Property

      ''' <summary>
      ''' Passes the owning GH_Line to the base proxy, which exposes it as Owner.
      ''' </summary>
      Public Sub New(item As GH_Line)
        MyBase.New(item)
      End Sub
    End Class
  End Class 'Class GH_Line
End Namespace
