' Lists four attribute states for conduit drawing: Unselected, Selected, Preview, Custom.
Namespace Grasshopper.Display
Public Enum EH_ConduitAttributes
    Unselected
    Selected
    Preview
    Custom
End Enum
End Namespace
