' Outline styles for a group; None is 0, so it is the default value.
Namespace Grasshopper.Kernel.Special
  Public Enum GH_GroupBorder
    None = 0
    Box = 1
    Blob = 2
    Rectangles = 3
  End Enum
End Namespace
