' Names two wire directions; by default numbering, Left is 0 and Right is 1.
Namespace Grasshopper.GUI.Canvas
Public Enum GH_WireDirection
    Left
    Right
End Enum
End Namespace
