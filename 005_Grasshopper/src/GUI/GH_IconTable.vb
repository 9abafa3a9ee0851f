Namespace Grasshopper.GUI
  ''' <summary>
  ''' Icon images prepared for fast drawing on the canvas.
  ''' </summary>
  Public NotInheritable Class GH_IconTable
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A copy of the image in the premultiplied 32-bit ARGB format, the one GDI+ draws fastest.
    ''' Nothing gives Nothing.
    ''' </summary>
    Public Shared Function To32BppPArgb(ByVal image As Image) As Bitmap
      If image Is Nothing Then Return Nothing
      Dim bitmap As New Bitmap(image.Width, image.Height, Imaging.PixelFormat.Format32bppPArgb)
      Using g As Graphics = Graphics.FromImage(bitmap)
        g.Clear(Color.Transparent)
        g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height))
      End Using
      Return bitmap
    End Function
  End Class
End Namespace
