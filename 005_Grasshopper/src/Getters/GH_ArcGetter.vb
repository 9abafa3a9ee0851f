Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_ArcGetter

  ''' <summary>
  ''' Prompts for a single arc.
  ''' </summary>
  ''' <returns>A GH_Arc on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetArc() As GH_Arc
    Dim a, b, c As Point3d
    If RhinoGet.GetPoint("Start of arc", True, a) <> Result.Success Then Return Nothing
    If RhinoGet.GetPoint("End of arc", False, b) <> Result.Success Then Return Nothing
    If RhinoGet.GetPoint("Point on arc", False, c) <> Result.Success Then Return Nothing
    Dim arc As New Arc(a, c, b)
    If Not arc.IsValid Then Return Nothing
    Return New GH_Arc(arc)
  End Function

  ''' <summary>
  ''' Prompts for arcs one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The arcs entered, or Nothing if none were.</returns>
  Public Function GetArcs() As List(Of GH_Arc)
    Dim list As New List(Of GH_Arc)
    Do
      Dim item As GH_Arc = GetArc()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
