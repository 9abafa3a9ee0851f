' Exposes a linear graph's slope and y-intercept as editable, categorised properties for a
' property grid. Getters read straight from the graph, and each setter writes the new value,
' expires the graph's preview, raises the graph-changed notification and then redraws the canvas,
' so one edit updates both the stored equation and what is shown.
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Palette
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Namespace Grasshopper.Kernel.Graphs
  Partial Public Class GH_LinearGraph
    Inherits GH_AbstractGraph

#Region "Proxy Object"

    Public Class GH_LinearGraphProxy
      Inherits GH_GraphProxyObject(Of GH_LinearGraph)

      Sub New()
        MyBase.New()
      End Sub

      <Category("Equation"), Description("The slope (or gradient) of the equation")>
      Public Property Slope() As Double
        Get
          Return Source.Slope
        End Get
        Set(ByVal value As Double)
          ' The value is stored before the preview is expired and listeners are notified, so
          ' anything reacting to the change already sees the new slope.
          Source.Slope = value
          Source.ExpirePreview(True)
          Source.OnGraphChanged()
          Instances.RedrawCanvas()
        End Set
      End Property
      <Category("Equation"), Description("The y-intercept of the equation")>
      Public Property Intercept() As Double
        Get
          Return Source.Intercept
        End Get
        Set(ByVal value As Double)
          Source.Intercept = value
          Source.ExpirePreview(True)
          Source.OnGraphChanged()
          Instances.RedrawCanvas()
        End Set
      End Property
    End Class
#End Region

  End Class
End Namespace
