' Wraps a Rhino ColorGradient as Grasshopper goo so it can travel through parameters, draw a
' viewport preview, be converted from Grasshopper gradients and colours, and be saved. Every
' member works on the single inherited m_value field. ToString, the preview, CastTo and Write read
' it, and CastFrom replaces it with a new gradient. Read sets properties on the existing gradient,
' so a value must already be in place before Read is called. Copies made through Duplicate or the
' copy constructor hold their own duplicated gradient.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Display
Imports Rhino.Geometry
Namespace Grasshopper.Rhinoceros.Display
  Public NotInheritable Class DisplayColorGradient : Inherits GH_Goo(Of ColorGradient) : Implements IGH_PreviewData
#Region " basic setup "
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(colour As ColorGradient)
      MyBase.New(colour)
    End Sub
    ''' <summary>
    ''' The wrapped gradient is duplicated so the copy and the source can be edited independently,
    ''' and a null value stays null through the ?. operator.
    ''' </summary>
    Public Sub New(other As DisplayColorGradient)
      MyBase.New(other.Value?.Duplicate())
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateColourGradient()
    End Function
    Public Function DuplicateColourGradient() As DisplayColorGradient
      Return New DisplayColorGradient(Me)
    End Function
    ''' <summary>
    ''' Every instance reports as valid, including gradients whose type is None, so IsValidWhyNot
    ''' returns an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If IsValid Then
          Return String.Empty
        Else
          Return "Colour gradient type is none."
        End If
      End Get
    End Property
    ''' <summary>
    ''' Builds "&lt;type&gt;&lt;mode&gt;Gradient (R=&lt;formatted repeat&gt;, C=&lt;stop
    ''' count&gt;)". For example, a linear gradient with a positive Repeat and two stops reads as a
    ''' Linear Reflected Gradient with C=2.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim type As String = String.Empty
      Dim other As String = String.Empty

      Select Case m_value.GradientType
        Case GradientType.None
          type = "Solid "
        Case GradientType.Linear
          type = "Linear "
        Case GradientType.Radial
          type = "Radial "
        Case GradientType.LinearDisabled
          type = "Disabled Linear "
        Case GradientType.RadialDisabled
          type = "Disabled Radial "
      End Select
      ' Solid gradients get no mode word. Otherwise the sign of Repeat picks the word: negative
      ' means wrapped, and zero or positive means reflected.
      If (m_value.GradientType <> GradientType.None) Then
        If (m_value.Repeat < 0) Then
          other = "Wrapped "
        ElseIf (m_value.Repeat >= 0) Then
          other = "Reflected "
        End If
      End If
      Return String.Format("{0}{1}Gradient (R={2}, C={3})", type, other, GH_Format.FormatDouble(m_value.Repeat), m_value.GetColorStops.Length)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A set of gradient colour stops"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Colour Gradient"
      End Get
    End Property
    ''' <summary>
    ''' Only the two axis endpoints bound the preview, so the box is degenerate when they coincide.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Dim left As Point3d = m_value.StartPoint
        Dim right As Point3d = m_value.EndPoint
        Return New BoundingBox(New Point3d() {left, right})
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' The constant is the bit pattern handed to DrawPatternedLine for the dashed axis.
      Const pattern As Integer = 3855
      Dim axis As Line = New Line(m_value.StartPoint, m_value.EndPoint)
      args.Pipeline.DrawPatternedLine(axis, args.Color, pattern, args.Thickness)
      Dim style As PointStyle = CentralSettings.PreviewPointStyle
      Dim radi As Integer = CentralSettings.PreviewPointRadius
      ' The end point is marked unconditionally. The start point is marked only in the branch
      ' below, when the axis is valid, the type is not None and there are fewer than two stops.
      args.Pipeline.DrawPoint(m_value.EndPoint, style, radi, args.Color)

      ' Stop dots need a valid axis and a gradient that is not solid.
      If (axis.IsValid AndAlso (m_value.GradientType <> GradientType.None)) Then
        Dim stops As ColorStop() = m_value.GetColorStops()

        If stops.Length < 2 Then args.Pipeline.DrawPoint(m_value.StartPoint, style, radi, args.Color)

        ' Each stop sits at axis parameter Position divided by the absolute Repeat and carries its
        ' own fill colour. With Repeat -2, a stop at 0.5 lands a quarter of the way from start to
        ' end.
        Dim gradientDots As DisplayPointSet = DisplayPointSet.Create(stops.[Select](Function(s) New DisplayPoint(axis.PointAt(s.Position / Math.Abs(m_value.Repeat))).WithAttributes(New DisplayPointAttributes() With {.FillColor = s.Color})))
        ' Dot diameter is twice the preview point radius times the UI scale, and the outline width
        ' is the wire thickness times the same scale, so both follow display scaling.
        Dim gradientPointsStyle As DisplayPointAttributes = New DisplayPointAttributes() With {.PointStyle = PointStyle.ActivePoint, .FillColor = Drawing.Color.Black, .Diameter = (radi * 2.0F) * GUI.GH_GraphicsUtil.UiScale}
        Dim gradientLineStyle As DisplayPointAttributes = New DisplayPointAttributes() With {.StrokeColor = args.Color, .StrokeWidth = GUI.GH_GraphicsUtil.UiScale * args.Thickness}

        args.Pipeline.DrawPoints(gradientDots, gradientPointsStyle, gradientLineStyle)
      End If
    End Sub
#End Region
#Region " casting "
    ''' <summary>
    ''' Accepts a Grasshopper gradient or a Grasshopper colour and builds a fresh linear gradient
    ''' with Repeat 1, leaving the start and end points at the ColorGradient defaults. Any other
    ''' source returns False and keeps the current value.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GUI.Gradient.GH_Gradient).IsAssignableFrom(source.[GetType]()) Then
#Disable Warning BC42016
        Dim ghGradient As GUI.Gradient.GH_Gradient = CType(source, GUI.Gradient.GH_Gradient)
#Enable Warning BC42016
        Dim stops As ColorStop() = New ColorStop(ghGradient.GripCount - 1) {}
        For i As Integer = 0 To ghGradient.GripCount - 1
          With ghGradient(i)
            ' Only each grip's left colour is kept, at the grip's parameter, so a grip with
            ' different left and right colours loses the right one.
            stops(i) = New ColorStop(.ColourLeft, .Parameter)
          End With
        Next
        m_value = New ColorGradient()
        m_value.SetColorStops(stops)
        m_value.GradientType = GradientType.Linear
        m_value.Repeat = +1
        Return True
      ElseIf GetType(GH_Colour).IsAssignableFrom(source.[GetType]()) Then
        Dim colour As GH_Colour = CType(source, GH_Colour)
        ' A single colour becomes a one-stop gradient at position 0.
        Dim stop0 As ColorStop() = {New ColorStop(colour.Value, 0)}
        m_value = New ColorGradient()
        m_value.SetColorStops(stop0)
        m_value.GradientType = GradientType.Linear
        m_value.Repeat = +1
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Succeeds when T is ColorGradient or one of its base types, and hands out m_value itself
    ''' through an Object cast rather than a duplicate.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(ColorGradient)) Then
        Dim ptr As Object = m_value
        target = CType(ptr, T)
        Return True
      Else
        Return False
      End If
    End Function
#End Region
#Region " de/serialisation "
    ''' <summary>
    ''' Stops are stored as indexed stop_color and stop_position items under color_stop_count. With
    ''' no stops the count is omitted, and Read then treats it as zero.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetInt32("gradient_type", CInt(m_value.GradientType))
      Dim stops As ColorStop() = m_value.GetColorStops()
      If (stops.Length > 0) Then
        writer.SetInt32("color_stop_count", stops.Length)
        For i As Integer = 0 To stops.Length - 1
          writer.SetDrawingColor("stop_color", i, stops(i).Color)
          writer.SetDouble("stop_position", i, stops(i).Position)
        Next
      End If
      writer.SetDouble("repeat", m_value.Repeat)
      writer.SetPoint3D("start_point", New GH_IO.Types.GH_Point3D(m_value.StartPoint.X, m_value.StartPoint.Y, m_value.StartPoint.Z))
      writer.SetPoint3D("end_point", New GH_IO.Types.GH_Point3D(m_value.EndPoint.X, m_value.EndPoint.Y, m_value.EndPoint.Z))
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_value.GradientType = CType(reader.GetInt32("gradient_type"), GradientType)
      Dim n As Integer = 0
      reader.TryGetInt32("color_stop_count", n)
      ' When n is 0 the upper bound is -1, which makes an empty array, so a gradient saved without
      ' stops is restored with none.
      Dim stops As ColorStop() = New ColorStop(n - 1) {}
      If (n > 0) Then
        For i As Integer = 0 To n - 1
          stops(i) = New ColorStop() With {.Color = reader.GetDrawingColor("stop_color", i), .Position = reader.GetDouble("stop_position", i)}
        Next
      End If
      m_value.SetColorStops(stops)
      m_value.Repeat = reader.GetDouble("repeat")
      Dim start As GH_IO.Types.GH_Point3D = reader.GetPoint3D("start_point")
      m_value.StartPoint = New Point3d(start.x, start.y, start.z)
      Dim [end] As GH_IO.Types.GH_Point3D = reader.GetPoint3D("end_point")
      m_value.EndPoint = New Point3d([end].x, [end].y, [end].z)
      Return True
    End Function
#End Region
  End Class
End Namespace
