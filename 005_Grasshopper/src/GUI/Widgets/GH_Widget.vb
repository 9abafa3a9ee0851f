' Defines the base class for canvas widgets. It keeps the owning canvas and supplies Ignore
' defaults for every key and mouse event. It also provides a context menu item that hides the
' widget, plus tooltip handling built on the derived Name, Description, TooltipText and
' Icon_24x24. IsTooltipRegion converts a canvas point to control pixels and asks the derived
' Contains, so Contains receives both coordinate forms. GH_CanvasWidget_FixedObject pins a widget
' to a fraction of the viewport: ControlLocation clamps that position inside the view, and Render
' passes the anchor and frame in both coordinate systems to Render_Internal.
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.Widgets
  Public MustInherit Class GH_Widget
    Implements IGH_Widget

    ''' <summary>
    ''' Set through Owner; the hide menu item and IsTooltipRegion use it without a null check.
    ''' </summary>
    Protected m_owner As GUI.Canvas.GH_Canvas

    Public Property Owner As GUI.Canvas.GH_Canvas Implements IGH_Widget.Owner
      Get
        Return Me.m_owner
      End Get
      Set(value As GUI.Canvas.GH_Canvas)
        Me.m_owner = value
      End Set
    End Property
    Public MustOverride Property Visible As Boolean Implements IGH_Widget.Visible
    Public MustOverride Sub Render(Canvas As GUI.Canvas.GH_Canvas) Implements IGH_Widget.Render
    Public MustOverride Function Contains(pt_control As Point, pt_canvas As PointF) As Boolean Implements IGH_Widget.Contains
    Public MustOverride ReadOnly Property Name As String Implements IGH_Widget.Name
    Public MustOverride ReadOnly Property Description As String Implements IGH_Widget.Description
    Public MustOverride ReadOnly Property Icon_24x24 As Bitmap Implements IGH_Widget.Icon_24x24
    Public Overridable ReadOnly Property TooltipText As String Implements IGH_Widget.TooltipText
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Derived widgets can override this to add items; the default adds only the hide item.
    ''' </summary>
    Public Overridable Sub AppendToMenu(menu As ToolStripDropDownMenu) Implements IGH_Widget.AppendToMenu
      Menu_AppendHideItem(menu)
    End Sub
    Protected Sub Menu_AppendHideItem(menu As ToolStripDropDownMenu)
      Kernel.GH_DocumentObject.Menu_AppendItem(menu, "Hide " & Name, AddressOf Menu_HideClicked)
    End Sub
    ''' <summary>
    ''' Visible is abstract, so the derived class decides what hiding affects. The owner is
    ''' invalidated so the canvas repaints without the widget.
    ''' </summary>
    Private Sub Menu_HideClicked(sender As Object, e As EventArgs)
      Visible = False
      Owner.Invalidate()
    End Sub

    Public Overridable Function RespondToKeyDown(sender As GUI.Canvas.GH_Canvas, e As KeyEventArgs) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToKeyDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToKeyUp(sender As GUI.Canvas.GH_Canvas, e As KeyEventArgs) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToKeyUp
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseDoubleClick(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToMouseDoubleClick
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseDown(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToMouseDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseMove(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToMouseMove
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseUp(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse Implements IGH_Widget.RespondToMouseUp
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overridable Function IsTooltipRegion(canvas_coordinate As PointF) As Boolean Implements IGH_Widget.IsTooltipRegion
      ' Tooltip queries arrive in canvas coordinates while widgets hit-test in control pixels, so
      ' the point is projected and rounded before calling Contains.
      Dim control_pt As PointF = Owner.Viewport.ProjectPoint(canvas_coordinate)
      Return Contains(Kernel.GH_Convert.ToPoint(control_pt), canvas_coordinate)
    End Function
    ''' <summary>
    ''' Name becomes the tooltip title, Description the main text and TooltipText the extra
    ''' description line.
    ''' </summary>
    Public Overridable Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs) Implements IGH_Widget.SetupTooltip
      e.Title = Name
      e.Text = Description
      e.Description = TooltipText
      e.Icon = Icon_24x24
    End Sub
    Public Overridable ReadOnly Property TooltipEnabled As Boolean Implements IGH_Widget.TooltipEnabled
      Get
        Return True
      End Get
    End Property
  End Class

  Public MustInherit Class GH_CanvasWidget_FixedObject
    Inherits GH_Widget

    ''' <summary>
    ''' The fraction of viewport width and height where the widget centre should sit, for example
    ''' 0.5, 0.5 for the middle.
    ''' </summary>
    Public MustOverride Property Ratio As SizeF
    Public MustOverride ReadOnly Property Size As Size
    Public MustOverride ReadOnly Property Padding As Integer

    Protected MustOverride Sub Render_Internal(canvas As GUI.Canvas.GH_Canvas, controlAnchor As Point, canvasAnchor As PointF, controlFrame As Rectangle, canvasFrame As RectangleF)

    ''' <summary>
    ''' Returns the widget centre in control pixels. Convert.ToInt32 rounds the scaled ratio to the
    ''' nearest integer, with halves going to the even value.
    ''' </summary>
    Public Overridable Function ControlLocation(vp As GUI.Canvas.GH_Viewport) As Point
      Dim controlAnchor As Point = New Point(Convert.ToInt32(Ratio.Width * vp.Width), Convert.ToInt32(Ratio.Height * vp.Height))
      Dim x_pad As Integer = Padding + Size.Width \ 2
      Dim y_pad As Integer = Padding + Size.Height \ 2

      ' Clamping keeps the whole widget plus padding inside the view. Width 400, ratio 1, size 50
      ' and padding 10 give an anchor of 400 and an x_pad of 35, so X ends at 365. Min runs after
      ' Max, so in a view narrower than twice the pad the far limit wins: width 60 gives 25.
      controlAnchor.X = Math.Max(controlAnchor.X, x_pad)
      controlAnchor.X = Math.Min(controlAnchor.X, vp.Width - x_pad)
      controlAnchor.Y = Math.Max(controlAnchor.Y, y_pad)
      controlAnchor.Y = Math.Min(controlAnchor.Y, vp.Height - y_pad)

      Return controlAnchor
    End Function
    Public Overridable Function CanvasLocation(vp As GUI.Canvas.GH_Viewport) As PointF
      Dim ll As Point = ControlLocation(vp)
      Return vp.UnprojectPoint(ll)
    End Function

    ''' <summary>
    ''' The control frame is a Size rectangle centred on the clamped anchor. Both the frame and the
    ''' anchor are unprojected so Render_Internal can draw in either coordinate system.
    ''' </summary>
    Public Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas)
      Dim ll As Point = ControlLocation(canvas.Viewport)
      Dim ul As PointF = canvas.Viewport.UnprojectPoint(ll)

      Dim rec_c As Rectangle = New Rectangle(ll.X - Size.Width \ 2, ll.Y - Size.Height \ 2, Size.Width, Size.Height)
      Dim rec_r As RectangleF = canvas.Viewport.UnprojectRectangle(rec_c)

      Render_Internal(canvas, ll, ul, rec_c, rec_r)
    End Sub

  End Class
End Namespace
