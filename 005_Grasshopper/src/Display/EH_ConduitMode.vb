' Lists the conduit modes: disabled, wireframe and shaded display.
Namespace Grasshopper.Display

Public Enum EH_ConduitMode
    disabled
    wireframe
    shaded
End Enum

End Namespace
