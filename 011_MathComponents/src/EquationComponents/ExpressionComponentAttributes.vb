' Double-clicking inside the component's bounds opens the owning expression component's editor and
' marks the event handled; a double-click outside the bounds is ignored so the canvas can respond
' to it instead.
Imports Grasshopper
Imports Grasshopper.Kernel

Namespace EquationComponents
    Public Class ExpressionComponentAttributes
        Inherits Attributes.GH_ComponentAttributes
        Public Sub New(ByVal comp As Component_Expression_N)
            MyBase.New(comp)
        End Sub

        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GUI.Canvas.GH_Canvas, ByVal e As GUI.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
            If Bounds.Contains(e.CanvasLocation) Then
                ' The cast requires the owner to be a Component_Expression_N, the type the
                ' constructor accepts.
                DirectCast(Owner, Component_Expression_N).DisplayExpressionEditor()
                Return GUI.Canvas.GH_ObjectResponse.Handled
            End If

            Return GUI.Canvas.GH_ObjectResponse.Ignore
        End Function
    End Class
End Namespace
