' Identifies box borders: four corners at 0–3 and four sides at 4–7, with All (-1) and None (-2)
' as sentinels.
Namespace Grasshopper.GUI.Canvas
Public Enum GH_BorderTopology
    None = -2
    All = -1
    TopRight = 0
    TopLeft = 1
    BottomLeft = 2
    BottomRight = 3
    Top = 4
    Left = 5
    Bottom = 6
    Right = 7
End Enum
End Namespace
