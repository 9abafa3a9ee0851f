' Shows a transform value in the property grid with a single read-only count property.
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports GH_IO.Serialization

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Transform
    Inherits GH_Goo(Of Transform)
#Region "UI Bindings"

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Transform)
      <Category("Properties")> _
      <Description("Number of unique partial transforms")> _
      Public ReadOnly Property Count() As Integer
        Get
          ' Always returns 16, the cell count of a 4×4 matrix, whatever transform Source holds.
          Return 4 * 4
        End Get
      End Property
    End Class


#End Region
  End Class
End Namespace
