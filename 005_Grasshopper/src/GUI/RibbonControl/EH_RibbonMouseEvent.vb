' Results of ribbon mouse handling: Unset, Ignored, Handled, or Handled with a redraw.
Namespace Grasshopper.GUI.RibbonControl
Public Enum EH_RibbonMouseEvent
    Unset
    Ignored
    Handled
    Handled_Redraw
End Enum
End Namespace
