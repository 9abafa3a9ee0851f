Imports Grasshopper.Kernel.Attributes

Namespace ArrayComponents
  ''' <summary>
  ''' The canvas attributes of Sort List: the standard component layout and drawing.
  ''' </summary>
  Public Class Component_SortListAttributes
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As Component_SortList)
      MyBase.New(owner)
    End Sub
  End Class
End Namespace
