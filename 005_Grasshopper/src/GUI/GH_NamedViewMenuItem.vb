' Draws one named view as a row in a drop-down menu: an apply icon on the left, the view name in
' italics, and a delete icon on the right. Mouse moves set m_hover to the region under the pointer
' and repaint only when it changes. The paint code uses m_hover to highlight the apply icon or
' switch the delete bitmap. A left click on apply sends the view to the canvas. A left click on
' delete removes this row from its drop-down and the view from the document's view list. View,
' Document and Canvas must be assigned by the owner for clicks to do anything.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI
Public Class GH_NamedViewMenuItem
  Inherits GH_DoubleBufferedPanel

#Region " Enums "

  Private Enum Element
    None
    Apply
    Delete
  End Enum

#End Region

#Region " Members "

  Private m_view As GH_NamedView
  Private m_document As GH_Document
  Private m_canvas As GH_Canvas

  Private m_hover As Element = Element.None

  ''' <summary>
  ''' Shared, so the bitmaps are loaded once for all rows.
  ''' </summary>
  Private Shared m_delete0 As Bitmap = My.Resources.Res_GUI.LayoutDeleteInactive_20x20
  Private Shared m_delete1 As Bitmap = My.Resources.Res_GUI.LayoutDeleteActive_20x20
  Private Shared m_apply As Bitmap = My.Resources.Res_MainMenu.NamedView_20x20

#End Region

#Region " Properties + Public Interface "

  Public Sub New()
    MyBase.New()
  End Sub
  Public Property View As GH_NamedView
    Get
      Return m_view
    End Get
    Set(ByVal value As GH_NamedView)
      m_view = value
    End Set
  End Property
  Public Property Document As GH_Document
    Get
      Return m_document
    End Get
    Set(ByVal value As GH_Document)
      m_document = value
    End Set
  End Property
  Public Property Canvas As GH_Canvas
    Get
      Return m_canvas
    End Get
    Set(ByVal value As GH_Canvas)
      m_canvas = value
    End Set
  End Property

#End Region

#Region " Event Handlers "

  ''' <summary>
  ''' Hover is reset on enter as well as leave, so a stale highlight never survives. MouseMove sets
  ''' the real region.
  ''' </summary>
  Private Sub GH_DocumentMdiItem_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
    m_hover = Element.None
    Me.Invalidate()
  End Sub

  Private Sub GH_DocumentMdiItem_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
    m_hover = Element.None
    Me.Invalidate()
  End Sub

  Private Sub GH_DocumentMdiItem_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    If (ApplyRegion.Contains(e.Location)) Then
      If m_hover <> Element.Apply Then
        m_hover = Element.Apply
        Me.Invalidate()
      End If
    ElseIf (DeleteRegion.Contains(e.Location)) Then
      If m_hover <> Element.Delete Then
        m_hover = Element.Delete
        Me.Invalidate()
      End If
    Else
      If m_hover <> Element.None Then
        m_hover = Element.None
        Me.Invalidate()
      End If
    End If
  End Sub

  Private Sub GH_LayoutMenuItem_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
    If (e.Button = MouseButtons.Left) Then
      If (ApplyRegion.Contains(e.Location)) Then

        If (View IsNot Nothing) Then
          If (Canvas IsNot Nothing) Then
            ' Only acts when both the view and the canvas are set.
            View.SetToViewport(Canvas, 300)
          End If
        End If

      ElseIf (DeleteRegion.Contains(e.Location)) Then

        Try
          ' If the parent is not a ToolStripDropDownMenu, the cast throws and is swallowed. The
          ' view is then still removed from the document below.
          Dim pane As ToolStripDropDownMenu = DirectCast(Me.Parent, ToolStripDropDownMenu)

          For Each item As ToolStripItem In pane.Items
            If (TypeOf item Is ToolStripControlHost) Then
              Dim control_host As ToolStripControlHost = DirectCast(item, ToolStripControlHost)
              ' Finds the host wrapping this control and stops after the first match.
              If (control_host.Control Is Me) Then
                pane.Items.Remove(control_host)
                Exit For
              End If
            End If
          Next
        Catch ex As Exception
        End Try

        If (View IsNot Nothing) Then
          If (Document IsNot Nothing) Then
            Document.Properties.ViewList.Remove(View)
          End If
        End If

      End If
    End If
  End Sub

#End Region

#Region " Sub Regions "

  ''' <summary>
  ''' For a client width of 200, this spans x 1 to 21. DeleteRegion spans 178 to 198, and
  ''' LabelRegion spans 23 to 176, leaving a 2-pixel gap on each side.
  ''' </summary>
  Public ReadOnly Property ApplyRegion As Rectangle
    Get
      Dim rec As Rectangle = Me.ClientRectangle
      rec.X += 1
      rec.Width = 20
      Return rec
    End Get
  End Property

  Public ReadOnly Property DeleteRegion As Rectangle
    Get
      Dim rec As Rectangle = Me.ClientRectangle
      rec.X = (rec.Right - 22)
      rec.Width = 20
      Return rec
    End Get
  End Property

  Public ReadOnly Property LabelRegion As Rectangle
    Get
      Dim apply As Rectangle = Me.ApplyRegion
      Dim delete As Rectangle = Me.DeleteRegion
      Dim client As Rectangle = Me.ClientRectangle
      Return Rectangle.FromLTRB(apply.Right + 2, client.Top, delete.Left - 2, client.Bottom)
    End Get
  End Property

#End Region

#Region " Painting "

  ''' <summary>
  ''' All drawing happens here, and OnPaint is left empty. Without a view, only the background is
  ''' cleared.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)
    If (m_view IsNot Nothing) Then

      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      e.Graphics.SmoothingMode = SmoothingMode.HighQuality
      e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor

      Dim fore As New SolidBrush(Me.ForeColor)
      Dim labelFont As Font = GH_FontServer.NewFont(Me.Font, FontStyle.Italic)

      e.Graphics.DrawString(View.Name, labelFont, fore, LabelRegion, GH_TextRenderingConstants.NearCenter)

      ' The brush and font are created per paint, so they are disposed right after the text is
      ' drawn.
      fore.Dispose()
      labelFont.Dispose()

      If (m_hover = Element.Apply) Then
        Dim rec As Rectangle = Me.ApplyRegion
        ' Shrinks the highlight by one pixel at the top and bottom, keeping it inside the row.
        rec.Inflate(0, -1)
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, rec, 0)
      End If
      GH_GraphicsUtil.RenderIcon(e.Graphics, ApplyRegion, m_apply)

      If (m_hover = Element.Delete) Then
        GH_GraphicsUtil.RenderIcon(e.Graphics, DeleteRegion, m_delete1)
      Else
        GH_GraphicsUtil.RenderIcon(e.Graphics, DeleteRegion, m_delete0)
      End If

    End If
  End Sub
  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

  End Sub

#End Region
End Class
End Namespace
