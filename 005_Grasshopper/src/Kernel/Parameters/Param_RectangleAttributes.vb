' Attributes for the rectangle parameter that keep the floating geometry behaviour and supply
' exactly one rectangle gumball. GetGumballItems builds a fresh one-item list on every call, and
' RectangleGumball passes mouse moves to its base unchanged.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_RectangleAttributes
    Inherits GH_FloatingGeometryParamAttributes(Of GH_Rectangle)

    Public Sub New(ByVal owner As Param_Rectangle)
      MyBase.New(owner)
    End Sub

    Protected Overrides Function GetGumballItems() As IEnumerable(Of ItemGumball)
      Dim retList As New List(Of ItemGumball)
      retList.Add(New RectangleGumball())
      Return retList
    End Function
    Protected Class RectangleGumball
      Inherits ItemGumball
      Public Overrides Function OnMouseMove(ByVal e As Rhino.UI.MouseCallbackEventArgs) As Boolean
        Return MyBase.OnMouseMove(e)
      End Function
    End Class
  End Class
End Namespace
