Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_ParamViewerAttributes
    Inherits GH_ResizableAttributes(Of GH_ParamViewer)

#Region " Data Members "
    Private m_grip_rec As Rectangle
    Protected render_box As GH_Capsule
    Protected path_stack As String
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The box starts as 200 by 100 at the origin; Layout moves it to Pivot and enforces a
    ''' minimum size.
    ''' </summary>
    Public Sub New(ByVal nOwner As GH_ParamViewer)
      MyBase.New(nOwner)
      Bounds = New Rectangle(0, 0, 200, 100)
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "Param Viewer"
      End Get
    End Property
    ''' <summary>
    ''' The box is never smaller than 60 by 40, so a smaller stored size grows to that minimum.
    ''' </summary>
    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(60, 40)
      End Get
    End Property
#End Region

#Region " Layout Methods "
    Protected Overrides Sub Layout()
      ' The stored size is kept across layouts, so only the position follows Pivot.
      MyBase.Layout()
      Bounds = GH_Convert.ToRectangle(Bounds)
      ContentBox = Bounds
    End Sub
    ''' <summary>
    ''' Dropping the cached box and text makes the next render rebuild them against the
    ''' current bounds and source text.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      If render_box IsNot Nothing Then render_box.Dispose()
      render_box = Nothing
      path_stack = Nothing
    End Sub
    ''' <summary>
    ''' Called while a wire is dragged onto the viewer: the box and its text follow the new source.
    ''' </summary>
    Public Sub AdjustLayout()
      ExpireLayout()
      PerformLayout()
    End Sub
    Public ReadOnly Property StringContentRec() As Rectangle
      Get
        Dim rec As Rectangle = GH_Convert.ToRectangle(Me.ContentBox)
        ' This leaves an 8 px margin on each side for the scroll bar. For example, a 200 by 100
        ' content box gives a 184 by 98 text area.
        rec.Inflate(-8, -1)
        Return rec
      End Get
    End Property
    Public ReadOnly Property ScrollBarRec() As Rectangle
      Get
        Dim rec As Rectangle = GH_Convert.ToRectangle(Me.ContentBox)
        rec.Inflate(-1, -1)
        ' This gives an 8 px strip at the right edge inside a 1 px inset. For example, with X = 0
        ' and Width = 200, the strip runs from X = 191 to 199.
        rec.X = rec.Right - 8
        rec.Width = 8
        Return rec
      End Get
    End Property
    Public ReadOnly Property ScrollGripRec() As Rectangle
      Get
        Return m_grip_rec
      End Get
    End Property
#End Region

#Region " Render Methods "
    Protected Overrides Sub PrepareForRender(ByVal iCanvas As GH_Canvas)
      ' The box is built once and reused until ExpireLayout clears it.
      If render_box Is Nothing Then
        render_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.White, 8, 3)
        render_box.AddInputGrip(InputGrip.Y)
        render_box.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render(ByVal iCanvas As GH_Canvas, ByVal graphics As Graphics, ByVal iChannel As GH_CanvasChannel)
      ' Connections go in the wire channel so the wires sit beneath the box drawn in the Objects
      ' channel.
      If iChannel = GH_CanvasChannel.Wires Then
        Me.RenderIncomingWires(iCanvas.Painter, Owner.Sources, Owner.WireDisplay)
      ElseIf iChannel = GH_CanvasChannel.Objects Then
        render_box.Render(graphics, Me.Selected, Owner.Locked, False)
        If Owner.DisplayGraph AndAlso Owner.GraphicTree IsNot Nothing Then
          Me.RenderTree(iCanvas)
        Else
          Me.RenderPaths(iCanvas)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Draws the branching graph of the source paths, rooted at the bottom middle of the box.
    ''' </summary>
    Protected Sub RenderTree(ByVal iCanvas As GH_Canvas)
      Dim args As GH_GraphicTreeDisplayArgs = Owner.GraphicTreeArgs
      Dim rec As Rectangle = Me.StringContentRec
      args.SetupViewport(iCanvas.Viewport)
      args.origin = New PointF(rec.X + 0.5F * rec.Width, rec.Bottom - 4)
      args.radius = Math.Max(1.0F, Math.Min(0.5F * rec.Width, rec.Height - 8))

      iCanvas.Graphics.SetClip(Me.ContentBox)
      Owner.GraphicTree.RenderWires_Schematic(iCanvas.Graphics, args)
      Owner.GraphicTree.RenderNodes(iCanvas.Graphics, args)
      iCanvas.Graphics.ResetClip()
    End Sub

    Protected Sub RenderPaths(ByVal iCanvas As GH_Canvas)
      iCanvas.SetSmartTextRenderingHint()

      Dim toptext As String = String.Empty
      ' Zero sources and more than one source each get a fixed message; only a single source shows
      ' its topology.
      If Owner.SourceCount = 0 Then
        toptext = "No source parameter"
      ElseIf Owner.SourceCount = 1 Then
        toptext = Owner.Sources(0).VolatileData.TopologyDescription
      Else
        toptext = "Param viewers can only be connected to a single source!"
      End If
      ' The text is captured only when it is first drawn, so it stays as shown until ExpireLayout
      ' clears it.
      If path_stack Is Nothing Then path_stack = toptext

      ' Clipping keeps scrolled text and the bar inside the content box; the clip must be reset
      ' afterwards for later drawing.
      iCanvas.Graphics.SetClip(Me.ContentBox)

      ' The text scrolls by the owner's ratio over the part that does not fit the box.
      Dim content As Rectangle = Me.StringContentRec
      Dim size As SizeF = GH_FontServer.MeasureString(path_stack, GH_FontServer.MonospacedSmall, content.Width)
      Dim overflow As Single = Math.Max(0.0F, size.Height - content.Height)
      Dim top As Single = content.Y - CSng(Owner.ScrollRatio) * overflow
      If overflow > 0.0F Then
        Dim bar As Rectangle = Me.ScrollBarRec
        Dim grip_height As Integer = Math.Max(8, CInt(bar.Height * content.Height / size.Height))
        m_grip_rec = New Rectangle(bar.X, bar.Y + CInt((bar.Height - grip_height) * Owner.ScrollRatio), bar.Width, grip_height)
        iCanvas.Graphics.FillRectangle(Brushes.Silver, m_grip_rec)
      Else
        m_grip_rec = Rectangle.Empty
      End If
      Using format As New StringFormat() With {.Alignment = StringAlignment.Center}
        iCanvas.Graphics.DrawString(path_stack, GH_FontServer.MonospacedSmall, Brushes.Black, New RectangleF(content.X, top, content.Width, size.Height), format)
      End Using

      iCanvas.Graphics.ResetClip()
    End Sub
#End Region

  End Class

End Namespace
