' Message types; Info to Error are 1 to 3, and the block markers are 10 and 11.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_RuntimeMessageType
  Unset = 0
  Info = 1
  Warning = 2
  [Error] = 3
  Block_Start = 10
  Block_End = 11
End Enum
End Namespace
