' Chooses primary, secondary or both conversions, stored in one byte.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

  Public Enum EH_Conversion As Byte
    Primary
    Secondary
    Both
  End Enum

End Namespace
