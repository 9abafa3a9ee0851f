' Hosts a material swatch rendered by GH_MaterialPreview as the control's background image,
' keeping its selection state and colour in that preview object. Setting Selected or Colour
' renders a new image, swaps it in for the old one, repaints and raises the matching event. The
' colour can be dragged out of the control as a serialized "DragDropData" chunk, and the same
' format is accepted when dropped onto it. With SelectOnClick on, a left click or a successful
' drop also selects the control.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports GH_IO.Serialization
Imports System

Namespace Grasshopper.GUI
Partial Public Class GH_MaterialPreviewControl
  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub GH_MaterialPreviewControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    ' At a UI scale of exactly 1 the image is shown at native size and centred; any other scale
    ' lets Zoom fit the image to the control.
    If (GH_GraphicsUtil.UiScale = 1.0F) Then
      Me.BackgroundImageLayout = ImageLayout.Center
    Else
      Me.BackgroundImageLayout = ImageLayout.Zoom
    End If

  End Sub

  Public Event SelectedChanged As SelectedChangedEventHandler
  Public Event ColourChanged As ColourChangedEventHandler

  Private m_preview As New GH_MaterialPreview
  Private m_selectOnClick As Boolean = True

  Public Delegate Sub SelectedChangedEventHandler(sender As Object, e As EventArgs)
  Public Delegate Sub ColourChangedEventHandler(sender As Object, e As EventArgs)

  Public Property SelectOnClick() As Boolean
    Get
      Return m_selectOnClick
    End Get
    Set(value As Boolean)
      m_selectOnClick = value
      ' Changing the click behaviour always clears the selection, which raises SelectedChanged
      ' only if the control was selected.
      Selected = False
    End Set
  End Property
  Public Property Selected() As Boolean
    Get
      Return m_preview.Selected
    End Get
    Set(value As Boolean)
      ' Skipping unchanged values avoids rendering a new image and raising a duplicate
      ' SelectedChanged event.
      If (m_preview.Selected = value) Then Return

      m_preview.Selected = value
      Dim oldImage As Image = Me.BackgroundImage
      Me.BackgroundImage = m_preview.Image()
      ' The previous image is disposed only after the new one is assigned, so the control never
      ' shows a disposed image.
      If (oldImage IsNot Nothing) Then oldImage.Dispose()
      Me.Refresh()
      RaiseEvent SelectedChanged(Me, New EventArgs)
    End Set
  End Property
  Public Property Colour() As Color
    Get
      Return m_preview.Colour
    End Get
    Set(value As Color)

      If (m_preview.Colour = value) Then Return

      m_preview.Colour = value
      Dim img As Bitmap = m_preview.Image()

      ' Handlers can draw on the newly rendered bitmap before it becomes the background.
      RaiseEvent MaterialImagePostPaint(img)

      Dim oldImage As Image = Me.BackgroundImage
      Me.BackgroundImage = img
      If (oldImage IsNot Nothing) Then oldImage.Dispose()
      Me.Refresh()

      ' The image still updates before the handle exists, but ColourChanged is only raised once it
      ' does, so setting Colour during setup notifies no one.
      If (Not Me.IsHandleCreated) Then Return
      RaiseEvent ColourChanged(Me, New EventArgs)

    End Set
  End Property

  Public Event MaterialImagePostPaint As MaterialImagePostPaintEventHandler
  Public Delegate Sub MaterialImagePostPaintEventHandler(image As Bitmap)

  Private Sub GH_MaterialPreviewControl_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
    If Not (Me.Enabled) Then
      e.Effect = DragDropEffects.None
      Return
    End If

    ' Non-text payloads return without touching Effect.
    If Not (e.Data.GetDataPresent(DataFormats.Text)) Then
      Return
    End If

    Try
      Dim xml As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
      Dim chunk As New GH_LooseChunk("DragDropData")
      chunk.Deserialize_Xml(xml)

      ' Only chunks carrying a "Colour" item, as built in MouseMove, are accepted; unreadable XML
      ' falls into the catch and is refused.
      If (chunk.ItemExists("Colour")) Then
        e.Effect = DragDropEffects.Copy
      Else
        e.Effect = DragDropEffects.None
      End If

    Catch ex As Exception
      e.Effect = DragDropEffects.None
    End Try
  End Sub
  Private Sub GH_MaterialPreviewControl_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
    If Not (Me.Enabled) Then Return
    If Not (e.Data.GetDataPresent(DataFormats.Text)) Then Return

    ' A malformed payload is ignored silently and leaves the colour unchanged.
    Try
      Dim xml As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
      Dim chunk As New GH_LooseChunk("DragDropData")
      chunk.Deserialize_Xml(xml)

      If (chunk.ItemExists("Colour")) Then
        Colour = chunk.GetDrawingColor("Colour")
        If (SelectOnClick) Then
          Selected = True
        End If
      End If

    Catch ex As Exception

    End Try

  End Sub

  Private m_mouse_down As Point
  Private Sub GH_MaterialPreviewControl_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
    If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
      If (Me.Enabled And SelectOnClick) Then
        Selected = True
      End If
      ' The press point is stored even when disabled and is the origin of the drag threshold in
      ' MouseMove.
      m_mouse_down = e.Location
    End If
  End Sub
  Private Sub GH_MaterialPreviewControl_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
      If (Me.Enabled) Then
        Dim delt_x As Integer = Math.Abs(e.X - m_mouse_down.X)
        Dim delt_y As Integer = Math.Abs(e.Y - m_mouse_down.Y)
        ' A drag starts once the pointer moves more than 10 pixels on either axis; pressing at
        ' (5,5) and moving to (16,5) gives delt_x = 11 and starts it.
        If (delt_x > 10) OrElse (delt_y > 10) Then
          Dim chunk As New GH_LooseChunk("DragDropData")
          chunk.SetDrawingColor("Colour", Colour)
          Me.DoDragDrop(chunk.Serialize_Xml(), DragDropEffects.Copy)
        End If
      End If
    End If
  End Sub

End Class
End Namespace
