' Provides resizable canvas attributes for the path mapper object. Layout only enforces a minimum
' size of 50 by 20 on the current bounds. Render draws a plain capsule over the bounds on the
' Objects channel, styled by the selection and lock state.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing

Namespace Grasshopper.Kernel.Special
  Public Class GH_PathMapperAttributes
    Inherits GH_ResizableAttributes(Of GH_PathMapper)

    Public Sub New(ByVal owner As GH_PathMapper)
      MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(50, 20)
      End Get
    End Property

    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        ' A 6-pixel band on each side of the box acts as the grip for resizing.
        Return New Padding(6)
      End Get
    End Property

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
    End Sub

    Protected Overrides Sub Layout()
      Dim rec As RectangleF = Me.Bounds
      ' Clamps each side on its own while keeping the position, so bounds of 30 by 40 become 50 by
      ' 40.
      rec.Width = Math.Max(rec.Width, Me.MinimumSize.Width)
      rec.Height = Math.Max(rec.Height, Me.MinimumSize.Height)
      Me.Bounds = rec
    End Sub

    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
      MyBase.PrepareForRender(canvas)
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If (channel = GH_CanvasChannel.Objects) Then
        ' A new capsule is built for every render pass, so it picks up the current Bounds after
        ' any resize.
        Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Normal)
        capsule.Render(graphics, Me.Selected, Me.Owner.Locked, False)
        ' The capsule is disposed here because it is created again on every pass.
        capsule.Dispose()
      End If
    End Sub
  End Class
End Namespace
