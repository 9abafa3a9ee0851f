' Lists the distribution choices: None, Vertical or Horizontal.
Namespace Grasshopper.GUI.Alignment
Public Enum GH_Distribute
    None
    Vertical
    Horizontal
End Enum
End Namespace
