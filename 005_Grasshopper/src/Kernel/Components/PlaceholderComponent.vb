' Attribute classes that draw placeholder objects on the canvas. The input and output kinds each
' expose one grip and draw at most incoming wires. The floating kind draws a dashed white rounded
' box with a grip dot on each side. The component kind spreads its parameters' grips down its left
' and right edges before drawing the same box. None of them can be picked, show tooltips or show
' message balloons, and the floating and component kinds keep Bounds and Pivot exactly as
' assigned, because nothing in their layout code recomputes them.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Components

  ''' <summary>
  ''' Defines the attributes for a placeholder input proxy.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderInputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Input grip only; the output attributes below are the mirror image.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Both pick tests return False, so the proxy can be selected neither by point nor by box.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()
      'No layout. Ever.
    End Sub

    ''' <summary>
    ''' Only incoming wires from Owner.Sources are drawn; the proxy body itself stays invisible on
    ''' every other channel.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GUI.Canvas.GH_Canvas, ByVal graphics As Graphics, ByVal channel As GUI.Canvas.GH_CanvasChannel)
      If (channel = GUI.Canvas.GH_CanvasChannel.Wires) Then
        RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Mirror of the input attributes with only an output grip; it draws nothing on any channel.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderOutputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()
      'Do nothing.
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GUI.Canvas.GH_Canvas, ByVal graphics As Graphics, ByVal channel As GUI.Canvas.GH_CanvasChannel)
      'Do nothing.
    End Sub

  End Class

  Friend NotInheritable Class GH_PlaceholderFloatingAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Backing fields let Read store pivot and bounds directly; with Layout and ExpireLayout empty,
    ''' they change only when set again.
    ''' </summary>
    Private _Bounds As RectangleF
    Public Overrides Property Bounds As RectangleF
      Get
        Return _Bounds
      End Get
      Set(ByVal value As RectangleF)
        _Bounds = value
      End Set
    End Property

    Private _Pivot As PointF
    Public Overrides Property Pivot As PointF
      Get
        Return _Pivot
      End Get
      Set(ByVal value As PointF)
        _Pivot = value
      End Set
    End Property

    Protected Overrides Sub Layout()
      'No layout. Ever.
    End Sub

    Public Overrides Sub ExpireLayout()
      'No layout. Ever.
    End Sub

    ''' <summary>
    ''' Neither pick test nor the tooltip test ever succeeds, so the placeholder cannot be selected
    ''' or hovered.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsTooltipRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' On the wire channel only incoming wires are drawn; on the object channel two dots go on the
    ''' grips, then the box. Other channels draw nothing.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GUI.Canvas.GH_Canvas, ByVal graphics As Graphics, ByVal channel As GUI.Canvas.GH_CanvasChannel)
      If channel = GUI.Canvas.GH_CanvasChannel.Wires Then
        RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])
        Return
      ElseIf channel = GUI.Canvas.GH_CanvasChannel.Objects Then
        ' An 8×8 ellipse offset by 4 on each axis is centred on the grip point.
        Dim rec As RectangleF = New RectangleF(InputGrip.X - 4, InputGrip.Y - 4, 8, 8)
        graphics.FillEllipse(Brushes.DimGray, rec)
        rec = New RectangleF(OutputGrip.X - 4, OutputGrip.Y - 4, 8, 8)
        graphics.FillEllipse(Brushes.DimGray, rec)

        ' Bounds is converted to an integer rectangle and given corners of radius 3; it is filled
        ' white first so the dashed outline lands on top.
        Dim path As GraphicsPath = GUI.Canvas.GH_CapsuleRenderEngine.CreateRoundedRectangle(GH_Convert.ToRectangle(Bounds), 3)
        Dim outline As Pen = New Pen(Color.DimGray, 1.0F)
        outline.DashStyle = DashStyle.Dash
        graphics.FillPath(Brushes.White, path)
        graphics.DrawPath(outline, path)
        ' Each Render call creates a new path and pen, so both are released here.
        path.Dispose()
        outline.Dispose()
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Component counterpart of the floating attributes; unlike those, its Layout places the
  ''' attributes of every child parameter.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderComponentAttributes
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As GH_PlaceholderComponent)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    Private _Bounds As RectangleF
    Public Overrides Property Bounds As RectangleF
      Get
        Return _Bounds
      End Get
      Set(ByVal value As RectangleF)
        _Bounds = value
      End Set
    End Property

    Private _Pivot As PointF
    Public Overrides Property Pivot As PointF
      Get
        Return _Pivot
      End Get
      Set(ByVal value As PointF)
        _Pivot = value
      End Set
    End Property

    ''' <summary>
    ''' Splits the height evenly among the inputs and then among the outputs. For example, with
    ''' Bounds.Height 60 and three inputs, each slot is 20 high and the pivots sit at Top, Top+20
    ''' and Top+40 on the left edge.
    ''' </summary>
    Protected Overrides Sub Layout()
      'Since we don't really care if we're hidden or not, we'll
      'Just position input grips on the left and output grips on the right
      'Ignoring the vertical centre.

      Dim param_count As Integer = Owner.Params.Input.Count
      ' Max keeps the divisor at least 1, so a component with no inputs does not produce an
      ' infinite slot height.
      Dim param_height As Single = Bounds.Height / Math.Max(param_count, 1)

      For i As Integer = 0 To (param_count - 1)
        Dim attrib As IGH_Attributes = Owner.Params.Input(i).Attributes
        attrib.Pivot = New PointF(Bounds.Left, Bounds.Top + (i * param_height))
        ' The zero width makes each slot a vertical line on the edge, starting at its pivot.
        attrib.Bounds = New RectangleF(attrib.Pivot, New SizeF(0, param_height))
      Next

      param_count = Owner.Params.Output.Count
      param_height = Bounds.Height / Math.Max(param_count, 1)

      For i As Integer = 0 To (param_count - 1)
        Dim attrib As IGH_Attributes = Owner.Params.Output(i).Attributes
        ' Outputs use the same scheme on the right edge.
        attrib.Pivot = New PointF(Bounds.Right, Bounds.Top + (i * param_height))
        attrib.Bounds = New RectangleF(attrib.Pivot, New SizeF(0, param_height))
      Next
    End Sub

    ''' <summary>
    ''' Left empty; the stored Bounds and Pivot are the only placement data for the component
    ''' itself.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      'No layout. Ever.
    End Sub

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsTooltipRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Wires are left to the base component attributes. The object channel draws a dot on every
    ''' child grip placed by Layout, then the same dashed capsule as the floating kind.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GUI.Canvas.GH_Canvas, ByVal graphics As Graphics, ByVal channel As GUI.Canvas.GH_CanvasChannel)
      Select Case channel
        Case GUI.Canvas.GH_CanvasChannel.Wires
          MyBase.Render(canvas, graphics, channel)

        Case GUI.Canvas.GH_CanvasChannel.Objects

          'Draw grips.
          For i As Integer = 0 To Owner.Params.Input.Count - 1
            ' The grip is read from the child's attributes, so the dots follow the slots that
            ' Layout assigned.
            Dim grip As PointF = Owner.Params.Input(i).Attributes.InputGrip
            Dim rec As RectangleF = New RectangleF(grip.X - 4, grip.Y - 4, 8, 8)
            graphics.FillEllipse(Brushes.DimGray, rec)
          Next
          For i As Integer = 0 To Owner.Params.Output.Count - 1
            Dim grip As PointF = Owner.Params.Output(i).Attributes.OutputGrip
            Dim rec As RectangleF = New RectangleF(grip.X - 4, grip.Y - 4, 8, 8)
            graphics.FillEllipse(Brushes.DimGray, rec)
          Next

          'Draw capsule.
          Dim path As GraphicsPath = GUI.Canvas.GH_CapsuleRenderEngine.CreateRoundedRectangle(GH_Convert.ToRectangle(Bounds), 3)
          Dim outline As Pen = New Pen(Color.DimGray, 1.0F)
          outline.DashStyle = DashStyle.Dash
          graphics.FillPath(Brushes.White, path)
          graphics.DrawPath(outline, path)
          path.Dispose()
          outline.Dispose()

      End Select
    End Sub

  End Class

End Namespace
