' Lets the user pick one or several text entities and wraps each as a GH_TextEntity, by object id
' in Reference mode or by its TextEntity geometry in Copy mode. Each prompt takes annotation
' objects, then a callback keeps only those whose geometry is a TextEntity. The mode lives in a
' module-level flag; the Mode option flips it and the prompt is rebuilt.
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Getters
Public Module GH_TextEntityGetter
  ''' <summary>
  ''' Shared by GetTextEntity and GetTextEntities and kept between calls, so the last chosen mode
  ''' becomes the next default.
  ''' </summary>
  Private m_reference As Boolean = True

  Public Function GetTextEntity() As GH_TextEntity
    Dim go As GetObject
    Do
      'Simple TextEntity select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Text Entity to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Text Entity to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      ' Other annotation kinds pass the Annotation filter, so this check is what limits picks to
      ' text.
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is Rhino.Geometry.TextEntity)

      Select Case go.Get()
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    ' The mode is read after the loop, so a toggle made just before the pick decides what is wrong
    ' here.
    If m_reference Then
      Return New GH_TextEntity(go.Object(0).ObjectId)
    Else
      Return New GH_TextEntity(go.Object(0).TextEntity())
    End If
  End Function

  Public Function GetTextEntities() As List(Of GH_TextEntity)
    Dim go As GetObject
    Do
      'Simple TextEntity select
      go = New GetObject()
      If m_reference Then
        go.SetCommandPrompt("Text Entities to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Text Entities to copy")
        go.AddOption("Mode", "Copy")
      End If
      go.GeometryFilter = ObjectType.Annotation
      go.SetCustomGeometryFilter(Function(ByVal o As Rhino.DocObjects.RhinoObject, ByVal g As Rhino.Geometry.GeometryBase, ByVal ci As Rhino.Geometry.ComponentIndex) TypeOf g Is TextEntity)

      ' Requires one or more picks with no upper bound; the loop exits only on an object result,
      ' so the list below has at least one entry.
      Select Case go.GetMultiple(1, 0)
        Case GetResult.Object
          Exit Do
        Case GetResult.Option
          m_reference = Not m_reference
        Case Else
          Return Nothing
      End Select
    Loop

    Dim list As New List(Of GH_TextEntity)
    For i = 0 To go.ObjectCount - 1
      If m_reference Then
        list.Add(New GH_TextEntity(go.Object(i).ObjectId))
      Else
        list.Add(New GH_TextEntity(go.Object(i).TextEntity()))
      End If
    Next

    Return list
  End Function
End Module
End Namespace
