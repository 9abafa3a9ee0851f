Namespace Grasshopper.GUI.Canvas
  ''' <summary>How text is laid out inside a capsule.</summary>
  Public Enum GH_Orientation
    horizontal_center = 0
    vertical_center = 1
  End Enum
End Namespace
