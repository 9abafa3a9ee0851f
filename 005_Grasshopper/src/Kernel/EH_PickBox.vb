' Rectangle pick methods, Window or Crossing, passed to IEH_Attributes.IsPickPoint.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_PickBox
  Window
  Crossing
End Enum
End Namespace
