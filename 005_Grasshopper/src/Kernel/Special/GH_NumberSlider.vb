Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_NumberSlider
    Inherits GH_Param(Of GH_Number)
    Implements IGH_StateAwareObject, IRcpAwareObject, IGH_InitCodeAware
#Region " Publishing "

    ''' <summary>
    ''' Represents the slider on the remote control panel: the nickname, then the owner's slider,
    ''' whose grip is dragged as on the canvas.
    ''' </summary>
    Public Class GH_NumberSliderPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of GH_NumberSlider)

      ''' <summary>
      ''' Owner may still be Nothing later, so every override below falls back to the base item when
      ''' it is.
      ''' </summary>
      Public Sub New(ByVal owner As GH_NumberSlider)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' The 20-pixel row height is passed through UiAdjust so the panel row scales with the
          ' interface setting.
          Return Global_Proc.UiAdjust(20)
        End Get
      End Property

      ''' <summary>
      ''' The slider takes the client area right of the name's third.
      ''' </summary>
      Private ReadOnly Property SliderBounds As Rectangle
        Get
          ' The left third goes to the name. For example, a client width of 300 gives nameWidth
          ' 100, so the slider starts 100 pixels in and is 200 wide.
          Dim r As Rectangle = ClientBounds
          Dim nameWidth As Integer = r.Width \ 3
          r.X += nameWidth
          r.Width -= nameWidth
          Return r
        End Get
      End Property

      Public Overrides Sub Render(ByVal G As Graphics)
        If Owner Is Nothing Then
          MyBase.Render(G)
          Return
        End If
        Dim name As Rectangle = TextBounds
        ' The name is clipped where the slider starts so the nickname never draws under the grip.
        name.Width = SliderBounds.Left - name.Left
        Using brush As New SolidBrush(NormalEdge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, brush, CType(name, RectangleF), GH_TextRenderingConstants.NearCenter)
        End Using
        ' The owner's Slider bounds are reassigned before drawing so the slider renders in the
        ' panel layout.
        Owner.Slider.Bounds = SliderBounds
        Owner.Slider.Render(G)
      End Sub

      Public Overrides Function MouseDown(ByVal e As MouseEventArgs) As Canvas.GH_ObjectResponse
        If Owner Is Nothing Then Return MyBase.MouseDown(e)
        ' Bounds are set again before the hit test so the press is tested against the panel
        ' position.
        Owner.Slider.Bounds = SliderBounds
        If Not Owner.Slider.MouseDown(e, e.Location) Then Return MyBase.MouseDown(e)
        ' The undo record is taken only once the slider accepts the press, before any drag changes
        ' the value.
        Owner.RecordUndoEvent("Slider change")
        ' Capture keeps the following moves and the release routed to this item.
        Return Canvas.GH_ObjectResponse.Capture
      End Function
      Public Overrides Function MouseMove(ByVal e As MouseEventArgs) As Canvas.GH_ObjectResponse
        ' This move is tested against the bounds set in MouseDown.
        If Owner Is Nothing OrElse Not Owner.Slider.MouseMove(e, e.Location) Then Return MyBase.MouseMove(e)
        Return Canvas.GH_ObjectResponse.Handled
      End Function
      Public Overrides Function MouseUp(ByVal e As MouseEventArgs) As Canvas.GH_ObjectResponse
        If Owner Is Nothing OrElse Not Owner.Slider.MouseUp(e, e.Location) Then Return MyBase.MouseUp(e)
        ' Release ends the capture that MouseDown began.
        Return Canvas.GH_ObjectResponse.Release
      End Function
    End Class

#End Region
  End Class

End Namespace
