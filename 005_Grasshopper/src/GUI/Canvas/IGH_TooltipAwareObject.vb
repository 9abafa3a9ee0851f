Namespace Grasshopper.GUI.Canvas
Public Interface IGH_TooltipAwareObject
    Function IsTooltipRegion(ByVal canvas_coordinate As Drawing.PointF) As Boolean
    ReadOnly Property TooltipEnabled() As Boolean
    ''' <summary>
    ''' Fills the tooltip event arguments (title, text, icon...) for the given canvas point.
    ''' </summary>
    Sub SetupTooltip(ByVal canvasPoint As Drawing.PointF, ByVal e As GH_TooltipDisplayEventArgs)
End Interface
End Namespace
