' Which side of a gradient grip applies: either, left or right.
Namespace Grasshopper.Kernel.Gradient
  Public Enum GH_GradientGripSide
    either = 0
    left
    right
  End Enum

End Namespace
