' A double-buffered tile that shows one document's thumbnail, its name and a close button, plus a
' cluster marker when the document has an owner. All drawing happens in the background paint
' override. The mouse handlers track whether the pointer is over the close area and repaint only
' when that changes. The desired width and height are derived from the thumbnail size.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_DocumentMdiItem
  Inherits GH_DoubleBufferedPanel

  Private m_document As GH_Document

  ''' <summary>
  ''' True while the pointer is over the close area; it only decides when to repaint, because
  ''' painting reads the cursor position directly.
  ''' </summary>
  Private m_on_close As Boolean = False

  Public Property Document As GH_Document
    Get
      Return m_document
    End Get
    Set(ByVal value As GH_Document)
      m_document = value
    End Set
  End Property

  Private Sub GH_DocumentMdiItem_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseEnter
    m_on_close = False
    Me.Refresh()
  End Sub

  Private Sub GH_DocumentMdiItem_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
    m_on_close = False
    Me.Refresh()
  End Sub

  Private Sub GH_DocumentMdiItem_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    If Me.CloseArea.Contains(e.Location) Then
      If Not m_on_close Then
        m_on_close = True
        Me.Refresh()
      End If
    Else
      If m_on_close Then
        m_on_close = False
        Me.Refresh()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Without a document the tile is a thin strip; with a thumbnail, 24 scaled units are added for
  ''' the name row below it.
  ''' </summary>
  Public ReadOnly Property DesiredHeight As Integer
    Get
      If m_document Is Nothing Then
        Return Global_Proc.UiAdjust(8)

      Else
        If m_document.Thumbnail Is Nothing Then
          Return Global_Proc.UiAdjust(24)
        Else
          Return m_document.Thumbnail.Height + Global_Proc.UiAdjust(24)
        End If

      End If
    End Get
  End Property

  ''' <summary>
  ''' For example, a 100-pixel-wide thumbnail gives 124 at normal scaling; without a thumbnail the
  ''' width is the canvas thumbnail width plus 4.
  ''' </summary>
  Public ReadOnly Property DesiredWidth As Integer
    Get
      If m_document Is Nothing Then
        Return Canvas.GH_Canvas.ThumbnailWidth + Global_Proc.UiAdjust(4)

      Else
        If m_document.Thumbnail Is Nothing Then
          Return Canvas.GH_Canvas.ThumbnailWidth + Global_Proc.UiAdjust(4)
        Else
          Return m_document.Thumbnail.Width + Global_Proc.UiAdjust(24)
        End If
      End If
    End Get
  End Property

  Public ReadOnly Property CloseArea As Rectangle
    Get
      Dim window_area As Rectangle = Me.ClientRectangle
      ' A 20 x 20 square set 35 units in from the right edge and 5 down from the top, all
      ' UI-scaled.
      Return New Rectangle(window_area.Right - Global_Proc.UiAdjust(35), window_area.Y + Global_Proc.UiAdjust(5), Global_Proc.UiAdjust(20), Global_Proc.UiAdjust(20))
    End Get
  End Property

  Public ReadOnly Property ClusterArea As Rectangle
    Get
      Dim rec As Rectangle = Me.CloseArea
      ' Placed directly below the close button.
      rec.Y += Global_Proc.UiAdjust(20)
      Return rec
    End Get
  End Property


  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)

    If m_document IsNot Nothing Then

      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
      e.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor

      'Draw highlight
      If Me.ClientRectangle.Contains(Me.PointToClient(Cursor.Position)) Then
        Dim cr As Rectangle = Me.ClientRectangle
        ' Shrunk by one so the right and bottom edges fall inside the client area.
        cr.Width -= 1
        cr.Height -= 1
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, cr, 3)
      End If

      'Draw document thumbnail
      If (m_document.Thumbnail IsNot Nothing) Then
        Dim tn_rec As New Rectangle(0, Global_Proc.UiAdjust(3), m_document.Thumbnail.Width, m_document.Thumbnail.Height)
        ' Centres the thumbnail horizontally; integer division drops an odd pixel.
        tn_rec.X += ((Me.Width - m_document.Thumbnail.Width) \ 2)
        e.Graphics.DrawImage(m_document.Thumbnail, tn_rec)
      End If
      'if document is part of a cluster, draw cluster marker
      If (m_document.Thumbnail IsNot Nothing) AndAlso (m_document.Owner IsNot Nothing) Then
        Dim bmpcluster As Bitmap = My.Resources.Res_MainMenu.Cluster_20x20
        e.Graphics.DrawImage(bmpcluster, ClusterArea)
        bmpcluster.Dispose()
      End If

      'Draw document name below
      If String.IsNullOrEmpty(m_document.DisplayName) = False Then
        Dim name_rec As New Rectangle(0, Me.Height - Global_Proc.UiAdjust(20), Me.Width, Global_Proc.UiAdjust(20))
        Using name_brush As New SolidBrush(Me.ForeColor)
          e.Graphics.DrawString(m_document.DisplayName, Me.Font, name_brush, name_rec, GH_TextRenderingConstants.CenterCenter)
        End Using
      End If

      'Draw close button
      Dim bmp As Bitmap = Nothing
      If (Me.CloseArea.Contains(Me.PointToClient(Cursor.Position))) Then
        bmp = My.Resources.Res_GUI.Close_Toolbar_Active_20x20
      Else
        bmp = My.Resources.Res_GUI.Close_Toolbar_20x20
      End If
      e.Graphics.DrawImage(bmp, Me.CloseArea)
      bmp.Dispose()

    End If

  End Sub

  ''' <summary>
  ''' Left empty because all drawing is done in OnPaintBackground.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub

End Class
End Namespace
