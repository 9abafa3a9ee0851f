Namespace Grasshopper.GUI.Base
  ''' <summary>How a slider draws its ticks.</summary>
  Public Enum GH_SliderTickDisplay
    None = 0
    Simple = 1
    Etched = 2
  End Enum
End Namespace
