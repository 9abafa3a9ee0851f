' Two-valued result: Changed (0) or Unchanged (1).
Namespace Grasshopper.Kernel
Public Enum EH_StructureResult
  Changed
  Unchanged
End Enum
End Namespace
