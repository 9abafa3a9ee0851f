Namespace Grasshopper.GUI
  ''' <summary>The axis a drag is locked to.</summary>
  Public Enum GH_Constraint
    None = 0
    Horizontal = 1
    Vertical = 2
  End Enum
End Namespace
