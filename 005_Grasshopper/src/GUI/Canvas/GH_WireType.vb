Namespace Grasshopper.GUI.Canvas
  ''' <summary>The kinds of wire the painter draws, chosen from the data a wire carries.</summary>
  Public Enum GH_WireType
    generic = 0
    [null] = 1
    faint = 2
    item = 3
    list = 4
    tree = 5
    dynamic = 6
    dynamicAlternative1 = 7
    wireless = 8
  End Enum
End Namespace
