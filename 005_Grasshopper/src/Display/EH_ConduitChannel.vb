' Names the two conduit draw channels that IEH_ConduitBucket.Draw receives: wires and faces.
Namespace Grasshopper.Display
Public Enum EH_ConduitChannel
    [wires]
    [faces]
End Enum
End Namespace
