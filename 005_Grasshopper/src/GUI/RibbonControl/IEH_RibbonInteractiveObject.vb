' Contract for ribbon items that take mouse input.
Namespace Grasshopper.GUI.RibbonControl
''' <summary>
''' Each mouse handler receives the ribbon control and event data and returns an
''' EH_RibbonMouseEvent, so the control can tell ignored, handled and redraw-needing input apart.
''' DisplayTooltip returns a Boolean.
''' </summary>
Public Interface IEH_RibbonInteractiveObject

    Function MouseDown(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent
    Function MouseMove(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent
    Function MouseUp(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent
    Function MouseClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent
    Function MouseDoubleClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent

    Function DisplayTooltip(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As Boolean

End Interface
End Namespace
