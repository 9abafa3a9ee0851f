' Declares the mouse and tooltip contract that ribbon elements implement. GH_RibbonMouseEvent
' reports whether an element ignored an event, handled it, or handled it and needs a redraw.
Namespace Grasshopper.GUI.RibbonControl

  Public Enum GH_RibbonMouseEvent
    ''' <summary>
    ''' A child that returns Unset matches no case in GH_RibbonTab's dispatch loops and is passed
    ''' over like Ignored.
    ''' </summary>
    Unset = 0
    Ignored = 1
    Handled = 2
    Handled_Redraw = 3
  End Enum

  Public Interface IGH_RibbonInteractiveObject
    Function MouseDown(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent
    Function MouseMove(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent
    Function MouseUp(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent
    Function MouseClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent
    Function MouseDoubleClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent
    ''' <summary>
    ''' True means the element has dealt with the tooltip, which ends the caller's search.
    ''' </summary>
    Function DisplayTooltip(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As Boolean
  End Interface

End Namespace
