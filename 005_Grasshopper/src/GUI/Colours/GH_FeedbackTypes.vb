' Declares the colour picker's event kinds and its RGB and HSV editing modes.
Namespace Grasshopper.GUI.Colours

    Public Enum GH_ColourPickerEventType As Integer
        unset
        [dynamic]
        semipermanent
    End Enum

    Public Enum GH_ColourPickerMode
        RGB
        HSV
    End Enum

End Namespace
