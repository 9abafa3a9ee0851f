Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_BrepGetter

  ''' <summary>
  ''' One mode flag for both brep getters, kept across calls. It starts in reference mode.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Prompts for a single brep, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A GH_Brep on success, or Nothing on failure.</returns>
  Public Function GetBrep() As GH_Brep
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Brep to reference", "Brep to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Brep Or ObjectType.Surface Or ObjectType.Extrusion

      Dim res As GetResult = go.Get()
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Return Create(go.Object(0))
      Else
        Return Nothing
      End If
    Loop
  End Function

  ''' <summary>
  ''' Prompts for one or more breps, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A list of GH_Brep on success, or Nothing on failure.</returns>
  Public Function GetBreps() As List(Of GH_Brep)
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Breps to reference", "Breps to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Brep Or ObjectType.Surface Or ObjectType.Extrusion

      Dim res As GetResult = go.GetMultiple(1, 0)
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Brep)
        For i As Integer = 0 To go.ObjectCount - 1
          Dim item As GH_Brep = Create(go.Object(i))
          If item IsNot Nothing Then list.Add(item)
        Next
        Return list
      Else
        Return Nothing
      End If
    Loop
  End Function

  Private Function Create(objRef As ObjRef) As GH_Brep
    If m_reference Then Return New GH_Brep(objRef.ObjectId)
    Dim brep As Rhino.Geometry.Brep = objRef.Brep()
    If brep Is Nothing Then Return Nothing
    Return New GH_Brep(brep)
  End Function

End Module
End Namespace
