Namespace Grasshopper.GUI.Canvas
  ''' <summary>What a canvas is drawing for: the screen, a thumbnail, a hosted control or an export.</summary>
  Public Enum GH_CanvasMode
    Draw = 0
    Thumbnail = 1
    Control = 2
    Export = 3
  End Enum
End Namespace
