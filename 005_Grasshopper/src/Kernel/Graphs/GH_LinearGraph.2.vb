' Exposes a linear graph's slope and intercept as property-grid entries under "Equation". Each
' getter and setter passes straight through to MyCast with no value held in the proxy, so edits
' reach the graph object directly.
Imports Grasshopper.Kernel.GH_DocumentObject
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Rhino.Geometry
Imports System
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Graphs
Imports GH_IO
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Graphs
  Partial Public Class GH_LinearGraph
    Inherits GH_AbstractGraph
    Public Class GH_LinearGraphProxy
      Inherits GH_GraphProxyObject(Of GH_LinearGraph)
      Public Sub New()
        MyBase.New()
      End Sub
      <Description("The slope (or gradient) of the equation"), Category("Equation")>
      Public Property Slope As Double
        Get
          Return MyCast.Slope
        End Get
        Set(value As Double)
          MyCast.Slope = value
        End Set
      End Property
      <Description("The y-intercept of the equation"), Category("Equation")>
      Public Property Intercept As Double
        Get
          Return MyCast.Intercept
        End Get
        Set(value As Double)
          MyCast.Intercept = value
        End Set
      End Property

    End Class
  End Class
End Namespace
