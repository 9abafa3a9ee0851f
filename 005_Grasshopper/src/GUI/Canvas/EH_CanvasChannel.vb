Namespace Grasshopper.GUI.Canvas
''' <summary>
''' First and Last alias Wires and Overlay, giving Byte bounds for loops over channels.
''' </summary>
Public Enum EH_CanvasChannel As Byte
    First = 0
    Wires = 0
    Objects = 1
    Overlay = 2
    Last = 2
End Enum
End Namespace
