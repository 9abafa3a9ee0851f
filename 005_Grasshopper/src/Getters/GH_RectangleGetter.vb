Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_RectangleGetter

  ''' <summary>
  ''' Prompts for a single rectangle.
  ''' </summary>
  ''' <returns>A GH_Rectangle on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetRectangle() As GH_Rectangle
    Dim corners As Point3d() = Nothing
    If RhinoGet.GetRectangle(corners) <> Result.Success OrElse corners Is Nothing OrElse corners.Length < 3 Then Return Nothing
    Dim plane As New Plane(corners(0), corners(1), corners(corners.Length - 1))
    Dim rec As New Rectangle3d(plane, corners(0), corners(2))
    Return New GH_Rectangle(rec)
  End Function

  ''' <summary>
  ''' Prompts for rectangles one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The rectangles entered, or Nothing if none were.</returns>
  Public Function GetRectangles() As List(Of GH_Rectangle)
    Dim list As New List(Of GH_Rectangle)
    Do
      Dim item As GH_Rectangle = GetRectangle()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
