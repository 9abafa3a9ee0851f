Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
  ''' <summary>
  ''' Prompts for points in the viewport.
  ''' </summary>
  Public Class GH_PointGetter
    Private m_base As Point3d = Point3d.Unset

    ''' <summary>
    ''' Uses the previously picked point as the base point of the next prompt.
    ''' </summary>
    Public Sub RecreateSetup(previous As GH_Point)
      If previous Is Nothing Then
        m_base = Point3d.Unset
      Else
        m_base = previous.Value
      End If
    End Sub

    ''' <summary>
    ''' Prompts for a single point.
    ''' </summary>
    ''' <returns>A GH_Point on success, or Nothing when the prompt was cancelled.</returns>
    Public Function GetPoint() As GH_Point
      Dim getter As New GetPoint()
      getter.SetCommandPrompt("Point")
      getter.AcceptNothing(True)
      If m_base.IsValid Then getter.SetBasePoint(m_base, True)
      If getter.Get() <> GetResult.Point Then Return Nothing
      m_base = getter.Point()
      Return New GH_Point(m_base)
    End Function

    ''' <summary>
    ''' Prompts for points until the prompt is ended with Enter or cancelled.
    ''' </summary>
    ''' <returns>The points entered, or Nothing if none were.</returns>
    Public Function GetPoints() As List(Of GH_Point)
      Dim list As New List(Of GH_Point)
      Do
        Dim pt As GH_Point = GetPoint()
        If pt Is Nothing Then Exit Do
        list.Add(pt)
      Loop
      If list.Count = 0 Then Return Nothing
      Return list
    End Function
  End Class
End Namespace
