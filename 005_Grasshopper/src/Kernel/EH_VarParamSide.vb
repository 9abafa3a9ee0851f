' Component side, Input or Output, passed to the IEH_VarParamComponent callbacks.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_VarParamSide
  Input
  Output
End Enum
End Namespace
