Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_MeshGetter

  ''' <summary>
  ''' One mode flag for both mesh getters, kept across calls. It starts in reference mode.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Prompts for a single mesh, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A GH_Mesh on success, or Nothing on failure.</returns>
  Public Function GetMesh() As GH_Mesh
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Mesh to reference", "Mesh to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Mesh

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
  ''' Prompts for one or more meshes, either referenced from the document or copied.
  ''' </summary>
  ''' <returns>A list of GH_Mesh on success, or Nothing on failure.</returns>
  Public Function GetMeshes() As List(Of GH_Mesh)
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Meshes to reference", "Meshes to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))
      go.GeometryFilter = ObjectType.Mesh

      Dim res As GetResult = go.GetMultiple(1, 0)
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_Mesh)
        For i As Integer = 0 To go.ObjectCount - 1
          Dim item As GH_Mesh = Create(go.Object(i))
          If item IsNot Nothing Then list.Add(item)
        Next
        Return list
      Else
        Return Nothing
      End If
    Loop
  End Function

  Private Function Create(objRef As ObjRef) As GH_Mesh
    If m_reference Then Return New GH_Mesh(objRef.ObjectId)
    Dim mesh As Rhino.Geometry.Mesh = objRef.Mesh()
    If mesh Is Nothing Then Return Nothing
    Return New GH_Mesh(mesh.DuplicateMesh())
  End Function

End Module
End Namespace
