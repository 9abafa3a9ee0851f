Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_PlaneGetter

  ''' <summary>
  ''' Prompts for a single plane.
  ''' </summary>
  ''' <returns>A GH_Plane on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetPlane() As GH_Plane
    Dim plane As Plane
    If RhinoGet.GetPlane(plane) <> Result.Success Then Return Nothing
    Return New GH_Plane(plane)
  End Function

  ''' <summary>
  ''' Prompts for planes one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The planes entered, or Nothing if none were.</returns>
  Public Function GetPlanes() As List(Of GH_Plane)
    Dim list As New List(Of GH_Plane)
    Do
      Dim item As GH_Plane = GetPlane()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
