' Byte-sized object states; All is &HFF, 255, well above Referenced's 2.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

  Public Enum EH_DefinitionObjectState As Byte
    Unknown = 0
    Normal = 1
    Referenced = 2

    [All] = &HFF
  End Enum

End Namespace
