' Prompts the user to pick extrusions in Rhino and wraps each pick as a GH_Extrusion, either one
' (GetExtrusion) or one or more (GetExtrusions). Both functions read and toggle a shared mode
' flag. Reference mode wraps the picked object's document id, and copy mode wraps its geometry.
' Each loop pass builds a new GetObject, so choosing the Mode option flips the flag and prompts
' again with matching text. A pick returns, and any other result returns Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_ExtrusionGetter

  ''' <summary>
  ''' Module-level and shared by both functions, so a mode chosen in one call stays in force for
  ''' later calls.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single Extrusion.
  ''' </summary>
  ''' <returns>A GH_Extrusion on success, or Nothing on failure.</returns>
  Public Function GetExtrusion() As GH_Extrusion

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Extrusion to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Extrusion to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.Extrusion

      Dim res As GetResult = go.Get()

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_Extrusion(go.Object(0).ObjectId)
        Else
          ' TryCast yields Nothing instead of throwing if the geometry is not an Extrusion.
          Return New GH_Extrusion(TryCast(go.Object(0).Object().Geometry, Extrusion))
        End If
      Else
        Return Nothing
      End If

    Loop

  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple Extrusions.
  ''' </summary>
  ''' <returns>A list of GH_Extrusions on success, or Nothing on failure.</returns>
  Public Function GetExtrusions() As List(Of GH_Extrusion)

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Extrusions to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Extrusions to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.Extrusion

      ' At least one object is required, and a maximum of zero means there is no upper limit.
      Dim res As GetResult = go.GetMultiple(1, 0)

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Extrusion)()

        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
            list.Add(New GH_Extrusion(go.Object(i).ObjectId))
          Else
            list.Add(New GH_Extrusion(TryCast(go.Object(i).Object().Geometry, Extrusion)))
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
