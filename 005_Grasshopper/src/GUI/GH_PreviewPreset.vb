Imports GH_IO.Serialization

Namespace Grasshopper.GUI
  ''' <summary>
  ''' One colour preset thumbnail of the preview settings. A click selects it; a drag carries its
  ''' colour (to a preview) and its window handle (to the remove label).
  ''' </summary>
  Public Class GH_PreviewPreset
    Inherits Control

    ''' <summary>
    ''' Holds the colour and the selected state and renders the thumbnail; the properties below only
    ''' forward to it.
    ''' </summary>
    Private m_preview As New GH_MaterialPreview
    ''' <summary>
    ''' Where the left button went down, in client coordinates; it is the origin of the drag
    ''' threshold.
    ''' </summary>
    Private m_mouse_down As Point

    Public Event SelectedChanged As EventHandler

    Public Sub New()
      SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
               ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property Colour() As Color
      Get
        Return m_preview.Colour
      End Get
      Set(value As Color)
        m_preview.Colour = value
        Invalidate()
      End Set
    End Property
    Public Property Selected() As Boolean
      Get
        Return m_preview.Selected
      End Get
      Set(value As Boolean)
        ' Setting the current state again is silent: there is no repaint and no SelectedChanged.
        If (m_preview.Selected = value) Then Return
        m_preview.Selected = value
        Invalidate()
        RaiseEvent SelectedChanged(Me, EventArgs.Empty)
      End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      ' The thumbnail is square and sized by the shorter side; for example, a 64 by 48 control
      ' draws a 48 pixel thumbnail at the top left.
      Dim size As Integer = Math.Min(Width, Height)
      Using thumb As Bitmap = m_preview.Thumbnail(size)
        e.Graphics.DrawImage(thumb, 0, 0, size, size)
      End Using
      If (Selected) Then
        Using outline As New Pen(SystemColors.Highlight, 3)
          ' A 3 pixel pen centred on a rectangle inset by one pixel keeps the whole outline inside
          ' the square.
          e.Graphics.DrawRectangle(outline, 1, 1, size - 3, size - 3)
        End Using
      End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      If (e.Button = MouseButtons.Left) Then
        ' A press always selects. This control never clears Selected itself.
        Selected = True
        m_mouse_down = e.Location
      End If
    End Sub
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      If (e.Button = MouseButtons.Left) Then
        ' A drag starts only once the cursor has moved more than 10 pixels on either axis; 11
        ' pixels right with no vertical move is enough.
        If (Math.Abs(e.X - m_mouse_down.X) > 10) OrElse (Math.Abs(e.Y - m_mouse_down.Y) > 10) Then
          Dim chunk As New GH_LooseChunk("DragDropData")
          chunk.SetDrawingColor("Colour", Colour)
          chunk.SetInt64("Handle", Handle.ToInt64())
          ' The chunk travels as XML text, and DoDragDrop does not return until the drop ends.
          DoDragDrop(chunk.Serialize_Xml(), DragDropEffects.Copy)
        End If
      End If
    End Sub
  End Class
End Namespace
