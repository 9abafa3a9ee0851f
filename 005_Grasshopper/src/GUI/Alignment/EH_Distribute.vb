Namespace Grasshopper.GUI.Alignment
''' <summary>
''' None is 0, the value of an uninitialised field.
''' </summary>
Public Enum EH_Distribute
    None
    Vertical
    Horizontal
End Enum
End Namespace
