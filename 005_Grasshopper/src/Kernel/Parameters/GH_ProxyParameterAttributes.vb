' Lays out a proxy parameter as a fixed 28 by 28 box centred on its pivot. Icon, body, tree and
' grip geometry are derived from that box. Layout writes every field and Bounds from the current
' Pivot, so the fields are only meaningful after Layout has run. Both grip flags report False,
' while OutputGrip still exposes the computed right grip. Render only saves and restores the
' smoothing mode and draws nothing itself.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Orientation = Grasshopper.GUI.GH_ObjectOrientation


Namespace Grasshopper.Kernel.Parameters
  Public Class GH_ProxyParameterAttributes
    Inherits GH_Attributes(Of GH_ProxyParameter)

    Public Sub New(ByVal owner As GH_ProxyParameter)
      MyBase.New(owner)
    End Sub

#Region "Members"

    Const WireBlockSpan As Integer = 10

    Private m_pivot_main As PointF

    Private m_box_main As Rectangle
    Private m_box_icon As Rectangle
    Private m_box_body As Rectangle
    Private m_box_tree As Rectangle

    Private m_left_grip As PointF
    Private m_right_grip As PointF

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Returns the point computed by Layout, and a default PointF before Layout has run.
    ''' </summary>
    Public Overrides ReadOnly Property OutputGrip() As PointF
      Get
        Return m_right_grip
      End Get
    End Property

#End Region

#Region "Layout"

    Protected Overrides Sub Layout()
      Dim height As Integer = 28
      Dim width As Integer = 28

      Dim pvt As PointF = Pivot
      ' Example: a pivot at (100, 50) gives a box from (86, 36) to (114, 64), because half of 28
      ' is subtracted on each axis.
      Dim box As New RectangleF(pvt.X - (width / 2), pvt.Y - (height / 2), width, height)
      ' Rounding snaps a fractional pivot to whole pixels, so these integer boxes can sit up to
      ' half a pixel away from Bounds.
      Dim boxmain As Rectangle = Rectangle.Round(box)

      m_pivot_main = pvt

      m_box_main = boxmain

      m_box_icon = boxmain
      ' The icon is a square as wide as the box is tall. With both sides at 28 it covers the whole
      ' main box.
      m_box_icon.Width = height
      m_box_icon.Height = height

      m_box_body = boxmain
      m_box_body.X = boxmain.X + height + 1
      ' The body starts one pixel right of the icon and is narrowed by the same 29 pixels, so its
      ' right edge stays on the main box's right edge.
      m_box_body.Width -= (height + 1)

      m_box_tree = boxmain
      m_box_tree.X = boxmain.X + height + 1
      ' The tree strip sits one pixel below the main box and is 10 pixels tall. It is narrowed by
      ' 28 rather than 29, so its right edge lies one pixel past the main box.
      m_box_tree.Y = boxmain.Bottom + 1
      m_box_tree.Width -= height
      m_box_tree.Height = 10

      ' Grips sit at mid-height on the left and right edges. For the box (86, 36) to (114, 64)
      ' they are (86, 50) and (114, 50).
      m_left_grip = New PointF(boxmain.Left, boxmain.Top + (boxmain.Height / 2))
      m_right_grip = New PointF(boxmain.Right, boxmain.Top + (boxmain.Height / 2))

      ' Bounds takes the unrounded RectangleF, whereas the stored rectangles use the rounded copy.
      Bounds = box
    End Sub

#End Region


    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)


      ' The original smoothing mode is captured and written back, so the Graphics object leaves
      ' this method in the state it arrived in.
      Dim old_smoothing As Drawing2D.SmoothingMode = graphics.SmoothingMode
      graphics.SmoothingMode = Drawing2D.SmoothingMode.None
      graphics.SmoothingMode = old_smoothing

    End Sub

  End Class
End Namespace
