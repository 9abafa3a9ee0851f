' Declares seven named connection kinds without explicit numbers, so Dynamic is 0 and Tree is 6.
Namespace Grasshopper.GUI.Canvas

  Public Enum GH_ConnectionType
    Dynamic
    Wireless
    Generic
    Null
    Item
    List
    Tree
  End Enum

End Namespace
