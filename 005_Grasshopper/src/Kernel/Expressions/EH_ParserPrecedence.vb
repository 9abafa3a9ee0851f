' Precedence levels: Invalid -1, None 0, then Level0 to Level5 as 1 to 6.
Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Expressions

  Public Enum EH_ParserPrecedence

    Invalid = -1
    None = 0

    Level0
    Level1
    Level2
    Level3
    Level4
    Level5

  End Enum

End Namespace
