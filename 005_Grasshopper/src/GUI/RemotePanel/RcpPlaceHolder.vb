' Fills a rectangle on the remote panel with a diagonal hatch in the normal edge and fill colours,
' adds a shadow and outlines it, while keeping the height it was created with.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.RemotePanel
  Public NotInheritable Class RcpPlaceHolder
    Inherits RcpItem

    '''<summary>Initializes a new instance of a PlaceHolder Control</summary>
    '''<param name="bounds">Location of the element on the RemotePanel</param>
    Public Sub New(bounds As Rectangle)
      Me.Bounds = bounds
      ' The height is captured once here, so later changes to Bounds leave DesiredHeight
      ' unchanged.
      _height = bounds.Height
    End Sub

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        Return _height
      End Get
    End Property
    Private _height As Integer

#Region "Render"
    Public Overrides Sub Render(G As Graphics)
      Dim brush As HatchBrush = New HatchBrush(HatchStyle.DarkDownwardDiagonal, NormalEdge, NormalFill)
      G.FillRectangle(brush, Bounds)
      ' A new brush is made on each render, so it is disposed straight after the fill.
      brush.Dispose()
      GH_GraphicsUtil.ShadowRectangle(G, Bounds, 10, 50)

      G.DrawRectangle(SystemPens.ControlText, Bounds)
    End Sub
#End Region
  End Class
End Namespace
