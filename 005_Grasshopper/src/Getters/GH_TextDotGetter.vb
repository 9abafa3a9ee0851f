' Prompts for text dots and returns them as GH_TextDot objects, either a single one or a list. The
' constructor used depends on a module-level flag shared by GetTextDot and GetTextDots. Reference
' mode passes the object id, and copy mode passes the TextDot geometry. Each function loops on a
' new GetObject. Choosing Mode toggles the flag and prompts again, selecting returns the wrapper
' or wrappers, and cancelling or any other result returns Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_TextDotGetter

  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single TextDot.
  ''' </summary>
  ''' <returns>A GH_TextDot on success, or Nothing on failure.</returns>
  Public Function GetTextDot() As GH_TextDot

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Text Dot to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Text Dot to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.TextDot

      Dim res As GetResult = go.Get()

      ' An option click yields no object, so flip the mode and rebuild the prompt to match.
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_TextDot(go.Object(0).ObjectId)
        Else
          Return New GH_TextDot(go.Object(0).TextDot())
        End If
      Else
        Return Nothing
      End If

    Loop

  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple TextDots.
  ''' </summary>
  ''' <returns>A list of GH_TextDots on success, or Nothing on failure.</returns>
  Public Function GetTextDots() As List(Of GH_TextDot)

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Text dots to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Text dots to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.TextDot

      ' The user must pick at least one dot; a maximum of zero allows any number.
      Dim res As GetResult = go.GetMultiple(1, 0)

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_TextDot)()

        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
            list.Add(New GH_TextDot(go.Object(i).ObjectId))
          Else
            list.Add(New GH_TextDot(go.Object(i).TextDot()))
          End If
        Next

        Return list
      Else
        ' A cancelled prompt falls through to here.
        Return Nothing
      End If

    Loop

  End Function

End Module
End Namespace
