Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' The colour sets a capsule can be drawn in. Each one picks a style from the skin.
  ''' </summary>
  Public Enum GH_Palette
    Normal = 0
    Hidden = 1
    Warning = 2
    [Error] = 3
    Black = 4
    White = 5
    Grey = 6
    Pink = 7
    Blue = 8
    Transparent = 9
  End Enum
End Namespace
