' Enumerates pattern kinds; None is -1, and AnyDigit and WildCard start at 10.
Namespace Grasshopper.Kernel.Data

  Public Enum EH_PatternType As Integer
    None = -1

    Number = 0
    Range = 1
    Group = 2

    AnyDigit = 10
    WildCard = 11
  End Enum

End Namespace
