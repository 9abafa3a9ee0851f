' Byte-sized choice among shortest-list, longest-list and cross-reference data matching.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

  Public Enum EH_DataComparison As Byte
    [ShortestList]
    [LongestList]
    [CrossReference]
  End Enum

End Namespace
