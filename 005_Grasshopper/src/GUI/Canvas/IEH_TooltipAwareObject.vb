Namespace Grasshopper.GUI.Canvas
Public Interface IEH_TooltipAwareObject
    Function IsTtipPoint(ByVal canvas_coordinate As Drawing.PointF) As Boolean
    ''' <summary>
    ''' Returns the title, text, block and icon through ByRef arguments, separately from the Boolean
    ''' result.
    ''' </summary>
    Function TooltipSetup(ByRef tooltip_title As String, ByRef tooltip_text As String, ByRef tooltip_block As String, ByRef tooltip_icon As Drawing.Bitmap, ByVal canvas_location As Drawing.PointF) As Boolean
End Interface
End Namespace
