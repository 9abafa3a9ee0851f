' Opens a modal GH_ReadTextfile dialog for the owner's read path when the component is
' double-clicked; all other drawing and interaction stay with the base component attributes.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components

  Public Class GH_ReadFileComponentAttributes
    Inherits GH_ComponentAttributes

#Region " ctor "

    Sub New(ByVal owner As IGH_Component)
      MyBase.New(owner)
    End Sub

#End Region

#Region " UI "

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Clicks outside the bounds are ignored so other objects can take them; inside the bounds
      ' the event is always reported handled, even when the owner is not a ReadFileComponent and
      ' no dialog opens.
      If Not Me.Bounds.Contains(e.CanvasLocation) Then Return GH_ObjectResponse.Ignore
      Dim textFileComponent = TryCast(Owner, GrasshopperSDK.ReadFileComponent)
      If textFileComponent IsNot Nothing Then
        Using form = New GH_ReadTextfile(New GH_Path(textFileComponent.ReadFilePath))
          Dim result = form.ShowDialog
        End Using
        Return GH_ObjectResponse.Handled
      End If
      Return GH_ObjectResponse.Handled
    End Function

#End Region

  End Class

End Namespace
