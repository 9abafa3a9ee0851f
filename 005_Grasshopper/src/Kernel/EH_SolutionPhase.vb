' Byte-sized solution phases numbered 0 to 4 in order, with Failed set apart at 10.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_SolutionPhase As Byte
  [Blank] = 0
  [Collecting] = 1
  [Collected] = 2
  [Computing] = 3
  [Computed] = 4
  [Failed] = 10
End Enum
End Namespace
