' Gives a transform value a property-grid view with one read-only entry, which counts its unique
' partial transforms by reading Owner.CompoundTransforms. The proxy is built around its owning
' GH_Transform, which is passed to the base constructor.
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display
Imports GH_IO
Imports GH_IO.Serialization
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Transform
    Inherits GH_Goo(Of Transform)

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Transform)

      Public Sub New(ByVal owner As GH_Transform)
        MyBase.New(owner)
      End Sub

      <Description("Number of unique partial transforms"), Category("Properties")>
      ReadOnly Property Count() As Integer
        Get
          Return Owner.CompoundTransforms.Count
        End Get
      End Property

    End Class
  End Class

End Namespace
