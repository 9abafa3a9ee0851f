Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace ScriptComponents
  ''' <summary>
  ''' The canvas attributes of the script components: a double-click on the component opens its
  ''' source editor.
  ''' </summary>
  Public Class DotNET_GenericScript_Component_Attributes
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As Component_DotNET_GenericScript)
      MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If Bounds.Contains(e.CanvasLocation) Then
        DirectCast(Owner, Component_DotNET_GenericScript).DisplaySourceEditor()
        Return GH_ObjectResponse.Handled
      End If
      Return GH_ObjectResponse.Ignore
    End Function
  End Class
End Namespace
