Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.Kernel.Graphs

  ''' <summary>
  ''' Returned by the Draw_Pre functions of IEH_Graph. Returning skip means the default drawing for
  ''' that step is left out.
  ''' </summary>
  Public Enum EH_GraphDrawInstruction
    ''' <summary>
    ''' No specific instruction given other than default logic should pass.
    ''' </summary>
    none = 0
    ''' <summary>
    ''' Skip the default draw logic (this implies you do your own drawing).
    ''' </summary>
    skip = 1
  End Enum

  ''' <summary>
  ''' none is 0, so an unset constraint allows movement in both directions.
  ''' </summary>
  Public Enum EH_GripConstraint
    ''' <summary>No constraint.</summary>
    none = 0
    ''' <summary>Movement needs to be constrained horizontally (up/down moves ok).</summary>
    horizontal = 1
    ''' <summary>Movement needs to be constrained vertically (left/right moves ok).</summary>
    vertical = 2
  End Enum

End Namespace
