Namespace Grasshopper.GUI
  ''' <summary>
  ''' Splash window shown while the component libraries load.
  ''' </summary>
  Public Class GH_Banner
    Inherits Windows.Forms.Form

    Public Sub New()
      FormBorderStyle = Windows.Forms.FormBorderStyle.None
      ShowInTaskbar = False
      StartPosition = Windows.Forms.FormStartPosition.Manual
      Size = New Drawing.Size(480, 280)
      BackColor = Drawing.Color.White
    End Sub

    ''' <summary>Whether the icons of the loaded libraries are drawn on the banner.</summary>
    Public Property ShowLibraryIcons As Boolean = True
  End Class
End Namespace
