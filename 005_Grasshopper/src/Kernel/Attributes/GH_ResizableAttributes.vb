Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Attributes
  ''' <summary>
  ''' Attributes whose box the user resizes by dragging its edges. Derived types give the smallest
  ''' allowed size and the width of the grab band along each edge (zero: that edge is fixed).
  ''' The pivot is the top-left corner of the box.
  ''' </summary>
  Public MustInherit Class GH_ResizableAttributes(Of T As IGH_DocumentObject)
    Inherits GH_Attributes(Of T)

    ''' <summary>
    ''' Edges being dragged. None means no resize is in progress, and the mouse handlers use this as
    ''' the mode flag between mouse-down and mouse-up.
    ''' </summary>
    Private m_edges As AnchorStyles = AnchorStyles.None
    ''' <summary>
    ''' Cursor position at mouse-down. Each move measures its offset from here, not from the
    ''' previous move.
    ''' </summary>
    Private m_dragStart As PointF
    ''' <summary>
    ''' Box at mouse-down. Each move rebuilds the box from this fixed rectangle, not from the box
    ''' left by the previous move.
    ''' </summary>
    Private m_dragBounds As RectangleF

    ''' <summary>The box starts at the smallest allowed size.</summary>
    Protected Sub New(ByVal owner As T)
      MyBase.New(owner)
      Bounds = New RectangleF(PointF.Empty, MinimumSize)
    End Sub

    Protected Overridable ReadOnly Property MinimumSize As Size
      Get
        Return New Size(20, 20)
      End Get
    End Property

    Protected Overridable ReadOnly Property MaximumSize As Size
      Get
        Return New Size(100000, 100000)
      End Get
    End Property

    Protected Overridable ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    ''' <summary>Keeps the current size, clamped to the limits, at the pivot.</summary>
    Protected Overrides Sub Layout()
      Bounds = New RectangleF(Pivot, ClampSize(Bounds.Size))
    End Sub

    Private Function ClampSize(ByVal size As SizeF) As SizeF
      Dim min As Size = MinimumSize
      Dim max As Size = MaximumSize
      ' Each axis is clamped separately. With the defaults, a width of 5 becomes 20 and a width of
      ' 150 stays 150. Min is applied last, so if a derived type returns a minimum above its
      ' maximum, the maximum wins.
      Return New SizeF(Math.Min(Math.Max(size.Width, min.Width), max.Width), Math.Min(Math.Max(size.Height, min.Height), max.Height))
    End Function

    ''' <summary>The edges whose grab band holds the point.</summary>
    Private Function SizingEdges(ByVal point As PointF) As AnchorStyles
      Dim box As RectangleF = Bounds
      ' A point outside the box never starts a resize, so the grab bands lie inside the edges.
      If Not box.Contains(point) Then Return AnchorStyles.None
      Dim band As Padding = SizingBorders
      Dim edges As AnchorStyles = AnchorStyles.None
      ' With Left 0, Right 100 and a band of 6, X = 3 gives Left and X = 97 gives Right. On a box
      ' only 10 wide, X = 5 falls in both bands and gives Left and Right together.
      If band.Left > 0 AndAlso point.X < box.Left + band.Left Then edges = edges Or AnchorStyles.Left
      If band.Right > 0 AndAlso point.X > box.Right - band.Right Then edges = edges Or AnchorStyles.Right
      If band.Top > 0 AndAlso point.Y < box.Top + band.Top Then edges = edges Or AnchorStyles.Top
      If band.Bottom > 0 AndAlso point.Y > box.Bottom - band.Bottom Then edges = edges Or AnchorStyles.Bottom
      Return edges
    End Function

    Private Shared Function SizingCursor(ByVal edges As AnchorStyles) As Cursor
      Dim horizontal As Boolean = (edges And (AnchorStyles.Left Or AnchorStyles.Right)) <> 0
      Dim vertical As Boolean = (edges And (AnchorStyles.Top Or AnchorStyles.Bottom)) <> 0
      If horizontal AndAlso vertical Then
        ' Top-left and bottom-right get the NWSE diagonal. Every other mix, including
        ' Left|Right|Top from a narrow box, gets NESW.
        If edges = (AnchorStyles.Left Or AnchorStyles.Top) OrElse edges = (AnchorStyles.Right Or AnchorStyles.Bottom) Then Return Cursors.SizeNWSE
        Return Cursors.SizeNESW
      End If
      If horizontal Then Return Cursors.SizeWE
      ' Callers only pass non-empty edges, so reaching here means top and/or bottom only.
      Return Cursors.SizeNS
    End Function

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        Dim edges As AnchorStyles = SizingEdges(e.CanvasLocation)
        If edges <> AnchorStyles.None Then
          ' The undo record is written at mouse-down, before any move changes the box.
          Owner.RecordUndoEvent("Resize", New Undo.Actions.GH_LayoutAction(Owner))
          m_edges = edges
          m_dragStart = e.CanvasLocation
          m_dragBounds = Bounds
          ' Capture keeps the following mouse events coming here until mouse-up returns Release.
          Return GH_ObjectResponse.Capture
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If m_edges = AnchorStyles.None Then
        ' The resize cursor appears only while hovering with no button pressed.
        If e.Button = MouseButtons.None Then
          Dim edges As AnchorStyles = SizingEdges(e.CanvasLocation)
          If edges <> AnchorStyles.None Then
            sender.Cursor = SizingCursor(edges)
            Return GH_ObjectResponse.Handled
          End If
        End If
        Return MyBase.RespondToMouseMove(sender, e)
      End If

      Dim dx As Single = e.CanvasLocation.X - m_dragStart.X
      Dim dy As Single = e.CanvasLocation.Y - m_dragStart.Y
      Dim left As Single = m_dragBounds.Left, right As Single = m_dragBounds.Right
      Dim top As Single = m_dragBounds.Top, bottom As Single = m_dragBounds.Bottom
      If (m_edges And AnchorStyles.Left) <> 0 Then left += dx
      If (m_edges And AnchorStyles.Right) <> 0 Then right += dx
      If (m_edges And AnchorStyles.Top) <> 0 Then top += dy
      If (m_edges And AnchorStyles.Bottom) <> 0 Then bottom += dy

      ' A moving left or top edge stops where the size reaches its limit; the opposite edge stays.
      Dim size As SizeF = ClampSize(New SizeF(right - left, bottom - top))
      ' Example: the left edge of a 0–100 box dragged by +90 gives a width of 10, which clamps to
      ' 20, so left becomes 80. When Left isn't dragged, right is recomputed from left, so even a
      ' purely vertical drag applies the width clamp.
      If (m_edges And AnchorStyles.Left) <> 0 Then left = right - size.Width Else right = left + size.Width
      If (m_edges And AnchorStyles.Top) <> 0 Then top = bottom - size.Height Else bottom = top + size.Height

      ' Pivot must follow the new top-left corner, because Layout rebuilds Bounds at Pivot and
      ' would otherwise move the box back.
      Pivot = New PointF(left, top)
      Bounds = RectangleF.FromLTRB(left, top, right, bottom)
      ' The layout is expired after Bounds is set, so the next layout pass keeps this box with its
      ' clamped size.
      ExpireLayout()
      sender.Cursor = SizingCursor(m_edges)
      sender.Refresh()
      Return GH_ObjectResponse.Handled
    End Function

    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If m_edges = AnchorStyles.None Then Return MyBase.RespondToMouseUp(sender, e)
      ' Clearing the edges ends the drag. Later moves fall back to hover handling.
      m_edges = AnchorStyles.None
      ExpireLayout()
      sender.Refresh()
      Return GH_ObjectResponse.Release
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      Dim box As RectangleF
      ' Only the stored size is used, clamped to the current limits; the box stays at Pivot.
      ' Without a Bounds entry, the box keeps its current size and the base result is still
      ' returned.
      If reader.TryGetDrawingRectangleF("Bounds", box) Then Bounds = New RectangleF(Pivot, ClampSize(box.Size))
      Return rc
    End Function
  End Class
End Namespace
