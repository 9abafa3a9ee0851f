' Draws a colour swatch as a 32 by 16 box: a shadow on the Wires channel, and on the Objects
' channel black fill, the owner's colour in an inner rectangle, and an edge from the Black or Grey
' palette. A ghost icon is overlaid when the owner is hidden or its colour is dark. Layout
' computes the two rectangles that Render reads. A left mouse-up toggles Hidden for
' preview-capable owners.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Parameters
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging


Namespace Grasshopper.Kernel.Special


  Public Class GH_ColourSwatchAttributes
    Inherits GH_Attributes(Of GH_ColourSwatch)
#Region " Members "

    ''' <summary>
    ''' Outer and inner swatch rectangles, set by Layout and used by Render.
    ''' </summary>
    Private rec_colour_outer As RectangleF
    Private rec_colour_inner As RectangleF

#End Region

    Public Sub New(ByVal owner As GH_ColourSwatch)
      MyBase.New(owner)
    End Sub

#Region " Methods "

    Protected Overrides Sub Layout()

      Dim outer As RectangleF = New RectangleF(m_pivot, New SizeF(32, 16))
      Dim inner As RectangleF = outer

      ' Shrinking by a third of each size on every side turns 32 by 16 into about 10.7 by 5.3. The
      ' result is then nudged 1 right and 1 down and kept at least 2 high.
      inner.Inflate(-outer.Width * 0.333F, -outer.Height * 0.333F)
      inner.Offset(1.0F, 1.0F)
      inner.Height = Math.Max(2.0F, inner.Height)

      rec_colour_outer = outer
      rec_colour_inner = inner

      ' The pick and layout bounds equal the outer swatch box.
      m_bounds = outer

    End Sub

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)


      If channel = GH_CanvasChannel.Wires Then
        GH_GraphicsUtil.ShadowRectangle(graphics, Rectangle.Round(rec_colour_outer))
      ElseIf channel = GH_CanvasChannel.Objects Then


        ' Black goes under the colour, so translucent colours are shown over black.
        graphics.FillRectangle(Brushes.Black, rec_colour_outer)

        Using Color As New SolidBrush(Owner.Value)
          graphics.FillRectangle(Color, rec_colour_inner)
        End Using

        Dim pal As GH_Palette = GH_Palette.Black
        If Owner.Hidden Then pal = GH_Palette.Grey

        Dim style As GH_PaletteStyle = GH_Skin.GetPalette(pal)

        Using edge As New Pen(style.Edge)
          graphics.DrawRectangle(edge, rec_colour_outer.X, rec_colour_outer.Y, rec_colour_outer.Width, rec_colour_outer.Height)
        End Using

        ' And binds tighter than OrElse, so the icon shows when the owner is hidden, or when all
        ' three channels are below 64: (10, 20, 30) shows it, (10, 20, 200) does not.
        If Owner.Hidden OrElse Owner.Value.R < 64 AndAlso Owner.Value.G < 64 AndAlso Owner.Value.B < 64 Then
          Dim element As GH_CapsuleElementIcon = GH_CapsuleElementIcon.GhostIcon

          Dim maxw As Single = 16.0F
          Dim maxh As Single = 8.0F
          Dim maxd As Single = 10.0F
          ' The smallest of 16, 8 and 10 is 8, so the icon box is 16 by 16, centred on the swatch.
          Dim maxei As Single = Math.Min(maxw, Math.Min(maxh, maxd))

          Dim icox As Single = (rec_colour_outer.Left + rec_colour_outer.Right) * 0.5F
          Dim icoy As Single = (rec_colour_outer.Top + rec_colour_outer.Bottom) * 0.5F
          Dim eico As RectangleF = New RectangleF(icox - maxei, icoy - maxei, 2 * maxei, 2 * maxei)

          element.RenderIcon(graphics, eico, GH_IconMatch.State, style)

        End If

      End If

    End Sub

#End Region

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      Dim swatch As GH_ColourSwatch = Me.Owner
      If swatch Is Nothing Then Return GH_ObjectResponse.Ignore
      ' The right button goes on to the canvas, which opens the swatch's menu.
      If e.Button <> Windows.Forms.MouseButtons.Left Then Return MyBase.RespondToMouseUp(sender, e)
      ' A left click toggles preview visibility only for preview-capable owners, and is always
      ' released.
      If swatch.IsPreviewCapable Then swatch.Hidden = Not swatch.Hidden
      Return GH_ObjectResponse.Release

    End Function

  End Class

End Namespace
