' Defines a box colour palette, from neutral to error and highlight tones, plus horizontal or
' vertical text orientation.
Namespace Grasshopper.GUI.Canvas
Public Enum EH_Box_Palette
    Black
    White
    Message
    Info
    Warning
    [Error]
    Highlight
End Enum

Public Enum EH_Box_TextOrientation
    Horizontal
    Vertical
End Enum
End Namespace
