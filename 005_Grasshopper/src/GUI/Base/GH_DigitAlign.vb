Namespace Grasshopper.GUI.Base
  ''' <summary>How the digits of a digit scroller sit in its box.</summary>
  Public Enum GH_DigitAlign
    Left = 0
    Right = 1
    Justify = 2
    ''' <summary>Digits on the far side, as Right.</summary>
    Far = 3
  End Enum
End Namespace
