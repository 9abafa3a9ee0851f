' Lists the colour picker event kinds: unset, dynamic or semipermanent.
Namespace Grasshopper.GUI.Colours
Public Enum EH_ColourPickerEventType
    unset
    [dynamic]
    semipermanent
End Enum
End Namespace
