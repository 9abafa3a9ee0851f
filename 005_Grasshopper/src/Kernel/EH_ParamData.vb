' Four parameter data states, from unknown (0) to remote (3).
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

Public Enum EH_ParamData
    [unknown]
    [void]
    local
    remote
End Enum

End Namespace
