' Severity levels for runtime messages, from Unset through Info, Warning and Error.
Namespace Grasshopper.Kernel

  Public Enum GH_RuntimeMessageType
    Unset = 0
    Info = 1
    Warning = 2
    [Error] = 3
  End Enum

End Namespace
