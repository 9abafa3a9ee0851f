Namespace Grasshopper.GUI.Canvas
''' <summary>
''' First and Last alias Groups and Overlay, giving Byte bounds for loops over channels.
''' </summary>
Public Enum GH_CanvasChannel As Byte
    First = 0
    Groups = 0
    Wires = 1
    Objects = 2
    Overlay = 3
    Last = 3
End Enum
End Namespace
