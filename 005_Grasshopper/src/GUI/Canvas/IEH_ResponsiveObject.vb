Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Every handler gets the canvas as sender and returns an EH_ObjectResponse. Key handlers receive
''' raw Windows Forms key arguments rather than canvas events.
''' </summary>
Public Interface IEH_ResponsiveObject

    Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Function RespondToMouseDown(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Function RespondToMouseDoubleClick(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Function RespondToKeyDown(ByVal sender As EH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As EH_ObjectResponse
    Function RespondToKeyUp(ByVal sender As EH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As EH_ObjectResponse

End Interface
End Namespace
