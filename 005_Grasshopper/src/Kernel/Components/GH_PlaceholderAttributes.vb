' Four attribute sets draw the small markers that stand in for placeholder parameters and
' components. The input and output variants centre a 16-unit grip square on the owner's grip
' point, inflate it by 2 for the outer bounds, claim both grips and refuse every pick test; they
' differ only in grip colour. The floating and component variants build a 20-unit box from the
' pivot and shrink it by 2 for the inner grip. They also ignore writes to Bounds, move only
' through Pivot, and answer point picks and tooltips through the inherited Octagon. Every Render
' draws only on the Objects channel: first the placeholder line around m_bounds, then the grip
' inside m_innerBounds.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports sD = System.Drawing
Imports sDD = System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Components

  Friend NotInheritable Class GH_PlaceholderInputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Both pick tests return False, so neither a point nor a box ever reports a hit on this
    ''' marker.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return False
    End Function
    Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function
    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()

      ' A grip at (100, 50) gives an inner square of (92, 42, 16, 16).
      m_innerBounds = Grasshopper.GUI.GH_Convert.ToRectangle(New RectangleF(Owner.Grip.Point.X - 8, Owner.Grip.Point.Y - 8, 16, 16))

      m_bounds = m_innerBounds
      ' Inflating by 2 on every side widens the outer bounds to (90, 40, 20, 20), while
      ' m_innerBounds stays 16 units wide because the assignment copied the structure.
      m_bounds.Inflate(2, 2)

    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If channel <> GH_CanvasChannel.Objects Then Exit Sub

      GH_GdiCommon.DrawPlaceholderLine(graphics, m_bounds)
      ' Alpha 180 keeps the red input grip partly see-through over the line.
      GH_GdiCommon.DrawGripItem(graphics, m_innerBounds, Color.FromArgb(180, 255, 0, 0))

    End Sub

  End Class

  ''' <summary>
  ''' Same layout and picking as the input marker; only the grip colour differs.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderOutputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return False
    End Function
    Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function
    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()

      m_innerBounds = Grasshopper.GUI.GH_Convert.ToRectangle(New RectangleF(Owner.Grip.Point.X - 8, Owner.Grip.Point.Y - 8, 16, 16))

      m_bounds = m_innerBounds
      m_bounds.Inflate(2, 2)

    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If channel <> GH_CanvasChannel.Objects Then Exit Sub

      GH_GdiCommon.DrawPlaceholderLine(graphics, m_bounds)
      ' Orange at alpha 180 tells output markers apart from red input ones.
      GH_GdiCommon.DrawGripItem(graphics, m_innerBounds, Color.FromArgb(180, 255, 150, 0))

    End Sub

  End Class

  Friend NotInheritable Class GH_PlaceholderFloatingAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

#Region " Properties "

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Writes are discarded, so callers cannot resize or move the marker through Bounds; its size
    ''' comes from Layout and its place from Pivot.
    ''' </summary>
    Public Overrides Property Bounds() As RectangleF
      Get
        Return m_bounds
      End Get
      Set(ByVal value As RectangleF)

      End Set
    End Property
    Public Overrides Property Pivot() As PointF
      Get
        Return m_pivot
      End Get
      Set(ByVal value As PointF)
        ' PointF.IsEmpty is true only at (0, 0), so a pivot at the origin is refused and the old
        ' one is kept.
        If value.IsEmpty Then Exit Property
        m_pivot = value
        ' Recentres the existing box on the new pivot without changing its size: a 20 by 20 box at
        ' pivot (50, 80) moves to X 40, Y 70. m_innerBounds is not moved here and follows only
        ' when Layout runs again.
        m_bounds.X = (value.X - m_bounds.Width / 2)
        m_bounds.Y = (value.Y - m_bounds.Height / 2)
      End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

#End Region

#Region " Layout "

    Protected Overrides Sub Layout()
      ' The inner grip area is the 20-unit box shrunk by 2 on each side, leaving 16 by 16.
      m_bounds = CreateBounds(m_pivot, 20, 20)
      m_innerBounds = RectangleF.Inflate(m_bounds, -2, -2)
    End Sub

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
    End Sub

#End Region

#Region " Interaction "

    ''' <summary>
    ''' Box selection never hits; only a point inside the Octagon path counts.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function
    Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return (Octagon.IsVisible(point))
    End Function
    ''' <summary>
    ''' Tooltips appear over exactly the area that a click would pick.
    ''' </summary>
    Public Overrides Function IsTooltipRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return (IsPickRegion(point))
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If channel <> GH_CanvasChannel.Objects Then Exit Sub

      GH_GdiCommon.DrawPlaceholderLine(graphics, m_bounds)
      ' The three-argument colour is opaque grey, unlike the translucent input and output grips.
      GH_GdiCommon.DrawGripItem(graphics, m_innerBounds, Color.FromArgb(180, 180, 180))
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Component-level twin of the floating marker: it has the same bounds, pivot, picking and
  ''' drawing, but is built on component attributes and owned by a GH_PlaceholderComponent.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderComponentAttributes
    Inherits GH_ComponentAttributes

#Region " Constructors "

    Public Sub New(ByVal owner As GH_PlaceholderComponent)
      MyBase.New(owner)
    End Sub

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Property Bounds() As RectangleF
      Get
        Return m_bounds
      End Get
      Set(ByVal value As RectangleF)

      End Set
    End Property
    ''' <summary>
    ''' Same pivot rule as the floating marker: the origin is ignored, and the box is recentred at
    ''' its current size.
    ''' </summary>
    Public Overrides Property Pivot() As PointF
      Get
        Return m_pivot
      End Get
      Set(ByVal value As PointF)
        If value.IsEmpty Then Exit Property
        m_pivot = value
        m_bounds.X = (value.X - m_bounds.Width / 2)
        m_bounds.Y = (value.Y - m_bounds.Height / 2)
      End Set
    End Property

#End Region

#Region " Layout "

    Protected Overrides Sub Layout()
      m_bounds = CreateBounds(m_pivot, 20, 20)
      m_innerBounds = RectangleF.Inflate(m_bounds, -2, -2)
    End Sub

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
    End Sub

#End Region

#Region " Interaction "

    Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function
    Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return (Octagon.IsVisible(point))
    End Function
    Public Overrides Function IsTooltipRegion(ByVal point As System.Drawing.PointF) As Boolean
      Return (IsPickRegion(point))
    End Function

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If channel <> GH_CanvasChannel.Objects Then Exit Sub

      GH_GdiCommon.DrawPlaceholderLine(graphics, m_bounds)
      GH_GdiCommon.DrawGripItem(graphics, m_innerBounds, Color.FromArgb(180, 180, 180))

    End Sub

#End Region

  End Class

End Namespace
