' Byte-backed flags in which both (3) equals input (1) Or output (2).
Namespace Grasshopper.Kernel

  Public Enum GH_ParamExposure As Byte
    none = 0
    input = 1
    output = 2
    both = 3
  End Enum

End Namespace
