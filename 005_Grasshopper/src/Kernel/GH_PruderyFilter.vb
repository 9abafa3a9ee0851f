' Filter levels from None to Total; Unset (-1) means no level was chosen.
Namespace Grasshopper.GUI
  Public Enum GH_PruderyFilter
    Unset = -1
    None
    Low
    Medium
    High
    Total
  End Enum

End Namespace
