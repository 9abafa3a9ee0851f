' Gives the dimension getter class a public constructor that takes no arguments and does nothing.
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input

Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters

  Friend Class GH_DimensionGetter
    Public Sub New()
    End Sub


  End Class

End Namespace
