Namespace Grasshopper.GUI
  ''' <summary>
  ''' When a slider shows its text input box.
  ''' </summary>
  <Flags>
  Public Enum GH_SliderInputMode
    None = 0
    OnKeyDown = 1
    OnDoubleClick = 2
    All = OnKeyDown Or OnDoubleClick
  End Enum
End Namespace
