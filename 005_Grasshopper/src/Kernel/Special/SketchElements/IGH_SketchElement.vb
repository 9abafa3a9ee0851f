' Sketch element contract that hit-tests against a point or a box and reports its canvas bounding
' box.
Imports System.Drawing

Namespace Grasshopper.Kernel.Special.SketchElements
  Public Interface IGH_SketchElement
    Inherits IGH_InstanceDescription

    Function IsPickPoint(pt As PointF) As Boolean
    Function IsPickPoint(box As RectangleF, bCrossingBox As GH_PickBox) As Boolean
    ReadOnly Property BoundingBox As RectangleF
  End Interface
End Namespace
