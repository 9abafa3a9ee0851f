' Grip side choice: either 0, left 1, right 2.
Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Gradient

  Public Enum EH_GradientGripSide
    either = 0
    left = 1
    right = 2
  End Enum

End Namespace
