Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_CircleGetter

  ''' <summary>
  ''' Prompts for a single circle.
  ''' </summary>
  ''' <returns>A GH_Circle on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetCircle() As GH_Circle
    Dim center, point As Point3d
    If RhinoGet.GetPoint("Center of circle", True, center) <> Result.Success Then Return Nothing
    If RhinoGet.GetPoint("Radius", False, point) <> Result.Success Then Return Nothing
    Dim plane As Plane = Plane.WorldXY
    plane.Origin = center
    Dim circle As New Circle(plane, center.DistanceTo(point))
    If Not circle.IsValid Then Return Nothing
    Return New GH_Circle(circle)
  End Function

  ''' <summary>
  ''' Prompts for circles one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The circles entered, or Nothing if none were.</returns>
  Public Function GetCircles() As List(Of GH_Circle)
    Dim list As New List(Of GH_Circle)
    Do
      Dim item As GH_Circle = GetCircle()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
