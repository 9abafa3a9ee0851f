Namespace Grasshopper.GUI.Base
  ''' <summary>How a slider draws its grip.</summary>
  Public Enum GH_SliderGripDisplay
    None = 0
    Shape = 1
    Numeric = 2
    ShapeAndText = 3
  End Enum
End Namespace
