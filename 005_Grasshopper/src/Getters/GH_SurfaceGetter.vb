Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_SurfaceGetter

  ''' <summary>
  ''' One mode flag for both surface getters, kept across calls. It starts in reference mode.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Prompts for a single surface, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A GH_Surface on success, or Nothing on failure.</returns>
  Public Function GetSurface() As GH_Surface
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Surface to reference", "Surface to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Surface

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
  ''' Prompts for one or more surfaces, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A list of GH_Surface on success, or Nothing on failure.</returns>
  Public Function GetSurfaces() As List(Of GH_Surface)
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Surfaces to reference", "Surfaces to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Surface

      Dim res As GetResult = go.GetMultiple(1, 0)
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Surface)
        For i As Integer = 0 To go.ObjectCount - 1
          Dim item As GH_Surface = Create(go.Object(i))
          If item IsNot Nothing Then list.Add(item)
        Next
        Return list
      Else
        Return Nothing
      End If
    Loop
  End Function

  Private Function Create(objRef As ObjRef) As GH_Surface
    If m_reference Then Return New GH_Surface(objRef.ObjectId)
    Dim brep As Rhino.Geometry.Brep = objRef.Brep()
    If brep IsNot Nothing Then Return New GH_Surface(brep)
    Dim srf As Rhino.Geometry.Surface = objRef.Surface()
    If srf Is Nothing Then Return Nothing
    Return New GH_Surface(srf)
  End Function

End Module
End Namespace
