Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_GeometryGetter

  ''' <summary>
  ''' One mode flag for both geometry getters, kept across calls. It starts in reference mode.
  ''' </summary>
  Dim m_reference As Boolean = True

  ''' <summary>
  ''' Prompts for a single object of any geometric kind.
  ''' </summary>
  ''' <returns>Geometry goo of the matching kind on success, or Nothing on failure.</returns>
  Public Function GetGeometry() As IGH_GeometricGoo
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Geometry to reference", "Geometry to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))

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
  ''' Prompts for one or more objects of any geometric kind.
  ''' </summary>
  Public Function GetGeometries() As List(Of IGH_GeometricGoo)
    Do
      Dim go As New GetObject()
      go.SetCommandPrompt(If(m_reference, "Geometry to reference", "Geometry to copy"))
      go.AddOption("Mode", If(m_reference, "Reference", "Copy"))

      Dim res As GetResult = go.GetMultiple(1, 0)
      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of IGH_GeometricGoo)
        For i As Integer = 0 To go.ObjectCount - 1
          Dim item As IGH_GeometricGoo = Create(go.Object(i))
          If item IsNot Nothing Then list.Add(item)
        Next
        Return list
      Else
        Return Nothing
      End If
    Loop
  End Function

  ''' <summary>
  ''' Wraps a picked object in the goo type of its geometry; referenced geometry keeps only the
  ''' document id.
  ''' </summary>
  Private Function Create(objRef As ObjRef) As IGH_GeometricGoo
    Dim geometry As Rhino.Geometry.GeometryBase = objRef.Geometry()
    If geometry Is Nothing Then Return Nothing
    Dim id As Guid = objRef.ObjectId

    If TypeOf geometry Is Rhino.Geometry.Point Then
      If m_reference Then Return New GH_Point(id)
      Return New GH_Point(DirectCast(geometry, Rhino.Geometry.Point).Location)
    ElseIf TypeOf geometry Is Rhino.Geometry.Curve Then
      If m_reference Then Return New GH_Curve(id)
      Return New GH_Curve(DirectCast(geometry, Rhino.Geometry.Curve).DuplicateCurve())
    ElseIf TypeOf geometry Is Rhino.Geometry.Mesh Then
      If m_reference Then Return New GH_Mesh(id)
      Return New GH_Mesh(DirectCast(geometry, Rhino.Geometry.Mesh).DuplicateMesh())
    ElseIf TypeOf geometry Is Rhino.Geometry.Brep Then
      If m_reference Then Return New GH_Brep(id)
      Return New GH_Brep(DirectCast(geometry, Rhino.Geometry.Brep).DuplicateBrep())
    ElseIf TypeOf geometry Is Rhino.Geometry.Surface Then
      If m_reference Then Return New GH_Surface(id)
      Return New GH_Surface(DirectCast(geometry, Rhino.Geometry.Surface))
    End If

    Return Nothing
  End Function

End Module
End Namespace
