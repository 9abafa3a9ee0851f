' Byte-sized levels passed to AddRuntimeMessage: Blank, Warning and Error.
Imports GH_IO.Transport
Namespace Grasshopper.Kernel
Public Enum EH_RuntimeMessageLevel As Byte
  Blank = 0
  Warning = 1
  [Error] = 2
End Enum
End Namespace
