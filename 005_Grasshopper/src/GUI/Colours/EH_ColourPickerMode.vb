' Lists the two colour picker modes: RGB and HSV.
Namespace Grasshopper.GUI.Colours
Public Enum EH_ColourPickerMode
    RGB
    HSV
End Enum
End Namespace
