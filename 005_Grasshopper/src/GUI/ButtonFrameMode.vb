Namespace Grasshopper.GUI
  ''' <summary>
  ''' Corner rounding of a highlight box drawn around a button: the value is the corner radius.
  ''' </summary>
  Public Enum ButtonFrameMode As Integer
    None = 0
  End Enum
End Namespace
