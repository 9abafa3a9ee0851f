' Gathers block instances picked in the Rhino viewport and wraps them as GH_InstanceReference
' values, one through GetInstanceReference or many through GetInstanceReferences. Both functions
' read and flip the private flag m_reference, and its value persists between calls. In reference
' mode a wrapper gets the object's id, and in copy mode it gets the instance geometry. Choosing
' the Mode option flips the flag and loops back to a new prompt. A pick returns, and any other
' result ends with Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_InstanceReferenceGetter

  ''' <summary>
  ''' Starts true, so the first prompt offers reference mode.
  ''' </summary>
  Private m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single Block instance.
  ''' </summary>
  ''' <returns>A GH_InstanceReference on success, or Nothing on failure.</returns>
  Public Function GetInstanceReference() As GH_InstanceReference

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Block instance to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Block instance to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.InstanceReference

      Dim res As GetResult = go.Get()

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_InstanceReference(go.Object(0).ObjectId)
        Else
          ' Geometry() returns GeometryBase, so it is cast to InstanceReferenceGeometry; TryCast
          ' gives Nothing rather than an exception on a mismatch.
          Return New GH_InstanceReference(TryCast(go.Object(0).Geometry(), InstanceReferenceGeometry))
        End If
      Else
        Return Nothing
      End If

    Loop

  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple Block instances.
  ''' </summary>
  ''' <returns>A list of GH_InstanceReferences on success, or Nothing on failure.</returns>
  Public Function GetInstanceReferences() As List(Of GH_InstanceReference)

    Do
      Dim go As New GetObject()

      If (m_reference) Then
        go.SetCommandPrompt("Block instances to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Block instances to copy")
        go.AddOption("Mode", "Copy")
      End If

      go.GeometryFilter = ObjectType.InstanceReference

      ' The minimum is one and the maximum is zero, meaning any number of instances may be picked.
      Dim res As GetResult = go.GetMultiple(1, 0)

      If res = GetResult.Option Then
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        Dim list As New List(Of GH_InstanceReference)()

        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
            list.Add(New GH_InstanceReference(go.Object(i).ObjectId))
          Else
            list.Add(New GH_InstanceReference(TryCast(go.Object(i).Geometry(), InstanceReferenceGeometry)))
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
