' Shows an image centered above a text label, stacked with a 2-pixel gap; Text and Image read and
' write the child controls directly.
Namespace Grasshopper.GUI.EtoControls
  Class IconItem
    Inherits Eto.Forms.StackLayout

    Private ReadOnly imageView As Eto.Forms.ImageView
    Private ReadOnly label As Eto.Forms.Label

    Public Property Text As String
      Get
        Return label.Text
      End Get
      Set(value As String)
        label.Text = value
      End Set
    End Property

    Public Property Image As Eto.Drawing.Image
      Get
        Return imageView.Image
      End Get
      Set(value As Eto.Drawing.Image)
        imageView.Image = value
      End Set
    End Property

    Public Sub New()
      MyBase.New()
      Spacing = 2

      imageView = New Eto.Forms.ImageView()
      HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch

      label = New Eto.Forms.Label() With {.TextAlignment = Eto.Forms.TextAlignment.Center}

      Items.Add(New Eto.Forms.StackLayoutItem(imageView, Eto.Forms.HorizontalAlignment.Center))
      ' Expanding the label lets it take the remaining height, while the stretch alignment gives
      ' it the full width for its centered text.
      Items.Add(New Eto.Forms.StackLayoutItem(label, True))
    End Sub
  End Class
End Namespace
