' Draws a fixed-height remote panel item that stands for an instance known only by its Guid, as a
' dark red box with a centred bold "Missing" label.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  Public NotInheritable Class RcpDeadItem
    Inherits RcpItem

    Public Sub New(id As Guid)
      _id = id
    End Sub

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        Return UiAdjust(24)
      End Get
    End Property
    Public Overrides ReadOnly Property OwnerInstanceId As Guid
      Get
        ' Returns the Guid given to the constructor, which is the only link to the instance.
        Return _id
      End Get
    End Property
    Private _id As Guid

    Public Overrides Sub Render(graphics As Graphics)
      graphics.FillRectangle(Brushes.DarkRed, Bounds)
      graphics.DrawString("Missing", GH_FontServer.StandardBold, Brushes.White, Bounds, GH_TextRenderingConstants.CenterCenter)
      graphics.DrawRectangle(Pens.Black, Bounds)
    End Sub

  End Class
End Namespace
