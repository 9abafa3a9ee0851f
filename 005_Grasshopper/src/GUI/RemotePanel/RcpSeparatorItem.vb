Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' A horizontal line between the items of a group.
  ''' </summary>
  Public NotInheritable Class RcpSeparatorItem
    Inherits RcpItem

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        ' A small fixed gap, scaled by UiAdjust like other sizes.
        Return UiAdjust(8)
      End Get
    End Property

    Public Overrides Sub Render(graphics As Graphics)
      ' The line sits at the vertical middle of the bounds and is inset by 4 scaled units at each
      ' end.
      Dim y As Int32 = Bounds.Y + Bounds.Height \ 2
      Dim pen As New Pen(NormalEdge)
      graphics.DrawLine(pen, Bounds.Left + UiAdjust(4), y, Bounds.Right - UiAdjust(4), y)
      pen.Dispose()
    End Sub
  End Class
End Namespace
