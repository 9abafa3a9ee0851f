' Draws a menu item as a gradient swatch with a 20x20 close icon at its right end, and tracks
' whether the pointer is over that icon. Mouse move and left-button down set DeleteRequested when
' the pointer lies in DeleteRegion, and mouse leave clears it. Each change of that flag refreshes
' the owning strip, so Paint redraws with the active or normal icon. Gradient and Index are only
' stored here, and Paint reads only Gradient.
Namespace Grasshopper.GUI
Public Class GH_GradientMenuItem
  Inherits ToolStripMenuItem

#Region " Members "
  Private m_gradient As Grasshopper.GUI.Gradient.GH_Gradient
  Private m_index As Integer
  Private m_delete As Boolean = False
#End Region

#Region " Constructor "
  Public Sub New()
    MyBase.New
  End Sub
#End Region

#Region " Properties "
  Public Property Gradient() As Grasshopper.GUI.Gradient.GH_Gradient
    Get
      Return m_gradient
    End Get
    Set(ByVal value As Grasshopper.GUI.Gradient.GH_Gradient)
      m_gradient = value
    End Set
  End Property
  Public Property Index() As Integer
    Get
      Return m_index
    End Get
    Set(ByVal value As Integer)
      m_index = value
    End Set
  End Property
  Public Property DeleteRequested() As Boolean
    Get
      Return m_delete
    End Get
    Set(ByVal value As Boolean)
      ' Returning on no change keeps pointer moves inside the same zone from refreshing the owner
      ' again and again.
      If (value = m_delete) Then Return
      m_delete = value
      ' The item must already sit on a strip, since Owner is used without a check.
      Me.Owner.Refresh()
    End Set
  End Property
#End Region

#Region " Events "
  Private Sub GH_GradientMenuItem_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.MouseLeave
    Me.DeleteRequested = False
  End Sub
  Private Sub GH_GradientMenuItem_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyClass.MouseMove
    If (Me.DeleteRegion.Contains(e.Location)) Then
      Me.DeleteRequested = True
    Else
      Me.DeleteRequested = False
    End If
  End Sub
  ''' <summary>
  ''' With a ContentRectangle of X=2, Y=2, W=200, H=22, this gives X=182, Y=3 and a 20x20 square
  ''' flush right and centred vertically.
  ''' </summary>
  Private ReadOnly Property DeleteRegion() As Rectangle
    Get
      Dim rec_del As Rectangle = Me.ContentRectangle
      rec_del.X = rec_del.Right - 20
      rec_del.Width = 20
      rec_del.Y = rec_del.Y + (rec_del.Height \ 2) - 10
      rec_del.Height = 20
      Return rec_del
    End Get
  End Property
  Private Sub GH_GradientMenuItem_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyClass.MouseDown
    If (e.Button <> MouseButtons.Left) Then Return
    ' Other buttons leave the flag as it is, while a left click outside the icon clears it.
    Me.DeleteRequested = Me.DeleteRegion.Contains(e.Location)
  End Sub
  Private Sub GH_GradientMenuItem_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyClass.Paint
    Dim rec_content As Rectangle = Me.ContentRectangle
    rec_content.X += 3
    rec_content.Y += 1
    ' Narrowing by 25 stops the swatch short of the 20-pixel icon.
    rec_content.Width -= 25
    rec_content.Height -= 3
    e.Graphics.FillRectangle(Brushes.White, rec_content)

    If (Me.m_gradient IsNot Nothing) Then
      Me.m_gradient.Render_Gradient(e.Graphics, rec_content)
      Dim rec_stroke As Rectangle = rec_content
      rec_stroke.Width -= 1
      rec_stroke.Height -= 1
      Dim pen_stroke As New Pen(Color.FromArgb(80, Color.Black))
      e.Graphics.DrawRectangle(pen_stroke, rec_stroke)
      pen_stroke.Dispose()

      ' Shifting by one pixel puts the light line just below and right of the dark one.
      rec_stroke.Offset(1, 1)
      Dim pen_highlight As New Pen(Color.FromArgb(150, Color.White))
      e.Graphics.DrawRectangle(pen_highlight, rec_stroke)
      pen_highlight.Dispose()
    End If
    e.Graphics.DrawRectangle(Pens.Black, rec_content)

    Dim img_del As Bitmap = Nothing
    If (Me.DeleteRequested) Then
      img_del = My.Resources.Res_GUI.Close_Toolbar_Active_20x20
    Else
      img_del = My.Resources.Res_GUI.Close_Toolbar_20x20
    End If
    e.Graphics.DrawImage(img_del, Me.DeleteRegion)
    img_del.Dispose()
  End Sub
#End Region

End Class
End Namespace
