' Declares viewport goo that exposes a viewport id and name, both hidden from property browsers.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display
  Public Interface IGH_ModelViewport : Inherits IGH_Goo

    <System.ComponentModel.Browsable(False)>
    ReadOnly Property ViewportId As Guid

    <System.ComponentModel.Browsable(False)>
    ReadOnly Property ViewportName As String
  End Interface
End Namespace
