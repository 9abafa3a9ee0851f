' Lists the four front-to-back ordering moves an arrange can take.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel

  Public Enum EH_ArrangeMotion
    [BringToFront]
    [BringForwards]
    [SendToBack]
    [SendBackwards]
  End Enum

End Namespace
