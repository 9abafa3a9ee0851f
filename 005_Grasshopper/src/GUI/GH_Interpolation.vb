Namespace Grasshopper.GUI
  ''' <summary>
  ''' How a GH_Animator blends from ValueA to ValueB over its run.
  ''' </summary>
  Public Enum GH_Interpolation
    None
    NearestNeighbour
    Linear
    EaseIn
    EaseOut
    EaseInAndOut
  End Enum
End Namespace
