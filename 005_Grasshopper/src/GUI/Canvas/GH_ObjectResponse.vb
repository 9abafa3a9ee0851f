' Results that mouse and key handlers return to the canvas; Ignore is 0 by default.
Namespace Grasshopper.GUI.Canvas
Public Enum GH_ObjectResponse
    Ignore
    Capture
    Release
    Handled
End Enum
End Namespace
