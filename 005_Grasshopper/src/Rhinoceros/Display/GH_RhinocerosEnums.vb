Namespace Grasshopper.Rhinoceros.Display
  Friend Enum DisplayScalingStyle
    Drafting = 0
    Model = 1
    ' Hatches name the drafting (page) scale Page.
    Page = 0
  End Enum
End Namespace

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' None is 0, so an unset slot has no type.
  ''' </summary>
  Public Enum SlotType
    None = 0
    Number = 1
    Color = 2
  End Enum
End Namespace
