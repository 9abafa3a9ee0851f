' Draws a dashed frame around the current multi-object selection on the canvas and places small
' align and distribute buttons along its four edges. Clicking a button applies that operation to
' the selected objects. LayoutWidget rebuilds the button list from the selection on every Render,
' and the mouse handlers and Contains hit-test against that list, so clicks and hovers act on the
' layout from the most recent paint. Visibility is a single persisted flag shared by every
' instance. Hovering a button changes the text later returned as the tooltip.
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Alignment
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.GUI.Widgets
  Public Class GH_AlignWidget
    Inherits GH_Widget

    ''' <summary>
    ''' Raised only when SharedVisible actually changes value, so listeners can refresh all
    ''' instances at once.
    ''' </summary>
    Public Shared Event WidgetVisibleChanged()
    ''' <summary>
    ''' Shared by all instances and read once from the stored "Widget.Align.Show" setting,
    ''' defaulting to visible when nothing is stored.
    ''' </summary>
    Private Shared m_showWidget As Boolean = Instances.Settings.GetValue("Widget.Align.Show", True)

    ''' <summary>
    ''' Tooltip text. RespondToMouseMove overwrites it with the text of the last hovered button, and
    ''' it is not reset when the pointer leaves the buttons.
    ''' </summary>
    Private m_desc As String = "Align & Distribute objects"

    Public Shared Property SharedVisible As Boolean
      Get
        Return m_showWidget
      End Get
      Set(value As Boolean)
        ' The early return stops an unchanged assignment from rewriting the setting and raising
        ' the event.
        If m_showWidget = value Then Return

        m_showWidget = value
        Instances.Settings.SetValue("Widget.Align.Show", value)
        RaiseEvent WidgetVisibleChanged()
      End Set
    End Property
    ''' <summary>
    ''' Instance visibility forwards to the shared flag, so hiding one align widget hides them all.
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
        Return "Align"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Mr. Sparkle"
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipText As String
      Get
        Return m_desc
      End Get
    End Property

    Public Overrides ReadOnly Property Icon_24x24 As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Widget_Align_24x24
      End Get
    End Property

    ''' <summary>
    ''' Only a left click on a button rectangle does any work; a left click elsewhere and any other
    ''' mouse button fall through to Ignore.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        For Each b In m_buttons
          ' Button rectangles are in control pixels, so they are compared with the control
          ' location rather than the canvas location.
          If b.m_rec.Contains(e.ControlLocation) Then

            Dim Doc As GH_Document = Owner.Document
            ' Once a button is hit, the click is reported as handled even when there is no
            ' document or no selection, so it never reaches the canvas.
            If Doc Is Nothing Then
              Return GH_ObjectResponse.Handled
            End If

            If Not (Doc.SelectedCount <> 0) Then
              Return GH_ObjectResponse.Handled
            End If

            Dim objects As List(Of IGH_DocumentObject) = Doc.SelectedObjects()

            ' The undo record is taken from the selection before AlignObjects moves anything, so
            ' undo restores the old positions.
            Doc.UndoUtil.RecordPivotEvent("Align", objects)
            Doc.AlignObjects(b.m_align, b.m_distribute)
            Instances.RedrawCanvas()

            Return GH_ObjectResponse.Handled
          End If
        Next
      Else
        Return GH_ObjectResponse.Ignore
      End If
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseMove(sender As GUI.Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
      ' A button value of 0 means no mouse button is held, so hover text only changes while the
      ' pointer moves freely.
      If e.Button = 0 Then
        For Each b In m_buttons
          If b.m_rec.Contains(e.ControlLocation) Then
            ' Align values are checked first. A button with align None is a distribute button, so
            ' the distribute value is read only in that branch. Each Exit For stops at the first
            ' button hit.
            Select Case b.m_align
              Case GH_Align.Left
                m_desc = "Align the left edges of objects"
                Exit For
              Case GH_Align.Right
                m_desc = "Align the right edges of objects"
                Exit For
              Case GH_Align.Top
                m_desc = "Align the top edges of objects"
                Exit For
              Case GH_Align.Bottom
                m_desc = "Align the bottom edges of objects"
                Exit For
              Case GH_Align.Horizontal
                m_desc = "Align objects horizontally"
                Exit For
              Case GH_Align.Vertical
                m_desc = "Align objects vertically"
                Exit For
              Case GH_Align.None
                Select Case b.m_distribute
                  Case GH_Distribute.Horizontal
                    m_desc = "Distribute objects horizontally"
                    Exit For
                  Case GH_Distribute.Vertical
                    m_desc = "Distribute objects vertically"
                    Exit For
                  Case GH_Distribute.None
                    m_desc = "Align & Distribute objects"
                    Exit For
                  Case Else
                    Exit For
                End Select
              Case Else
                Exit For
            End Select
          End If
        Next
      End If
      ' The base class decides the response, so hovering never claims the event.
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    ''' <summary>
    ''' Only the button squares count as the widget; the dashed frame and the area inside it stay
    ''' available to the canvas.
    ''' </summary>
    Public Overrides Function Contains(pt_control As Point, pt_canvas As PointF) As Boolean
      For Each b In m_buttons
        If b.m_rec.Contains(pt_control) Then Return True
      Next
      Return False
    End Function
    Public Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas)
      Dim layout_rec As Rectangle = Nothing
      ' LayoutWidget both refreshes m_buttons and reports whether there is anything to draw. When
      ' it returns False the list is empty, so Contains and the mouse handlers also find nothing.
      If LayoutWidget(canvas, layout_rec) Then
        Dim old_xf As Matrix = canvas.Graphics.Transform
        ' The layout rectangles are already projected to control pixels, so the canvas zoom and
        ' pan are removed while drawing and restored at the end for later painting.
        canvas.Graphics.ResetTransform()

        Dim border_p As Pen = New Pen(Color.FromArgb(100, Color.Black), 1.0F)
        border_p.DashPattern = New Single() {2, 2}
        canvas.Graphics.SmoothingMode = SmoothingMode.None
        canvas.Graphics.DrawRectangle(border_p, layout_rec)
        border_p.Dispose()
        ' Nearest-neighbour scaling keeps the 11x11 icons sharp when their rectangle is scaled for
        ' the UI.
        canvas.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
        For Each btn As GH_AlignWidgetButton In m_buttons
          Select Case btn.m_align
            Case GH_Align.Left
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Left_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.Top
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Top_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.Right
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Right_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.Bottom
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Bottom_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.Horizontal
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Horizontal_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.Vertical
              canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Align_Vertical_11x11, btn.m_rec)
              Exit Select
            Case GH_Align.None
              Select Case btn.m_distribute
                Case GH_Distribute.Horizontal
                  canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Distribute_Horizontal_11x11, btn.m_rec)
                  Exit Select
                Case GH_Distribute.Vertical
                  canvas.Graphics.DrawImage(My.Resources.Res_ContextMenu.Distribute_Vertical_11x11, btn.m_rec)
                  Exit Select
              End Select
              Exit Select
          End Select
        Next
        canvas.Graphics.Transform = old_xf
      End If
    End Sub

    ''' <summary>
    ''' One clickable square on the frame, holding either an align mode or a distribute mode while
    ''' the other stays None.
    ''' </summary>
    Private Class GH_AlignWidgetButton
      Public Sub New()
      End Sub
      Public Sub New(rec As Rectangle, align As GH_Align)
        m_rec = rec
        m_align = align
      End Sub
      Public Sub New(rec As Rectangle, distribute As GH_Distribute)
        m_rec = rec
        m_distribute = distribute
      End Sub
      ''' <summary>
      ''' Builds a square centred on the anchor with odd side 2*radius+1. Anchor (100, 50) with
      ''' radius 5 gives X 95, Y 45 and an 11 by 11 square.
      ''' </summary>
      Public Sub New(anchor_x As Integer, anchor_y As Integer, radius As Integer)
        m_rec = New Rectangle(anchor_x - radius, anchor_y - radius, radius * 2 + 1, radius * 2 + 1)
      End Sub
      Public Sub New(anchor_x As Integer, anchor_y As Integer, radius As Integer, align As GH_Align)
        Me.New(anchor_x, anchor_y, radius)
        Me.m_align = align
      End Sub
      Public Sub New(anchor_x As Integer, anchor_y As Integer, radius As Integer, distribute As GH_Distribute)
        Me.New(anchor_x, anchor_y, radius)
        Me.m_distribute = distribute
      End Sub

      Public m_rec As Rectangle = Rectangle.Empty
      Public m_align As GH_Align = GH_Align.None
      Public m_distribute As GH_Distribute = GH_Distribute.None
    End Class

    Private m_buttons As System.Collections.Generic.List(Of GH_AlignWidgetButton) = New List(Of GH_AlignWidgetButton)()

    ''' <summary>
    ''' Writes the frame around the selection, in control pixels, into align_rec and fills
    ''' m_buttons. Returns False when no frame should be shown.
    ''' </summary>
    Private Function LayoutWidget(Canvas As GUI.Canvas.GH_Canvas, ByRef align_rec As Rectangle) As Boolean
      ' Clearing first means any early return leaves no buttons to hit.
      m_buttons.Clear()

      If m_owner Is Nothing Then Return False

      Dim doc As GH_Document = Owner.Document
      If doc Is Nothing Then Return False

      Dim rec_c As RectangleF = RectangleF.Empty
      Dim rec_count As Integer = 0
      For i As Integer = 0 To doc.Objects.Count - 1
        If Not doc.Objects(i).Attributes.Selected Then Continue For
        ' Groups are skipped, so their bounds do not widen the frame and they do not count toward
        ' the two-object minimum.
        If doc.Objects(i).ComponentGuid.Equals(GH_Group.GroupID) Then Continue For

        ' The first bounds seed the union so the empty starting rectangle is never merged in.
        If rec_count = 0 Then
          rec_c = doc.Objects(i).Attributes.Bounds
        Else
          rec_c = RectangleF.Union(rec_c, doc.Objects(i).Attributes.Bounds)
        End If
        rec_count += 1
      Next

      If rec_count < 2 Then Return False

      rec_c = Canvas.Viewport.ProjectRectangle(rec_c)
      align_rec = GH_Convert.ToRectangle(rec_c)
      ' Each side grows by the adjusted 12 pixels, so the frame sits outside the objects and the
      ' edge buttons do not cover them.
      align_rec.Inflate(Global_Proc.UiAdjust(12), Global_Proc.UiAdjust(12))

      Dim icon_size As Integer = Global_Proc.UiAdjust(11)
      Dim icon_pitch As Integer = Global_Proc.UiAdjust(5)
      Dim pad As Integer = Global_Proc.UiAdjust(1)

      ' Top and bottom buttons appear only when the frame is wider than three icons (33 pixels for
      ' an 11-pixel icon), which leaves room for the Left, Vertical and Right row.
      If align_rec.Width > 3 * icon_size Then
        ' For a frame with X 0 and Width 200, x is 100. With icon 11 and pad 1, the Left and Right
        ' buttons are centred at 88 and 112.
        Dim x As Integer = align_rec.X + (align_rec.Width \ 2)
        Dim y As Integer = align_rec.Y
        m_buttons.Add(New GH_AlignWidgetButton(x, y, icon_pitch, GH_Align.Vertical))
        m_buttons.Add(New GH_AlignWidgetButton(x - (icon_size + pad), y, icon_pitch, GH_Align.Left))
        m_buttons.Add(New GH_AlignWidgetButton(x + (icon_size + pad), y, icon_pitch, GH_Align.Right))
        ' The distribute button sits one step outward from the edge: above the top row here and
        ' below the bottom row further down.
        m_buttons.Add(New GH_AlignWidgetButton(x, y - (icon_size + pad), icon_pitch, GH_Distribute.Vertical))

        y = align_rec.Bottom
        m_buttons.Add(New GH_AlignWidgetButton(x, y, icon_pitch, GH_Align.Vertical))
        m_buttons.Add(New GH_AlignWidgetButton(x - (icon_size + pad), y, icon_pitch, GH_Align.Left))
        m_buttons.Add(New GH_AlignWidgetButton(x + (icon_size + pad), y, icon_pitch, GH_Align.Right))
        m_buttons.Add(New GH_AlignWidgetButton(x, y + (icon_size + pad), icon_pitch, GH_Distribute.Vertical))
      End If
      ' The left and right edges mirror the top and bottom ones using the frame height. Top and
      ' Bottom are stacked about the vertical centre, with the distribute button one step outward.
      If align_rec.Height > 3 * icon_size Then
        Dim x As Integer = align_rec.X
        Dim y As Integer = align_rec.Y + (align_rec.Height \ 2)
        m_buttons.Add(New GH_AlignWidgetButton(x, y, icon_pitch, GH_Align.Horizontal))
        m_buttons.Add(New GH_AlignWidgetButton(x, y - (icon_size + pad), icon_pitch, GH_Align.Top))
        m_buttons.Add(New GH_AlignWidgetButton(x, y + (icon_size + pad), icon_pitch, GH_Align.Bottom))
        m_buttons.Add(New GH_AlignWidgetButton(x - (icon_size + pad), y, icon_pitch, GH_Distribute.Horizontal))

        x = align_rec.Right
        m_buttons.Add(New GH_AlignWidgetButton(x, y, icon_pitch, GH_Align.Horizontal))
        m_buttons.Add(New GH_AlignWidgetButton(x, y - (icon_size + pad), icon_pitch, GH_Align.Top))
        m_buttons.Add(New GH_AlignWidgetButton(x, y + (icon_size + pad), icon_pitch, GH_Align.Bottom))
        m_buttons.Add(New GH_AlignWidgetButton(x + (icon_size + pad), y, icon_pitch, GH_Distribute.Horizontal))
      End If

      Return True
    End Function
  End Class

End Namespace
