' Parameter kinds: unknown 0, floating 1, input 2, output 3.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel
Public Enum EH_ParamKind
    unknown
    floating
    input
    output
End Enum
End Namespace
