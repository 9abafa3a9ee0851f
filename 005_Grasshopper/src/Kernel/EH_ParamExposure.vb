' Byte-sized exposure choice: none 0, input 1, output 2, both 3.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_ParamExposure As Byte
  [none]
  [input]
  [output]
  [both]
End Enum
End Namespace
