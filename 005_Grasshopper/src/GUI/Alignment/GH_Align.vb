' Lists the alignment choices: None, four edge alignments, and vertical or horizontal centring.
Namespace Grasshopper.GUI.Alignment
Public Enum GH_Align
    None
    Left
    Right
    Top
    Bottom
    Vertical
    Horizontal
End Enum
End Namespace
