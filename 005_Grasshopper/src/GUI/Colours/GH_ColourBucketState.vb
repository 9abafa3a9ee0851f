' Lists the colour bucket states: Blank, Selected or Active.
Namespace Grasshopper.GUI.Colours
Public Enum GH_ColourBucketState
    Blank
    Selected
    Active
End Enum
End Namespace
