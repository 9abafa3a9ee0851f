Namespace Grasshopper.GUI.Ribbon
  ''' <summary>
  ''' The box model of the ribbon parts: Region is the outer box, the content region lies inside
  ''' the margin and the client region inside the padding as well.
  ''' </summary>
  Public MustInherit Class GH_RibbonContentBase
    Public Region As Rectangle
    Public Property Visible As Boolean
    Public Property Padding As Padding
    Public Property Margin As Padding

    Public Overridable Function Contains(ByVal pt As Point) As Boolean
      Return ContentRegion.Contains(pt)
    End Function

    Public Property ContentRegion As Rectangle
      Get
        Return Rectangle.FromLTRB(Region.Left + Margin.Left, Region.Top + Margin.Top, Region.Right - Margin.Right, Region.Bottom - Margin.Bottom)
      End Get
      Set(ByVal value As Rectangle)
        ' Region grows outward by the margin, so reading ContentRegion back gives the value set.
        Region = Rectangle.FromLTRB(value.Left - Margin.Left, value.Top - Margin.Top, value.Right + Margin.Right, value.Bottom + Margin.Bottom)
      End Set
    End Property

    Public Property ClientRegion As Rectangle
      Get
        Return Rectangle.FromLTRB(Region.Left + Margin.Left + Padding.Left, Region.Top + Margin.Top + Padding.Top, Region.Right - Margin.Right - Padding.Right, Region.Bottom - Margin.Bottom - Padding.Bottom)
      End Get
      Set(ByVal value As Rectangle)
        Region = Rectangle.FromLTRB(value.Left - Margin.Left - Padding.Left, value.Top - Margin.Top - Padding.Top, value.Right + Margin.Right + Padding.Right, value.Bottom + Margin.Bottom + Padding.Bottom)
      End Set
    End Property

    Public MustOverride Sub PerformLayout()
  End Class
End Namespace
