Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' A line of text the user places between the items of a group.
  ''' </summary>
  Public NotInheritable Class RcpLabelItem
    Inherits RcpItem

    Public Sub New(text As String)
      ' The text is stored as given.
      _text = text
    End Sub

    Public Property Text As String
      Get
        Return _text
      End Get
      Set(value As String)
        _text = value
      End Set
    End Property
    Private _text As String

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        ' The height is fixed whatever the text, so long text is clipped or wrapped within the
        ' bounds.
        Return UiAdjust(20)
      End Get
    End Property

    Public Overrides Sub Render(graphics As Graphics)
      ' The text is drawn in the NormalEdge colour across the whole item bounds, and the brush is
      ' disposed after use.
      Dim brush As New SolidBrush(NormalEdge)
      graphics.DrawString(_text, GH_FontServer.StandardBold, brush, Bounds, GH_TextRenderingConstants.NearCenter)
      brush.Dispose()
    End Sub
  End Class
End Namespace
