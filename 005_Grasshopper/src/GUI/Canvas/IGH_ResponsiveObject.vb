Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Every handler gets the canvas as sender and returns an GH_ObjectResponse. Key handlers receive
''' raw Windows Forms key arguments rather than canvas events.
''' </summary>
Public Interface IGH_ResponsiveObject

    Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As GH_ObjectResponse

End Interface
End Namespace
