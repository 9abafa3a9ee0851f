Namespace Grasshopper.GUI
  ''' <summary>
  ''' Shows an icon and lets the user replace it by dropping an image file on it.
  ''' </summary>
  Public Class GH_IconPicker
    Inherits UserControl

    Private m_icon As Bitmap

    Public Event IconChanged As EventHandler

    Public Property Icon As Bitmap
      Get
        Return m_icon
      End Get
      Set(value As Bitmap)
        m_icon = value
        Invalidate()
        RaiseEvent IconChanged(Me, EventArgs.Empty)
      End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      If m_icon Is Nothing Then Return
      Dim x As Integer = (ClientSize.Width - m_icon.Width) \ 2
      Dim y As Integer = (ClientSize.Height - m_icon.Height) \ 2
      e.Graphics.DrawImage(m_icon, x, y, m_icon.Width, m_icon.Height)
    End Sub

    Protected Overrides Sub OnDragEnter(e As DragEventArgs)
      MyBase.OnDragEnter(e)
      If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Protected Overrides Sub OnDragDrop(e As DragEventArgs)
      MyBase.OnDragDrop(e)
      Dim files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
      If files Is Nothing OrElse files.Length = 0 Then Return
      Try
        Using image As Image = image.FromFile(files(0))
          Icon = New Bitmap(image, 24, 24)
        End Using
      Catch ex As OutOfMemoryException
        ' Not an image file; the icon stays as it was.
      End Try
    End Sub
  End Class
End Namespace
