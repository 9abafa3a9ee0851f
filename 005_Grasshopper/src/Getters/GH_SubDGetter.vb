' Asks the user to select SubD objects and returns GH_SubD wrappers, one from GetSubD or a list
' from GetSubDs. The two functions share m_reference. When it is true the wrapper holds the
' object's document id, and when it is false it holds the SubD geometry. A loop rebuilds the
' GetObject on each pass, so the Mode option can flip the flag and show the new prompt. A
' selection returns at once, and every other GetResult returns Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_SubDGetter

  ''' <summary>
  ''' Persists across calls, so the last mode chosen is offered next time.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single SubD.
  ''' </summary>
  ''' <returns>A GH_SubD on success, or Nothing on failure.</returns>
  Public Function GetSubD() As GH_SubD

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("SubD to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("SubD to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.SubD

      Dim res As GetResult = go.Get()

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_SubD(go.Object(0).ObjectId)
        Else
          Return New GH_SubD(go.Object(0).SubD())
        End If
      Else
        Return Nothing
      End If

    Loop

  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple SubDs.
  ''' </summary>
  ''' <returns>A list of GH_SubDs on success, or Nothing on failure.</returns>
  Public Function GetSubDs() As List(Of GH_SubD)

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Sub-Ds to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Sub-Ds to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.SubD

      ' One object is the minimum, and passing zero as the maximum sets no limit.
      Dim res As GetResult = go.GetMultiple(1, 0)

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_SubD)()

        ' Example: picking two SubDs in reference mode returns a two-item list of id-based
        ' wrappers.
        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
            list.Add(New GH_SubD(go.Object(i).ObjectId))
          Else
            list.Add(New GH_SubD(go.Object(i).SubD()))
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
