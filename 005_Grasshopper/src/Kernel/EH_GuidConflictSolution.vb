' Answers to a GUID conflict; Unset is 0 and the rest count from 1 to 4.
Namespace Grasshopper.Kernel

  Public Enum EH_GuidConflictSolution
    Unset = 0
    Replace
    ReplaceAll
    [Skip]
    SkipAll
  End Enum

End Namespace
