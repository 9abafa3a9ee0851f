Namespace Grasshopper.GUI
  ''' <summary>The stages of a fade animation.</summary>
  Public Enum GH_FadePhase
    Hidden = 0
    Showing = 1
    Shown = 2
    Hiding = 3
  End Enum
End Namespace
