' Lets the user select hatches and returns them as GH_Hatch wrappers, singly through GetHatch or
' as a list through GetHatches. A module-wide mode flag starts in reference mode. It decides
' whether each wrapper is built from the object's document id or from its Hatch geometry. Clicking
' the Mode option toggles the flag and restarts the loop with a newly built prompt. A successful
' pick returns, and cancelling or any other result returns Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_HatchGetter

  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single Hatch.
  ''' </summary>
  ''' <returns>A GH_Hatch on success, or Nothing on failure.</returns>
  Public Function GetHatch() As GH_Hatch

    Do
      Dim go As New GetObject()

      ' Prompt text and option label are set on each GetObject, so they must be rebuilt after a
      ' toggle to show the current mode.
      If (m_reference) Then
        go.SetCommandPrompt("Hatch to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Hatch to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.Hatch

      Dim res As GetResult = go.Get()

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_Hatch(go.Object(0).ObjectId)
        Else
          Return New GH_Hatch(go.Object(0).Hatch())
        End If
      Else
        Return Nothing
      End If

    Loop

  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple Hatches.
  ''' </summary>
  ''' <returns>A list of GH_Hatches on success, or Nothing on failure.</returns>
  Public Function GetHatches() As List(Of GH_Hatch)

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Hatches to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Hatches to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.Hatch

      Dim res As GetResult = go.GetMultiple(1, 0)

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Hatch)()

        ' Each selected object is wrapped using the mode in force when selection ended, e.g. three
        ' picks in copy mode give three geometry-based entries.
        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
            list.Add(New GH_Hatch(go.Object(i).ObjectId))
          Else
            list.Add(New GH_Hatch(go.Object(i).Hatch()))
          End If
        Next

        Return list
      Else
        Return Nothing
      End If

    Loop

  End Function

End Module
End Namespace
