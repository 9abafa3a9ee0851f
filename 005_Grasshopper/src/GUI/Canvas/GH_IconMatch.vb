Namespace Grasshopper.GUI.Canvas
  ''' <summary>How a capsule element icon takes its colour.</summary>
  Public Enum GH_IconMatch
    ''' <summary>The icon keeps its own colour.</summary>
    Fixed = 0
    ''' <summary>The icon takes the edge colour of the palette style it is drawn on.</summary>
    State = 1
  End Enum
End Namespace
