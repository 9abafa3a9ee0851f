' GH_GraphContainer hosts one IGH_Graph on the canvas and converts between three coordinate
' spaces: the graph's unit box, the numeric domain X0..X1 by Y0..Y1, and the on-screen Region
' rectangle. It draws the background, grid, sample lines, curve, grips and domain tags, and gives
' the graph pre/post hooks around each stage. Left-button drags move grips: MouseDown captures a
' grip index, MouseMove moves the grip, and MouseUp releases it and raises a final change. The
' cached curve path is shared state. It is dropped by ClearCaches whenever the graph, the Region
' or the graph's own content changes. GH_GraphGrip holds a unit-box point together with an index
' and an axis constraint.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Gradient
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Graphs
  ''' <summary>
  ''' Region must be assigned before hit testing or rendering is useful, because the default empty
  ''' rectangle contains no point and gives a zero-size drawing area.
  ''' </summary>
  Public Class GH_GraphContainer
    Implements GH_IO.GH_ISerializable, IGH_ResponsiveObject
#Region "Constructors and Initializers"
    ''' <summary>
    ''' Assigns through the Graph property rather than the field, so the change handler is attached.
    ''' The domain stays at the field defaults 0..1 unless the second constructor overrides it.
    ''' </summary>
    Public Sub New(ByVal n_graph As IGH_Graph)
      Graph = n_graph
      DisplayScale = 1.0F
    End Sub

    ''' <summary>
    ''' Chains to the first constructor so the graph hookup and DisplayScale are done before the
    ''' domain fields are written.
    ''' </summary>
    Public Sub New(ByVal n_graph As IGH_Graph, ByVal n_x0 As Double, ByVal n_x1 As Double, ByVal n_y0 As Double, ByVal n_y1 As Double)
      Me.New(n_graph)
      m_x0 = n_x0 : m_x1 = n_x1
      m_y0 = n_y0 : m_y1 = n_y1
    End Sub

    ''' <summary>
    ''' Create a copy of this container with a duplicate of its graph.
    ''' </summary>
    Public Function Duplicate() As GH_GraphContainer
      ' A null graph stays null, so the copy is a container without a graph.
      Dim dup_graph As IGH_Graph = Nothing
      If (m_graph IsNot Nothing) Then
        dup_graph = m_graph.Duplicate
      End If
      ' Constructing the copy attaches its own handler to the duplicated graph. The cached path
      ' and any grip drag state are not carried over, so the copy rebuilds its path on first
      ' render.
      Return New GH_GraphContainer(dup_graph) With {
        .DisplayScale = DisplayScale,
        .m_x0 = m_x0,
        .m_x1 = m_x1,
        .m_y0 = m_y0,
        .m_y1 = m_y1,
        .m_lockgrips = m_lockgrips,
        .m_region = m_region
      }
    End Function

#End Region

#Region "Preparation for Use"
    Public Sub PrepareForUse()
      If (Me.m_graph IsNot Nothing) Then
        Me.m_graph.PrepareForUse()
      End If
    End Sub
#End Region

#Region "IO"
    ''' <summary>
    ''' bIntermediate is True for each step of a grip drag and False for the final change raised on
    ''' mouse up.
    ''' </summary>
    Public Event GraphChanged(ByVal sender As GH_GraphContainer, ByVal bIntermediate As Boolean)

    ''' <summary>
    ''' Caches are cleared before the event is raised, so listeners that redraw in response rebuild
    ''' the curve from current data.
    ''' </summary>
    Public Sub OnGraphChanged(ByVal bIntermediate As Boolean)
      ClearCaches()
      RaiseEvent GraphChanged(Me, bIntermediate)
    End Sub

    ''' <summary>
    ''' Attached to the hosted graph in the Graph setter; relays the graph's own changes as
    ''' container changes.
    ''' </summary>
    Private Sub LocalGraphChanged(ByVal sender As IGH_Graph, ByVal bIntermediate As Boolean)
      OnGraphChanged(bIntermediate)
    End Sub
#End Region

#Region "Properties"
    Private m_graph As IGH_Graph
    Private m_x0 As Double = 0.0R
    Private m_x1 As Double = 1.0R
    Private m_y0 As Double = 0.0R
    Private m_y1 As Double = 1.0R
    Private m_lockgrips As Boolean = False
    ''' <summary>
    ''' Canvas-space rectangle the graph is drawn into; the unit box maps onto it with y pointing
    ''' up.
    ''' </summary>
    Private m_region As New RectangleF(0.0F, 0.0F, 0.0F, 0.0F)

    Public Property Graph() As IGH_Graph
      Get
        Return m_graph
      End Get
      Set(ByVal value As IGH_Graph)
        ' Detaches from the outgoing graph first so it can no longer raise changes through this
        ' container.
        If (m_graph IsNot Nothing) Then
          RemoveHandler m_graph.GraphChanged, AddressOf LocalGraphChanged
        End If
        m_graph = value
        ' Caches are cleared only when a non-null graph arrives; with no graph, rendering and path
        ' building return before using the cache.
        If (value IsNot Nothing) Then
          AddHandler m_graph.GraphChanged, AddressOf LocalGraphChanged
          ClearCaches()
        End If
      End Set
    End Property
    ''' <summary>
    ''' The domain setters do not clear the path cache. The curve is built from Region and unit-box
    ''' points only, so the domain affects tags, ValueAt and sample lines but not the curve's shape.
    ''' </summary>
    Public Property X0() As Double
      Get
        Return m_x0
      End Get
      Set(ByVal value As Double)
        m_x0 = value
      End Set
    End Property
    Public Property X1() As Double
      Get
        Return m_x1
      End Get
      Set(ByVal value As Double)
        m_x1 = value
      End Set
    End Property
    Public Property Y0() As Double
      Get
        Return m_y0
      End Get
      Set(ByVal value As Double)
        m_y0 = value
      End Set
    End Property
    Public Property Y1() As Double
      Get
        Return m_y1
      End Get
      Set(ByVal value As Double)
        m_y1 = value
      End Set
    End Property

    ''' <summary>
    ''' When True, mouse down never starts a drag and grips and their guides are not drawn.
    ''' </summary>
    Public Property LockGrips() As Boolean
      Get
        Return m_lockgrips
      End Get
      Set(ByVal value As Boolean)
        m_lockgrips = value
      End Set
    End Property
    Public Property Region() As RectangleF
      Get
        Return m_region
      End Get
      Set(ByVal value As RectangleF)
        ' Unchanged assignments return early so repeated layout calls do not discard the cached
        ' path.
        If (value = m_region) Then Return
        m_region = value
        ClearCaches()
      End Set
    End Property
#End Region

#Region "Interaction"
    ''' <summary>
    ''' Only the left-button down/move/up sequence is handled; double clicks and keys are passed on.
    ''' </summary>
    Public Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseDoubleClick
      Return GH_ObjectResponse.Ignore
    End Function
    Public Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyUp
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overridable Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseDown
      If (e.Button = System.Windows.Forms.MouseButtons.Left) AndAlso (Not LockGrips) Then
        ' The hit radius scales with zoom-independent DisplayScale: at DisplayScale 1.5 a grip is
        ' picked within 15 canvas units.
        Dim i_index As Integer = NearestGrip(e.CanvasLocation, 10.0R * DisplayScale)
        If (i_index < 0) Then
          Return GH_ObjectResponse.Ignore
        Else
          m_grip_drag_active = True
          m_grip_drag_index = i_index
          ' Capture makes the canvas send the following moves and the mouse up to this object
          ' until Release is returned.
          Return GH_ObjectResponse.Capture
        End If
      End If
      Return GH_ObjectResponse.Ignore
    End Function
    ''' <summary>
    ''' Converts the mouse to unit space and pins the locked axis for constrained grips. It then
    ''' writes the new position, lets the grip's listeners react, and raises a graph change only if
    ''' the grip really moved. For example, with Region (100,50,200,100), a mouse at (150,75) maps
    ''' to unit (0.25, 0.75).
    ''' </summary>
    Public Overridable Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseMove
      If (e.Button = System.Windows.Forms.MouseButtons.Left) AndAlso (Not LockGrips) Then
        If ((m_graph IsNot Nothing) AndAlso (m_grip_drag_active)) Then
          Dim gg As GH_GraphGrip = m_graph.Grips(m_grip_drag_index)
          Dim px As Double = gg.X
          Dim py As Double = gg.Y
          Dim pt As PointF = ToUnitBox(e.CanvasLocation)
          Dim nx As Double = pt.X
          Dim ny As Double = pt.Y
          ' A vertical constraint keeps X fixed, so the grip slides only up and down; a horizontal
          ' constraint keeps Y fixed.
          If (gg.Constraint = GH_GripConstraint.vertical) Then
            nx = px
          End If
          If (gg.Constraint = GH_GripConstraint.horizontal) Then
            ny = py
          End If
          ' Skips the notifications when the pointer moved but the constrained position did not.
          If (nx = px) AndAlso (ny = py) Then Return GH_ObjectResponse.Ignore
          gg.X = nx
          gg.Y = ny
          ' Listeners on the grip run here and may alter X and Y, so the position is compared
          ' again before the graph change is raised.
          gg.OnGripChanged(True)
          If (gg.X = px) AndAlso (gg.Y = py) Then Return GH_ObjectResponse.Ignore
          OnGraphChanged(True)
        End If
      End If
      Return GH_ObjectResponse.Ignore
    End Function
    ''' <summary>
    ''' Ends the drag and always raises a non-intermediate change, even if the grip did not move, so
    ''' listeners get one final notification per drag.
    ''' </summary>
    Public Overridable Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseUp
      If (e.Button = System.Windows.Forms.MouseButtons.Left) AndAlso (m_grip_drag_active) Then
        m_grip_drag_active = False
        m_grip_drag_index = -1
        OnGraphChanged(False)
        Return GH_ObjectResponse.Release
      Else
        Return GH_ObjectResponse.Ignore
      End If
    End Function

    ''' <summary>
    ''' Returns the index of the grip closest to pt within max_search canvas units, or -1. Points
    ''' outside the Region grown by 2*DisplayScale on every side are rejected before any grip is
    ''' examined. Squared distances are compared so no square root is needed. Because the test is
    ''' strictly less-than, the lower index wins on a tie.
    ''' </summary>
    Protected Function NearestGrip(ByVal pt As PointF, ByVal max_search As Double) As Integer
      If (m_graph Is Nothing) Then Return -1
      Dim rec As RectangleF = m_region
      rec.Inflate(DisplayScale * 2, DisplayScale * 2)
      If Not (rec.Contains(pt)) Then Return -1
      ' Squares the radius once so it matches the squared distances: a radius of 10 becomes 100.
      max_search *= max_search
      Dim iIndex As Integer = -1
      Dim curDstSq As Double = Double.MaxValue
      For i As Integer = 0 To m_graph.Grips.Count - 1
        Dim gg As GH_GraphGrip = m_graph.Grips(i)
        Dim gp As PointF = ToRegionBox(gg.Point)
        Dim dst As Double = ((gp.X - pt.X) * (gp.X - pt.X)) + ((gp.Y - pt.Y) * (gp.Y - pt.Y))
        If (dst < curDstSq) AndAlso (dst <= max_search) Then
          iIndex = i
          curDstSq = dst
        End If
      Next
      Return iIndex
    End Function

    ''' <summary>
    ''' Drag state that lives between MouseDown and MouseUp; the index is -1 while no drag is
    ''' active.
    ''' </summary>
    Private m_grip_drag_active As Boolean = False
    Private m_grip_drag_index As Integer = -1
#End Region

#Region "Rendering"
    ''' <summary>
    ''' Curve path in canvas coordinates, built lazily by Internal_Render_Graph and set to Nothing
    ''' by ClearCaches.
    ''' </summary>
    Protected m_graphpath As System.Drawing.Drawing2D.GraphicsPath = Nothing
    ''' <summary>
    ''' The fill is more opaque (alpha 150 versus 100) when a graph is present.
    ''' </summary>
    Public Shared Sub Render_GraphBackground(ByVal G As Graphics, ByVal region As RectangleF, ByVal bActive As Boolean)
      Dim iAlphaB As Integer = 100
      If (bActive) Then iAlphaB = 150
      Dim brush As SolidBrush = New SolidBrush(Color.FromArgb(iAlphaB, Color.White))
      G.FillRectangle(brush, region)
      brush.Dispose()
      G.DrawRectangle(Pens.Black, Convert.ToInt32(region.X), Convert.ToInt32(region.Y), Convert.ToInt32(region.Width), Convert.ToInt32(region.Height))
    End Sub
    ''' <summary>
    ''' Draws nine light lines in each direction at fractions 0.1 to 0.9 of the rounded rectangle.
    ''' The 0.99 bound ends the loop even when the accumulated single-precision fraction lands just
    ''' under 1.0, so no line is drawn on top of the heavy border.
    ''' </summary>
    Public Shared Sub Render_GraphGrid(ByVal G As Graphics, ByVal region As RectangleF)
      Dim _light As Pen = New Pen(Color.FromArgb(25, Color.Black))
      Dim _heavy As Pen = New Pen(Color.FromArgb(150, Color.Black))
      Dim graphrec As Rectangle = New Rectangle(Convert.ToInt32(region.X), Convert.ToInt32(region.Y), Convert.ToInt32(region.Width), Convert.ToInt32(region.Height))
      Dim f As Single = 0.1F
      Dim x As Single
      Do
        x = graphrec.X + (f * graphrec.Width)
        G.DrawLine(_light, x, graphrec.Top, x, graphrec.Bottom)
        f = f + 0.1F
      Loop While f <= 0.99F
      Dim y As Single
      f = 0.1F
      Do
        y = graphrec.Y + (f * graphrec.Height)
        G.DrawLine(_light, graphrec.Left, y, graphrec.Right, y)
        f = f + 0.1F
      Loop While f <= 0.99F
      G.DrawRectangle(_heavy, graphrec)
      _heavy.Dispose()
      _light.Dispose()
    End Sub
    Public Shared Function Render_GuidePen() As Pen
      Return New Pen(Color.DarkRed)
    End Function
    ''' <summary>
    ''' The line width follows DisplayScale; round joins avoid spikes at sharp corners of the
    ''' polyline.
    ''' </summary>
    Public Function Render_GraphPen() As Pen
      Dim pen As New Pen(Color.Black, 2.0F * DisplayScale) With {
        .LineJoin = LineJoin.Round
      }
      Return pen
    End Function
    ''' <summary>
    ''' t is a fraction of the rectangle's width; values on or beyond 0 and 1 draw nothing, because
    ''' those lines would lie on the border or outside it.
    ''' </summary>
    Public Shared Sub Render_VerticalConstraint(ByVal g As Graphics, ByVal rec As RectangleF, ByVal t As Double)
      If (t <= 0.0R) OrElse (t >= 1.0R) Then Return
      Dim x As Integer = Convert.ToInt32(rec.X + (t * rec.Width))
      Dim guide_pen As Pen = Render_GuidePen()
      g.DrawLine(guide_pen, x, rec.Bottom, x, rec.Top)
      guide_pen.Dispose()
    End Sub
    Public Shared Sub Render_HorizontalConstraint(ByVal g As Graphics, ByVal rec As RectangleF, ByVal t As Double)
      If (t <= 0.0R) OrElse (t >= 1.0R) Then Return
      ' Measured up from Bottom because screen y grows downward: with t = 0.25 and a height of
      ' 100, the line sits 25 units above the bottom edge.
      Dim y As Integer = Convert.ToInt32(rec.Bottom - (t * rec.Height))
      Dim guide_pen As Pen = Render_GuidePen()
      g.DrawLine(guide_pen, rec.Left, y, rec.Right, y)
      guide_pen.Dispose()
    End Sub

    ''' <summary>
    ''' Maps unit to domain: with X0 = 2 and X1 = 6, 0.25 gives 3. FromX reverses this, turning 3
    ''' into 0.25. When the two bounds are equal, FromX and FromY divide by zero and yield infinity
    ''' or NaN.
    ''' </summary>
    Public Function ToX(ByVal t_unit As Double) As Double
      Return m_x0 + (t_unit * (m_x1 - m_x0))
    End Function
    Public Function ToY(ByVal t_unit As Double) As Double
      Return m_y0 + (t_unit * (m_y1 - m_y0))
    End Function
    Public Function FromX(ByVal t As Double) As Double
      Return (t - m_x0) / (m_x1 - m_x0)
    End Function
    Public Function FromY(ByVal t As Double) As Double
      Return (t - m_y0) / (m_y1 - m_y0)
    End Function

    ''' <summary>
    ''' Inverts y because canvas y grows downward while unit y grows upward: with Region
    ''' (100,50,200,100), the point (150,75) gives (0.25, 0.75). A zero-width or zero-height Region
    ''' yields infinity or NaN.
    ''' </summary>
    Public Function ToUnitBox(ByVal pt As PointF) As PointF
      Dim X As Single = (pt.X - m_region.X) / m_region.Width
      Dim Y As Single = (pt.Y - m_region.Y) / m_region.Height
      Return New PointF(X, 1.0! - Y)
    End Function
    Public Function ToRegionBox(ByVal pt As PointF) As PointF
      Return New PointF(ToRegionBox_x(pt.X), ToRegionBox_y(pt.Y))
    End Function
    Public Function ToRegionBox_x(ByVal x As Double) As Single
      Return m_region.X + Convert.ToSingle(x) * m_region.Width
    End Function
    Public Function ToRegionBox_y(ByVal y As Double) As Single
      ' Unit y = 0 lands on the Region's bottom edge and unit y = 1 on its top edge.
      Return m_region.Bottom - Convert.ToSingle(y) * m_region.Height
    End Function

    ''' <summary>
    ''' Domain x goes to the unit box, is evaluated by the graph, and returns to domain y. With X
    ''' 0..10 and Y 0..5, t = 5 queries the graph at 0.5, and a graph value v gives 5v. This throws
    ''' when no graph is hosted.
    ''' </summary>
    Public Function ValueAt(ByVal t As Double) As Double
      Return ToY(m_graph.ValueAt(FromX(t)))
    End Function
    ''' <summary>
    ''' Any exception, including the one from a missing graph, is reported as NaN instead.
    ''' </summary>
    Public Function TryValueAt(ByVal t As Double) As Double
      Try
        Return ValueAt(t)
      Catch ex As Exception
        Return Double.NaN
      End Try
    End Function

    Protected Function SolveGraphPath() As GraphicsPath
      If (m_graph Is Nothing) Then Return Nothing
      ' The returned points are treated as unit-box coordinates and moved into canvas space in
      ' place before becoming a polyline.
      Dim pts() As PointF = m_graph.GDI_GraphPath(m_region)
      If (pts Is Nothing) Then Return Nothing
      RemapPointsToGraphRegion(pts)
      Dim path As New System.Drawing.Drawing2D.GraphicsPath
      path.AddLines(pts)
      Return path
    End Function
    ''' <summary>
    ''' Overwrites the caller's array element by element; a null array is ignored.
    ''' </summary>
    Public Sub RemapPointsToGraphRegion(ByVal pts() As PointF)
      If (pts Is Nothing) Then Return
      For i As Integer = 0 To pts.Length - 1
        pts(i) = ToRegionBox(pts(i))
      Next
    End Sub

    ''' <summary>
    ''' Drops both this container's path and the graph's own caches, so the next render rebuilds
    ''' from current data.
    ''' </summary>
    Public Sub ClearCaches()
      m_graphpath = Nothing
      If (m_graph IsNot Nothing) Then
        m_graph.ClearCaches()
      End If
    End Sub

    ''' <summary>
    ''' Drawing order: background, grid, invalid-state icon, sample lines, curve, grips, and
    ''' optionally domain tags. Each stage after the background is framed by the graph's pre/post
    ''' hooks, and a pre hook returning skip suppresses only the default drawing. Without a graph,
    ''' only the dimmer background is drawn.
    ''' </summary>
    Public Sub Render(ByVal G As Graphics, ByVal bIncludeDomainTags As Boolean, ByVal samples As List(Of Double))
      If (m_graph Is Nothing) Then
        Render_GraphBackground(G, m_region, False)
        Return
      Else
        Render_GraphBackground(G, m_region, True)
        If (m_graph.Draw_PreRenderGrid(G, Me) <> GH_GraphDrawInstruction.skip) Then
          Render_GraphGrid(G, m_region)
        End If
        m_graph.Draw_PostRenderGrid(G, Me)
        If (Not m_graph.IsValid) Then
          Internal_Render_InvalidIcon(G)
        End If
      End If

      If (samples IsNot Nothing) Then
        ' Sample lines are drawn only for 1 to 20 samples; the colour passed to FadeColour depends
        ' on the count.
        If (samples.Count <= 20) AndAlso (samples.Count > 0) Then
          Dim sample_colour As Color = GH_GraphicsUtil.FadeColour(20.0R, 1.0R, samples.Count, Color.DarkRed)
          Dim sample_pen As Pen = New Pen(sample_colour, 1.0F)
          For Each S As Double In samples

            ' Samples outside X0..X1 are skipped, and when X0 exceeds X1 no sample passes this
            ' test.
            If (S >= m_x0) AndAlso (S <= m_x1) Then
              ' With X 0..10 and a Region 200 wide starting at 100, the sample 2.5 gives frac 0.25
              ' and a line at x = 150.
              Dim frac As Double = (S - m_x0) / (m_x1 - m_x0)
              Dim local_x As Integer = Convert.ToInt32(m_region.Left + frac * m_region.Width)

              G.DrawLine(sample_pen, local_x, m_region.Y, local_x, m_region.Bottom)
            End If
          Next
          sample_pen.Dispose()
        End If
      End If


      If (m_graph.Draw_PreRenderGraph(G, Me) <> GH_GraphDrawInstruction.skip) Then
        Internal_Render_Graph(G)
      End If
      m_graph.Draw_PostRenderGraph(G, Me)
      Internal_Render_Grips(G)
      If Not (bIncludeDomainTags) Then Return
      If (m_graph.Draw_PreRenderTags(G, Me) <> GH_GraphDrawInstruction.skip) Then
        Internal_Render_TagX(G, m_region, m_x0, m_x1)
        Internal_Render_TagY(G, m_region, m_y0, m_y1)
      End If
      m_graph.Draw_PostRenderTags(G, Me)
    End Sub

    Protected Sub Internal_Render_Graph(ByVal G As Graphics)
      If (m_graph Is Nothing) Then Return
      If (m_graphpath Is Nothing) Then m_graphpath = SolveGraphPath()
      If (m_graphpath Is Nothing) Then Return
      G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      ' Clipping keeps curve segments outside the unit box from spilling over the rest of the
      ' canvas.
      G.SetClip(m_region)
      Dim graphpen As Pen = Render_GraphPen()
      G.DrawPath(graphpen, m_graphpath)
      graphpen.Dispose()
      G.ResetClip()
    End Sub

    ''' <summary>
    ''' Guides for constrained grips are drawn first so the grip circles sit on top of them. The box
    ''' is grown by one unit so grips lying exactly on the Region border still pass the Contains
    ''' test. The post hook is called for every grip, even when its pre hook returned skip.
    ''' </summary>
    Protected Sub Internal_Render_Grips(ByVal G As Graphics)
      If (m_lockgrips) Then Return
      If (m_graph Is Nothing) OrElse (m_graph.Grips Is Nothing) Then Return

      For Each gg As GH_GraphGrip In m_graph.Grips
        Select Case gg.Constraint
          Case GH_GripConstraint.horizontal
            Dim ty As Single = ToRegionBox_y(gg.Y)
            If (gg.Constraint = GH_GripConstraint.horizontal) Then
              Internal_Render_HorizontalConstraint(G, ty)
            End If
          Case GH_GripConstraint.vertical
            Dim tx As Single = ToRegionBox_x(gg.X)
            If (gg.Constraint = GH_GripConstraint.vertical) Then
              Internal_Render_VerticalConstraint(G, tx)
            End If
        End Select
      Next

      Dim box As RectangleF = m_region
      box.Inflate(1, 1)
      For i As Integer = 0 To m_graph.Grips.Count - 1
        If (m_graph.Draw_PreRenderGrip(G, Me, i) <> GH_GraphDrawInstruction.skip) Then
          Dim gg As GH_GraphGrip = m_graph.Grips(i)
          Dim GX As Single = ToRegionBox_x(gg.X)
          Dim GY As Single = ToRegionBox_y(gg.Y)
          If (box.Contains(GX, GY)) Then
            Internal_Render_Grip(G, GX, GY)
          End If
        End If
        m_graph.Draw_PostRenderGrip(G, Me, i)
      Next

    End Sub


#Region "GDI Helper Functions"
    ''' <summary>
    ''' The X domain tag goes in the lower-right corner and the Y tag in the upper-left, each
    ''' formatted as "first:second".
    ''' </summary>
    Protected Sub Internal_Render_TagX(ByVal g As Graphics, ByVal graphrec As RectangleF, ByVal r_a As Double, ByVal r_b As Double)
      Dim tag As String = String.Format("{0}:{1}", r_a, r_b)
      Internal_Render_TextTag(g, graphrec, True, tag)
    End Sub
    Protected Sub Internal_Render_TagY(ByVal g As Graphics, ByVal graphrec As RectangleF, ByVal r_a As Double, ByVal r_b As Double)
      Dim tag As String = String.Format("{0}:{1}", r_a, r_b)
      Internal_Render_TextTag(g, graphrec, False, tag)
    End Sub

    ''' <summary>
    ''' Reads the x-scale element of the canvas transform as the zoom level. At exactly 1 the text
    ''' is crisp, below 0.6 no tag is drawn, and anything else is smoothed. The box is the measured
    ''' text size plus 5 units of width and 2 of height.
    ''' </summary>
    Protected Sub Internal_Render_TextTag(ByVal g As Graphics, ByVal graphrec As RectangleF, ByVal lowerright As Boolean, ByVal tag As String)
      If (g.Transform.Elements(0) = 1.0F) Then
        g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      ElseIf (g.Transform.Elements(0) < 0.6F) Then
        Return
      Else
        g.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      End If
      Dim bg As SolidBrush = Nothing
      Dim fg As SolidBrush = Nothing
      Dim pen As Pen = Nothing
      Internal_Render_TagGDIObjects(g.Transform.Elements(0), bg, fg, pen)

      Dim sz As SizeF = g.MeasureString(tag, GH_FontServer.ConsoleSmallAdjusted)

      Dim dr As Rectangle
      If (lowerright) Then
        dr = New Rectangle(Convert.ToInt32(graphrec.Right - sz.Width) - 5, Convert.ToInt32(graphrec.Bottom - sz.Height) - 2, Convert.ToInt32(sz.Width) + 5, Convert.ToInt32(sz.Height) + 2)
      Else
        dr = New Rectangle(Convert.ToInt32(graphrec.Left), Convert.ToInt32(graphrec.Top), Convert.ToInt32(sz.Width) + 5, Convert.ToInt32(sz.Height) + 2)
      End If

      g.FillRectangle(bg, dr)
      g.DrawString(tag, GH_FontServer.ConsoleSmallAdjusted, fg, dr, GH_TextRenderingConstants.CenterCenter)
      g.DrawRectangle(pen, dr)

      bg.Dispose()
      fg.Dispose()
      pen.Dispose()
    End Sub
    ''' <summary>
    ''' Below zoom 1, both colours take an alpha from GH_GraphicsUtil.BlendInteger over the 0.6 to
    ''' 0.9 zoom band. The background alpha is then capped at 150 so the tag never fully hides the
    ''' graph. The caller owns and disposes all three objects.
    ''' </summary>
    Protected Sub Internal_Render_TagGDIObjects(ByVal zoom As Single, ByRef bg_brush As SolidBrush, ByRef fg_brush As SolidBrush, ByRef fg_pen As Pen)
      Dim bg_color As Color = Color.White
      Dim fg_color As Color = Color.Black
      If (zoom < 1.0R) Then
        Dim alpha As Integer = GH_GraphicsUtil.BlendInteger(0.6R, 0.9R, 0, 255, zoom)
        bg_color = Color.FromArgb(alpha, bg_color)
        fg_color = Color.FromArgb(alpha, fg_color)
      End If
      bg_brush = New SolidBrush(Color.FromArgb(Math.Min(Convert.ToByte(150), bg_color.A), bg_color))
      fg_brush = New SolidBrush(fg_color)
      fg_pen = New Pen(fg_color)
    End Sub
    Protected Sub Internal_Render_VerticalConstraint(ByVal g As Graphics, ByVal x As Single)
      ' Guides on or beyond the Region's edges are skipped, matching the rule in the shared
      ' constraint helpers.
      If (x <= m_region.Left) OrElse (x >= m_region.Right) Then Return
      Dim guide As Pen = Render_GuidePen()
      g.DrawLine(guide, x, m_region.Bottom, x, m_region.Top)
      guide.Dispose()
    End Sub
    Protected Sub Internal_Render_HorizontalConstraint(ByVal g As Graphics, ByVal y As Single)
      If (y <= m_region.Top) OrElse (y >= m_region.Bottom) Then Return
      Dim guide As Pen = Render_GuidePen()
      g.DrawLine(guide, m_region.Left, y, m_region.Right, y)
      guide.Dispose()
    End Sub

    Protected Sub Internal_Render_Grip(ByVal g As Graphics, ByVal x As Single, ByVal y As Single)
      ' Grip circles have a radius of 3 units times DisplayScale, drawn white-filled with a black
      ' outline.
      Dim r As Single = 3.0F * DisplayScale
      Dim gr As RectangleF = New RectangleF(x - r, y - r, 2.0F * r, 2.0F * r)
      Dim p As New Pen(Color.Black, 2.0F * DisplayScale)
      g.FillEllipse(Brushes.White, gr)
      g.DrawEllipse(p, gr)
      p.Dispose()
    End Sub

    Protected Sub Internal_Render_InvalidIcon(ByVal g As Graphics)
      Dim img As Bitmap = My.Resources.Res_SignalIcons.Warning_40x40
      ' Centres the warning bitmap in the Region, rounding the top-left corner to whole pixels.
      g.DrawImage(img, Convert.ToInt32(m_region.X + 0.5 * m_region.Width - 0.5 * img.Width), Convert.ToInt32(m_region.Y + 0.5 * m_region.Height - 0.5 * img.Height), img.Width, img.Height)
    End Sub
    Protected Sub Internal_Render_LockedIcon(ByVal g As Graphics)
    End Sub
#End Region

    ''' <summary>
    ''' Scale factor applied to the curve pen, grip size, grip outline, hit radius and the hit-test
    ''' margin; both constructors set it to 1.
    ''' </summary>
    Public Property DisplayScale As Single

#End Region

#Region "IO"
    ''' <summary>
    ''' Writes LockGrips, then a Domain chunk, then a Graph chunk holding the graph's type id and
    ''' name before the graph's own data. With no graph, an error message is logged, no Graph chunk
    ''' is written, and True is still returned.
    ''' </summary>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetBoolean("LockGrips", LockGrips)
      With writer.CreateChunk("Domain")
        .SetDouble("x0", X0)
        .SetDouble("x1", X1)
        .SetDouble("y0", Y0)
        .SetDouble("y1", Y1)
      End With
      If (Me.m_graph Is Nothing) Then
        writer.AddMessage("Graph object is null, this should not have happened", GH_IO.Serialization.GH_Message_Type.error)
        Return True
      End If
      Dim rec_Graph As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Graph")
      rec_Graph.SetGuid("container_id", Me.m_graph.GraphTypeID)
      rec_Graph.SetString("container_name", Me.m_graph.Name)
      Return Me.m_graph.Write(rec_Graph)
    End Function
    ''' <summary>
    ''' The graph is cleared first, so any failure leaves the container with no graph. A missing
    ''' Domain chunk fails the read, but a missing Graph chunk succeeds with no graph. The graph is
    ''' recreated from its stored type id, and the stored name is used only in the error message.
    ''' The new graph is attached only after its own Read succeeds, which also hooks its change
    ''' handler.
    ''' </summary>
    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      LockGrips = reader.GetBoolean("LockGrips")
      Graph = Nothing
      Dim rec_Domain = reader.FindChunk("Domain")
      If (rec_Domain Is Nothing) Then
        reader.AddMessage("Domain chunk is missing. This archive is corrupt.", GH_IO.Serialization.GH_Message_Type.error)
        Return False
      End If
      ' The domain is written to the fields directly; the X0..Y1 setters do nothing more than
      ' this.
      m_x0 = rec_Domain.GetDouble("x0")
      m_x1 = rec_Domain.GetDouble("x1")
      m_y0 = rec_Domain.GetDouble("y0")
      m_y1 = rec_Domain.GetDouble("y1")
      Dim rec_Graph = reader.FindChunk("Graph")
      If (rec_Graph Is Nothing) Then Return True
      Dim iID As Guid = rec_Graph.GetGuid("container_id")
      Dim iName As String = rec_Graph.GetString("container_name")
      Dim iContainer As IGH_Graph = Instances.ComponentServer.EmitGraph(iID)
      If (iContainer Is Nothing) Then
        reader.AddMessage(String.Format("Graph {0} could not be instantiated.", iName), GH_IO.Serialization.GH_Message_Type.error)
        Return False
      Else
        If (iContainer.Read(rec_Graph)) Then
          iContainer.ClearCaches()
          Me.Graph = iContainer
        Else
          Me.Graph = Nothing
          Return False
        End If
      End If
      Return True
    End Function
#End Region

  End Class

  ''' <summary>
  ''' One control point of a graph, stored in unit-box coordinates together with an index and an
  ''' axis constraint; the default constraint is none.
  ''' </summary>
  Public Class GH_GraphGrip
#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal nX As Double, ByVal nY As Double)
      m_x = nX
      m_y = nY
    End Sub
    Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nConstraint As GH_GripConstraint)
      m_x = nX
      m_y = nY
      m_c = nConstraint
    End Sub
    ''' <summary>
    ''' Copies all four fields. Event subscribers belong to the new instance and are not carried
    ''' over.
    ''' </summary>
    Public Sub New(ByVal nOther As GH_GraphGrip)
      m_x = nOther.m_x
      m_y = nOther.m_y
      m_i = nOther.m_i
      m_c = nOther.m_c
    End Sub

#End Region

#Region "Events"
    Public Event GripChanged(ByVal sender As GH_GraphGrip, ByVal bIntermediate As Boolean)

    ''' <summary>
    ''' GH_GraphContainer calls this with True during each drag step before it compares the grip's
    ''' position again.
    ''' </summary>
    Public Sub OnGripChanged(ByVal bIntermediate As Boolean)
      RaiseEvent GripChanged(Me, bIntermediate)
    End Sub

#End Region

#Region "Properties"
    Protected m_x As Double
    Protected m_y As Double
    Protected m_i As Integer
    Protected m_c As GH_GripConstraint = GH_GripConstraint.none
    ''' <summary>
    ''' The index is assigned externally rather than derived from any list position, and it takes
    ''' part in equality.
    ''' </summary>
    Public Sub SetIndex(ByVal nIndex As Integer)
      m_i = nIndex
    End Sub
    Public ReadOnly Property Index() As Integer
      Get
        Return m_i
      End Get
    End Property
    Public Property X() As Double
      Get
        Return m_x
      End Get
      Set(ByVal value As Double)
        m_x = value
      End Set
    End Property
    Public Property Y() As Double
      Get
        Return m_y
      End Get
      Set(ByVal value As Double)
        m_y = value
      End Set
    End Property
    ''' <summary>
    ''' Narrows the double coordinates to Single for GDI+ use, as in NearestGrip's distance test.
    ''' </summary>
    Public ReadOnly Property Point() As Drawing.PointF
      Get
        Return New Drawing.PointF(Convert.ToSingle(m_x), Convert.ToSingle(m_y))
      End Get
    End Property
    ''' <summary>
    ''' Clamps each selected axis into 0..1 independently: an x of -0.2 becomes 0 and a y of 1.3
    ''' becomes 1.
    ''' </summary>
    Public Sub LimitToUnitDomain(ByVal bLimitX As Boolean, ByVal bLimitY As Boolean)
      If (bLimitX) Then
        m_x = Math.Max(m_x, 0.0R)
        m_x = Math.Min(m_x, 1.0R)
      End If
      If (bLimitY) Then
        m_y = Math.Max(m_y, 0.0R)
        m_y = Math.Min(m_y, 1.0R)
      End If
    End Sub

    Public Property Constraint() As GH_GripConstraint
      Get
        Return m_c
      End Get
      Set(ByVal value As GH_GripConstraint)
        m_c = value
      End Set
    End Property
#End Region

#Region "Equality Operators"
    ''' <summary>
    ''' Value equality over position, index and constraint, with exact double comparison. CObj turns
    ''' the null checks into reference tests instead of recursive calls to this operator. Two
    ''' Nothing operands are equal, and Nothing never equals an instance.
    ''' </summary>
    Public Shared Operator =(ByVal A As GH_GraphGrip, ByVal B As GH_GraphGrip) As Boolean
      If (CObj(A) Is Nothing) Then
        If (CObj(B) Is Nothing) Then
          Return True
        Else
          Return False
        End If
      End If
      If (CObj(B) Is Nothing) Then Return False
      If (A.m_x <> B.m_x) Then Return False
      If (A.m_y <> B.m_y) Then Return False
      If (A.m_i <> B.m_i) Then Return False
      If (A.m_c <> B.m_c) Then Return False
      Return True
    End Operator
    Public Shared Operator <>(ByVal A As GH_GraphGrip, ByVal B As GH_GraphGrip) As Boolean
      ' Defined as the exact negation of the equality operator, so the two can never disagree.
      Return Not (A = B)
    End Operator

#End Region

  End Class

End Namespace
