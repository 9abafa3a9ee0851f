Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_BoxGetter

  ''' <summary>
  ''' Prompts for a single box.
  ''' </summary>
  ''' <returns>A GH_Box on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetBox() As GH_Box
    Dim box As Box
    If RhinoGet.GetBox(box) <> Result.Success Then Return Nothing
    Return New GH_Box(box)
  End Function

  ''' <summary>
  ''' Prompts for boxes one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The boxes entered, or Nothing if none were.</returns>
  Public Function GetBoxes() As List(Of GH_Box)
    Dim list As New List(Of GH_Box)
    Do
      Dim item As GH_Box = GetBox()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
