Namespace Grasshopper.GUI.Base
  ''' <summary>The kind of numbers a slider gives.</summary>
  Public Enum GH_SliderAccuracy
    Float = 0
    [Integer] = 1
    Even = 2
    Odd = 3
  End Enum
End Namespace
