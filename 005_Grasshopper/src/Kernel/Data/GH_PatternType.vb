' Kinds of pattern token; None is -1, and the values 3 through 9 are not assigned.
Namespace Grasshopper.Kernel.Data
  Public Enum GH_PatternType
    None = -1
    Number = 0
    Range = 1
    Group = 2

    AnyDigit = 10
    WildCard = 11
  End Enum
End Namespace
