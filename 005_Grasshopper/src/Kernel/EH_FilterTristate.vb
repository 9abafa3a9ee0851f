' Three-way filter setting: ignore the criterion, require it, or reject it.
Imports GH_IO.Transport
Namespace Grasshopper.Kernel
Public Enum EH_FilterTristate
  DontCare
  Include
  Exclude
End Enum
End Namespace
