' Parameter access levels item, list and tree, numbered 0 to 2.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_ParamAccess
   item
  list
  [tree]
End Enum

End Namespace
