' Lets the user pick one or several clipping planes and wraps each pick as a GH_ClippingPlane,
' holding either its object id (Reference mode) or its clipping plane surface (Copy mode). Picking
' the Mode option flips a module-wide flag and prompts again, and the chosen mode carries over to
' later calls of both functions.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Getters
Public Module GH_ClippingPlaneGetter
  ''' <summary>
  ''' Starts in Reference mode and is shared by both functions, so a toggle in one becomes the
  ''' default for the other.
  ''' </summary>
  Private m_reference As Boolean = True

  Public Function GetClippingPlane() As GH_ClippingPlane
    Dim go As GetObject
    Do
      'Simple ClippingPlane select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Clipping plane to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Clipping plane to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.ClipPlane

      Select Case go.Get()
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    If m_reference Then
      Return New GH_ClippingPlane(go.Object(0).ObjectId)
    Else
      Return New GH_ClippingPlane(go.Object(0).ClippingPlaneSurface())
    End If
  End Function

  Public Function GetClippingPlanes() As List(Of GH_ClippingPlane)
    Dim go As GetObject
    Do
      'Simple ClippingPlane select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Clipping planes to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Clipping planes to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.ClipPlane

      ' Needs at least one object, with no upper limit, so a returned list is never empty; a
      ' cancel or any other non-object result gives Nothing instead.
      Select Case go.GetMultiple(1, 0)
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim list As New List(Of GH_ClippingPlane)
    For i = 0 To go.ObjectCount - 1
      If m_reference Then
        list.Add(New GH_ClippingPlane(go.Object(i).ObjectId))
      Else
        list.Add(New GH_ClippingPlane(go.Object(i).ClippingPlaneSurface()))
      End If
    Next

    Return list
  End Function
End Module
End Namespace
