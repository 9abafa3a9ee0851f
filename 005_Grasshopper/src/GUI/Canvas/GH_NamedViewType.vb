Namespace Grasshopper.GUI.Canvas
  ''' <summary>Whether a named view stores the point the view looks at or its centre.</summary>
  Public Enum GH_NamedViewType
    target = 0
    center = 1
  End Enum
End Namespace
