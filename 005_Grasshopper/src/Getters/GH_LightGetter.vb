' Lets the user pick one or several lights and returns each as a GH_Light, holding the object id
' in Reference mode or the Light from the picked object in Copy mode. The mode is a module-level
' flag that the Mode option toggles, and the prompt is then rebuilt.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Getters
Public Module GH_LightGetter
  ''' <summary>
  ''' Default is Reference; the value survives between calls and is shared by GetLight and
  ''' GetLights.
  ''' </summary>
  Private m_reference As Boolean = True

  Public Function GetLight() As GH_Light
    Dim go As GetObject
    Do
      'Simple Light select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Light to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Light to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Light

      Select Case go.Get()
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          ' Flips the mode and loops, so the new mode applies to this pick and to later ones.
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    If m_reference Then
      Return New GH_Light(go.Object(0).ObjectId)
    Else
      Return New GH_Light(go.Object(0).Light())
    End If
  End Function

  Public Function GetLights() As List(Of GH_Light)
    Dim go As GetObject
    Do
      'Simple Light select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Lights to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Lights to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Light

      ' At least one light and no upper limit; a cancel returns Nothing rather than an empty list.
      Select Case go.GetMultiple(1, 0)
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim list As New List(Of GH_Light)
    For i = 0 To go.ObjectCount - 1
      If m_reference Then
        list.Add(New GH_Light(go.Object(i).ObjectId))
      Else
        list.Add(New GH_Light(go.Object(i).Light()))
      End If
    Next

    Return list
  End Function
End Module
End Namespace
