' Provides resizable canvas attributes for the value tracker object. Layout enlarges the current
' bounds to at least 50 by 20 without moving them, and Render draws a plain capsule over those
' bounds on the Objects channel, styled by the selection and lock state. A private nested helper
' fills a rectangle with a solid colour.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
    Public Class GH_ValueTrackerAttributes
        Inherits GH_ResizableAttributes(Of GH_ValueTracker)

        Public Sub New(ByVal owner As GH_ValueTracker)
            MyBase.New(owner)
        End Sub

        Protected Overrides ReadOnly Property MinimumSize As Size
            Get
                Return New Size(50, 20)
            End Get
        End Property

        Protected Overrides ReadOnly Property SizingBorders As Padding
            Get
                ' The 6-pixel padding is the band along each edge that the user drags to resize.
                Return New Padding(6)
            End Get
        End Property

        Protected Overrides Sub Layout()
            Dim rec As RectangleF = Me.Bounds
            ' Each dimension is clamped on its own, so bounds of 120 by 10 become 120 by 20 and
            ' the origin does not move.
            rec.Width = Math.Max(rec.Width, Me.MinimumSize.Width)
            rec.Height = Math.Max(rec.Height, Me.MinimumSize.Height)
            Me.Bounds = rec
        End Sub

        Public Overrides Sub ExpireLayout()
            MyBase.ExpireLayout()
        End Sub

        Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
            MyBase.PrepareForRender(canvas)
        End Sub

        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            ' Other canvas channels draw nothing for this object.
            If (channel = GH_CanvasChannel.Objects) Then
                Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Normal)
                capsule.Render(graphics, Me.Selected, Me.Owner.Locked, False)
                ' The capsule is created on every pass and disposed right after it is drawn.
                capsule.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Its single method fills a rectangle in the given colour.
        ''' </summary>
        Private Class GraphEdges
            Public Sub RenderRegion(ByVal G As Graphics, ByVal rec As Rectangle, ByVal col As Color)
                ' The Using block disposes the brush even if the fill throws.
                Using brush As New SolidBrush(col)
                    G.FillRectangle(brush, rec)
                End Using
            End Sub
        End Class
    End Class
End Namespace
