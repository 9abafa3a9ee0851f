' Declares the GH_SketchCloud class; this declaration adds no members of its own.
Namespace Grasshopper.Kernel.Special.SketchElements
  Public Class GH_SketchCloud

  End Class
End Namespace
