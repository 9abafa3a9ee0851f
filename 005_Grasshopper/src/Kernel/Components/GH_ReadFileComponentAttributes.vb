' Makes a double-click on the read-file component call its parser menu handler, with no sender or
' event arguments, and marks the click as handled.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Components

  Public Class GH_ReadFileComponentAttributes : Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As GH_ReadFileComponent)
      MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      Dim readFile = DirectCast(Me.Owner, GH_ReadFileComponent)

      readFile.Menu_ParserClicked(Nothing, Nothing)

      Return GH_ObjectResponse.Handled

    End Function

  End Class

End Namespace
