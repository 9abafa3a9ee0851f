' Attributes for a cluster input hook, which has only an output grip, 13 below the pivot. The
' Wires channel draws a pink capsule over the hook box. The Objects channel, when zoomed in beyond
' 0.5, draws the hook shape in the selected or standard palette and writes the nickname in white.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports Grasshopper.GUI
Imports System.Drawing.Text

Namespace Grasshopper.Kernel.Special

  Public Class GH_ClusterInputHookAttributes
    Inherits GH_ClusterHookAttributes(Of GH_ClusterInputHook)

    Public Sub New(ByVal owner As GH_ClusterInputHook)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property OutputGrip As PointF
      Get
        ' The grip sits 13 units straight below the pivot.
        Return New PointF(m_pivot.X, m_pivot.Y + 13.0)
      End Get
    End Property

    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(canvasPoint, e)
      e.Description += Me.Owner.Params.D
    End Sub
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then
        MyBase.RenderCapsule(graphics, m_bounds, Owner.Color, GH_Palette.Pink, False, True, False, False)
      ElseIf channel = GH_CanvasChannel.Objects Then
        If canvas.Zoom > 0.5F Then
          Dim st As GH_PaletteStyle = GH_Skin.palette_normal_standard
          ' Selection switches the palette to the selected style; otherwise the standard style
          ' stays.
          Select Case Me.Owner.GetSelected
            Case True
              st = GH_Skin.palette_normal_selected
          End Select
          MyBase.RenderHookShape(graphics, canvas.Zoom, m_bounds, st)
          Using sf As New StringFormat()
            With sf
              .Alignment = StringAlignment.Center
            End With

            ' The nickname is centred horizontally and placed 5% of the box height below its top,
            ' rendered with a 96 DPI adjustment.
            GH_GraphicsUtil.RenderTextWithDPIAdjustment(graphics, 96, Me.Owner.NickName, GH_FontServer.Standard, Color.White, New PointF(m_bounds.X + m_bounds.Width * 0.5F, m_bounds.Y + m_bounds.Height * 0.05F))
          End Using
        End If
      End If
    End Sub
  End Class
End Namespace
