Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Widgets
  ''' <summary>
  ''' Shows, in a corner of the canvas, the icons of the objects most likely to be placed next
  ''' (as the Markov chain of placed objects suggests them). Clicking an icon places that object in
  ''' the middle of the view.
  ''' </summary>
  Public Class GH_MarkovWidget
    Inherits GH_Widget

    ''' <summary>
    ''' These events are raised only by the shared setters below, and only when the stored value
    ''' changes, so a handler sees one event per real change.
    ''' </summary>
    Public Shared Event WidgetVisibleChanged()
    Public Shared Event IconLimitChanged()
    Public Shared Event DockCornerChanged()

    ''' <summary>
    ''' Shared fields are read from the settings once, when the type is first used, and the setters
    ''' write back under the same keys, so every Markov widget shows the same state.
    ''' </summary>
    Private Shared m_showWidget As Boolean = Instances.Settings.GetValue("Widget.Markov.Show", True)
    Private Shared m_iconLimit As Integer = Instances.Settings.GetValue("Widget.Markov.Icons", 5)
    ''' <summary>
    ''' The corner is kept in the settings as its Integer value and cast back to the enum on load,
    ''' which matches the CInt used when it is saved.
    ''' </summary>
    Private Shared m_dock As GH_MarkovWidgetDock = CType(Instances.Settings.GetValue("Widget.Markov.Corner", CInt(GH_MarkovWidgetDock.BottomLeft)), GH_MarkovWidgetDock)

    Public Shared Property SharedVisible As Boolean
      Get
        Return m_showWidget
      End Get
      Set(value As Boolean)
        ' Writing the value already held returns early, so the settings are not touched and no
        ' event is raised.
        If m_showWidget = value Then Return
        m_showWidget = value
        Instances.Settings.SetValue("Widget.Markov.Show", value)
        RaiseEvent WidgetVisibleChanged()
      End Set
    End Property
    ''' <summary>
    ''' The most suggestions shown at once (0 to 10).
    ''' </summary>
    Public Shared Property IconLimit As Integer
      Get
        Return m_iconLimit
      End Get
      Set(value As Integer)
        ' The value is clamped before the comparison: setting 15 stores 10, and does nothing if 10
        ' is already stored. Setting -3 stores 0, which leaves Suggestions empty, so no icons are
        ' drawn.
        value = Math.Max(0, Math.Min(10, value))
        If m_iconLimit = value Then Return
        m_iconLimit = value
        Instances.Settings.SetValue("Widget.Markov.Icons", value)
        RaiseEvent IconLimitChanged()
      End Set
    End Property
    Public Shared Property DockCorner As GH_MarkovWidgetDock
      Get
        Return m_dock
      End Get
      Set(value As GH_MarkovWidgetDock)
        If m_dock = value Then Return
        m_dock = value
        Instances.Settings.SetValue("Widget.Markov.Corner", CInt(value))
        RaiseEvent DockCornerChanged()
      End Set
    End Property

    ''' <summary>
    ''' Visible forwards to the shared flag, so setting it on one instance also changes the saved
    ''' setting and raises WidgetVisibleChanged.
    ''' </summary>
    Public Overrides Property Visible As Boolean
      Get
        Return SharedVisible
      End Get
      Set(value As Boolean)
        SharedVisible = value
      End Set
    End Property
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Markov"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Suggests the next object to place"
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24 As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Widget_Markov_24x24
      End Get
    End Property

    ''' <summary>
    ''' The suggestions laid out by the last Render, in control pixels.
    ''' </summary>
    Private ReadOnly m_icons As New List(Of KeyValuePair(Of Rectangle, IGH_ObjectProxy))

    ''' <summary>
    ''' The proxies of the suggested objects, best first, at most IconLimit.
    ''' </summary>
    Public Function Suggestions() As List(Of IGH_ObjectProxy)
      Dim list As New List(Of IGH_ObjectProxy)
      Dim ids As Guid() = Instances.MarkovChain.SuggestEvents()
      ' A Nothing result from the chain gives an empty list rather than Nothing, so callers only
      ' need to test Count.
      If ids Is Nothing Then Return list
      For Each id As Guid In ids
        ' The limit counts proxies kept, not ids read. An id without a proxy is skipped and the
        ' next id takes its slot. With limit 2 and ids a, b, c where b has no proxy, the result is
        ' a and c.
        If list.Count >= IconLimit Then Exit For
        Dim proxy As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(id)
        If proxy IsNot Nothing Then list.Add(proxy)
      Next
      Return list
    End Function

    Private Sub Layout(ByVal canvas As GH_Canvas)
      ' The old layout is cleared before the early return, so hit testing never uses icons from an
      ' earlier render.
      m_icons.Clear()
      Dim proxies As List(Of IGH_ObjectProxy) = Suggestions()
      If proxies.Count = 0 Then Return
      Dim size As Integer = Global_Proc.UiAdjust(24)
      Dim pad As Integer = Global_Proc.UiAdjust(4)
      Dim right As Boolean = m_dock = GH_MarkovWidgetDock.TopRight OrElse m_dock = GH_MarkovWidgetDock.BottomRight
      Dim bottom As Boolean = m_dock = GH_MarkovWidgetDock.BottomLeft OrElse m_dock = GH_MarkovWidgetDock.BottomRight
      ' A bottom dock puts the single row of icons one pad above the lower edge. A top dock puts
      ' it one pad below the top.
      Dim y As Integer = If(bottom, canvas.Viewport.Height - pad - size, pad)
      For i As Integer = 0 To proxies.Count - 1
        ' At unscaled sizes of 24 and 4, the icons start at x 4, 32, 60 and so on.
        Dim x As Integer = pad + i * (size + pad)
        ' Docked right, the position is mirrored, so the first suggestion sits nearest the right
        ' edge. With a width of 800, icon 0 is at 772 and icon 1 is at 744.
        If right Then x = canvas.Viewport.Width - x - size
        m_icons.Add(New KeyValuePair(Of Rectangle, IGH_ObjectProxy)(New Rectangle(x, y, size, size), proxies(i)))
      Next
    End Sub

    Public Overrides Sub Render(canvas As GH_Canvas)
      ' Layout runs on every render, so the rectangles follow the current viewport size, dock and
      ' suggestions. Contains and mouse clicks use this last layout.
      Layout(canvas)
      If m_icons.Count = 0 Then Return
      Dim old_xf As Drawing2D.Matrix = canvas.Graphics.Transform
      ' With no transform, drawing happens in the same control pixels as m_icons, whatever the pan
      ' or zoom. The old transform is restored afterwards.
      canvas.Graphics.ResetTransform()
      For Each icon As KeyValuePair(Of Rectangle, IGH_ObjectProxy) In m_icons
        Dim frame As Rectangle = icon.Key
        ' The frame grows by 2 px on each side, so a 24 px icon gets a 28 px box. Hit testing
        ' still uses the smaller rectangle.
        frame.Inflate(2, 2)
        canvas.Graphics.FillRectangle(Brushes.White, frame)
        canvas.Graphics.DrawRectangle(Pens.Black, frame)
        If icon.Value.Icon IsNot Nothing Then canvas.Graphics.DrawImage(icon.Value.Icon, icon.Key)
      Next
      canvas.Graphics.Transform = old_xf
    End Sub

    Private Function ProxyAt(ByVal pt As Point) As IGH_ObjectProxy
      For Each icon As KeyValuePair(Of Rectangle, IGH_ObjectProxy) In m_icons
        If icon.Key.Contains(pt) Then Return icon.Value
      Next
      Return Nothing
    End Function
    Public Overrides Function Contains(pt_control As Point, pt_canvas As PointF) As Boolean
      ' Only the icon squares count, so clicks in the gaps reach the canvas. The control point is
      ' used because the icons are laid out in control pixels.
      Return ProxyAt(pt_control) IsNot Nothing
    End Function
    Public Overrides ReadOnly Property TooltipText As String
      Get
        ' Lists every suggestion currently laid out, not only the one under the cursor. It is
        ' empty when there is none.
        Return String.Join(", ", m_icons.Select(Function(icon) icon.Value.Desc.Name))
      End Get
    End Property

    ''' <summary>
    ''' A left click on a suggestion places that object in the middle of the view.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button <> MouseButtons.Left Then Return GH_ObjectResponse.Ignore
      Dim proxy As IGH_ObjectProxy = ProxyAt(e.ControlLocation)
      If proxy Is Nothing Then Return GH_ObjectResponse.Ignore
      Dim view As RectangleF = sender.Viewport.VisibleRegion
      ' VisibleRegion is in canvas units, so its centre is where the object goes. A region at X
      ' 100 with width 400 gives x 300.
      sender.InstantiateNewObject(proxy.CreateInstance(), New PointF(view.X + 0.5F * view.Width, view.Y + 0.5F * view.Height), True)
      sender.Refresh()
      Return GH_ObjectResponse.Handled
    End Function
  End Class
End Namespace
