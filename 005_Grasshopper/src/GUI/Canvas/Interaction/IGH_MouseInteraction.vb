' Declares what a canvas mouse interaction exposes: whether it is active, its owning canvas, and
' where the press happened, in pixel and canvas coordinates.
Imports System.Drawing

Namespace Grasshopper.GUI.Canvas.Interaction
Public Interface IGH_MouseInteraction
    Inherits IGH_ResponsiveObject

#Region "Properties"
    ReadOnly Property IsActive() As Boolean
    ReadOnly Property Owner() As GH_Canvas
    ''' <summary>
    ''' Point is in control pixels; CanvasPointDown holds a PointF in canvas space.
    ''' </summary>
    ReadOnly Property ControlPointDown() As Point
    ReadOnly Property CanvasPointDown() As PointF
#End Region

#Region "Methods"
    Sub Destroy()
#End Region

End Interface
End Namespace
