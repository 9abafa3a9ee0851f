' Lets the user pick one or several leaders and wraps each as a GH_Leader, by object id in
' Reference mode or by its Leader geometry in Copy mode. Each prompt narrows annotations to
' leaders, and choosing the Mode option flips a flag kept at module level and prompts again. Any
' result other than an object or the option ends the call with Nothing.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Getters
Public Module GH_LeaderGetter
  ''' <summary>
  ''' Persists across calls and is shared by GetLeader and GetLeaders.
  ''' </summary>
  Private m_reference As Boolean = True

  Public Function GetLeader() As GH_Leader
    Dim go As GetObject
    Do
      'Simple Leader select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Leader to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Leader to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      ' The Annotation filter alone admits every annotation kind; this callback keeps only objects
      ' whose geometry is a Leader.
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is Leader)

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
      Return New GH_Leader(go.Object(0).ObjectId)
    Else
      ' The custom filter limits picks to Leader geometry, which the cast here expects.
      Return New GH_Leader(DirectCast(go.Object(0).Geometry(), Rhino.Geometry.Leader))
    End If
  End Function

  Public Function GetLeaders() As List(Of GH_Leader)
    Dim go As GetObject
    Do
      'Simple Leader select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Leaders to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Leaders to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is Leader)

      ' Minimum one, no maximum, so a successful return always holds at least one leader.
      Select Case go.GetMultiple(1, 0)
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim list As New List(Of GH_Leader)
    For i = 0 To go.ObjectCount - 1
      If m_reference Then
        list.Add(New GH_Leader(go.Object(i).ObjectId))
      Else
        list.Add(New GH_Leader(DirectCast(go.Object(i).Geometry(), Rhino.Geometry.Leader)))
      End If
    Next

    Return list
  End Function
End Module
End Namespace
