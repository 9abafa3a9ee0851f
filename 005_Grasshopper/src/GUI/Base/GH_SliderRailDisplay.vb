Namespace Grasshopper.GUI.Base
  ''' <summary>How a slider draws its rail.</summary>
  Public Enum GH_SliderRailDisplay
    None = 0
    Simple = 1
    Etched = 2
    Filled = 3
  End Enum
End Namespace
