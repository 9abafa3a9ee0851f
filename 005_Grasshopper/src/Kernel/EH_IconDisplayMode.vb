' Icon display mode choice: default 0, icon 1, name 2.
Namespace Grasshopper.Kernel
Public Enum EH_IconDisplayMode
  [default] = 0
  icon = 1
  name = 2
End Enum
End Namespace
