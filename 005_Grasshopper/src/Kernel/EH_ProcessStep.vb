' Three ordered steps: PreProcess 0, Process 1, PostProcess 2.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

Public Enum EH_ProcessStep

    PreProcess

    Process

    PostProcess
End Enum

End Namespace
