Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_LineGetter

  ''' <summary>
  ''' Prompts for a single line.
  ''' </summary>
  ''' <returns>A GH_Line on success, or Nothing when the prompt was cancelled.</returns>
  Public Function GetLine() As GH_Line
    Dim getter As New GetLine()
    Dim line As Line
    If getter.Get(line) <> Result.Success Then Return Nothing
    Return New GH_Line(line)
  End Function

  ''' <summary>
  ''' Prompts for lines one after the other until the prompt is ended with Enter or cancelled.
  ''' </summary>
  ''' <returns>The lines entered, or Nothing if none were.</returns>
  Public Function GetLines() As List(Of GH_Line)
    Dim list As New List(Of GH_Line)
    Do
      Dim item As GH_Line = GetLine()
      If item Is Nothing Then Exit Do
      list.Add(item)
    Loop
    If list.Count = 0 Then Return Nothing
    Return list
  End Function

End Module
End Namespace
