' Lists connection kinds: dynamic, wireless, and static generic, item, list or tree.
Namespace Grasshopper.GUI.Canvas
Public Enum EH_ConnectionType
    Dynamic
    Wireless
    Static_Generic
    Static_Item
    Static_List
    Static_Tree
End Enum
End Namespace
