' Connects render contents in a Rhino document to Grasshopper's content tracking. The sealed
' enabler only labels the content type; the generic base walks a document's materials, textures
' and environments with their nested children, reads and writes a hidden tracking field on each
' content, audits that field recursively, and replaces a document content's data from a source.
' Auditing handles children before their parent, all inside one BeginChange/EndChange bracket
' opened on the top-level content.
Imports Grasshopper.Rhinoceros.ModelContentEnabler

Namespace Grasshopper.Rhinoceros.Render

  Partial Public Class ModelRenderContent

    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContentEnabler(Of ModelRenderContent, Rhino.Render.RenderContent)

      Public Sub New()
      End Sub

      Public Overrides ReadOnly Property ContentType As Grasshopper.Rhinoceros.ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.RenderContent
        End Get
      End Property
    End Class

    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelRenderContent, TContent As Rhino.Render.RenderContent)
      Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)

      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Yields materials, then textures, then environments, each top-level content before its
      ''' nested children, skipping reference content at every depth.
      ''' </summary>
      Public Shared Iterator Function Collect(ByVal doc As Rhino.RhinoDoc) As IEnumerable(Of Object)
        For Each item In doc.RenderMaterials.SelectMany(Function(x) Collect(x))
          If item.IsReference() Then Continue For
          Yield item
        Next

        For Each item In doc.RenderTextures.SelectMany(Function(x) Collect(x))
          If item.IsReference() Then Continue For
          Yield item
        Next

        For Each item In doc.RenderEnvironments.SelectMany(Function(x) Collect(x))
          If item.IsReference() Then Continue For
          Yield item
        Next
      End Function

      Private Shared Function Collect(ByVal content As Rhino.Render.RenderContent) As IEnumerable(Of Rhino.Render.RenderContent)
        ' Prepend puts the content ahead of its recursively collected children, so a material with
        ' a texture child that has its own child yields material, texture, then that child.
        Return RenderContentComparer.GetChilds(content).SelectMany(Function(x) Collect(x)).Prepend(content)
      End Function

      Protected Overrides Function SubId(ByVal content As TContent) As Guid
        Return content.Id
      End Function

      ''' <summary>
      ''' An empty or null key removes the tracking field; otherwise the value is the key, then the
      ''' content's Id, then a line feed, overwriting an existing field or adding a new one hidden
      ''' from the automatic UI.
      ''' </summary>
      Protected Overrides Sub SubTrackContent(ByVal content As TContent, ByVal key As String)
        If String.IsNullOrEmpty(key) Then
          content.Fields.RemoveField(TrackInfo.Key)
        ElseIf content.Fields.ContainsField(TrackInfo.Key) Then
          content.Fields.Set(TrackInfo.Key, $"{key}{content.Id}{vbLf}")
        Else
          content.Fields.Add(TrackInfo.Key, $"{key}{content.Id}{vbLf}").IsHiddenInAutoUI = True
        End If
      End Sub

      Protected Overrides Function SubTryGetTrackInfo(ByVal content As TContent, ByRef key As String) As Boolean
        ' Gives the stored tracking string and True when the field exists.
        Return content.Fields.TryGetValue(TrackInfo.Key, key)
      End Function

      Protected Overrides Sub SubAuditTrackInfo(ByVal content As TContent, ByVal action As TrackingAction)

        If content.IsReference() Then

          ' We should not remove tracking fields from reference content.
          Return

        End If

        Try

          ' Only top-level content opens a change bracket; children are edited within their
          ' parent's, and the Finally closes it under the same test.
          If content.Parent Is Nothing Then

            content.BeginChange(Rhino.Render.RenderContent.ChangeContexts.Program)

          End If

          ' First process all child content.
          For Each child In RenderContentComparer.GetChilds(content)

            ' Each child is audited by the enabler registered for its own type, before this
            ' content and with the action as received, so a Delete added below for this content
            ' does not reach the children.
            Grasshopper.Rhinoceros.ModelContentEnabler.[Of](child).AuditTrackInfo(child, action)

          Next

          Dim fields = content.Fields
          If action.HasFlag(TrackingAction.Audit) Then

            ' A field under the older key is rewritten in the current form through
            ' TrackInfo.AuditString and then removed.
            Dim legacyField = fields.GetField("gh-tracking-key")
            If legacyField IsNot Nothing Then

              Dim legacyValue = TryCast(legacyField.ValueAsObject(), String)
              SubTrackContent(content, TrackInfo.AuditString(legacyValue))

              fields.RemoveField("gh-tracking-key")

            Else

              Dim field = fields.GetField(TrackInfo.Key)
              If field IsNot Nothing Then
                field.IsHiddenInAutoUI = True
              End If

            End If
          End If

          If action.HasFlag(TrackingAction.Purge) Then

            Dim value = String.Empty
            Dim contentInfo = New TrackInfo()

            ' A tracking value that parses but records a different Id than this content's turns
            ' Purge into Delete for this content only.
            If SubTryGetTrackInfo(content, value) AndAlso TrackInfo.TryParse(value, contentInfo) Then
              If contentInfo.Id <> content.Id Then
                action = action Or TrackingAction.Delete
              End If
            End If
          End If

          If action.HasFlag(TrackingAction.Delete) Then

            fields.RemoveField(TrackInfo.Key)

          End If
        Finally

          If content.Parent Is Nothing Then

            content.EndChange()

          End If
        End Try
      End Sub

      ''' <summary>
      ''' Works only on document-owned content with no parent; anything else returns False
      ''' untouched. Without a source, notes, tags and name are updated in place. With a source, a
      ''' copy carrying the tracking field and the model's notes, tags and name is swapped in by
      ''' Replace; if there is no copy or Replace fails, MatchData copies the source's data into the
      ''' existing content instead. After a successful Replace, content is looked up again by its
      ''' old Id, and the result tells whether it was found.
      ''' </summary>
      Protected Friend Function ReplaceContent(ByRef content As TContent, ByVal source As TContent, ByVal modelContent As ModelContent, ByVal name As String) As Boolean
        Dim id As Guid = content.Id
        Dim document As Rhino.RhinoDoc = content.DocumentOwner
        If document IsNot Nothing AndAlso content.Parent Is Nothing Then
          Dim newContent As TContent = content
          newContent.BeginChange(Rhino.Render.RenderContent.ChangeContexts.Program)
          Try
            If source Is Nothing Then
              If modelContent.Notes IsNot Nothing Then
                newContent.Notes = modelContent.Notes
              End If

              If Not modelContent.Tags.IsDefault Then
                newContent.Tags = CStr(modelContent.Tags)
              End If

              ' The name is only assigned when it differs.
              If newContent.Name <> name Then
                newContent.Name = name
              End If
            Else
              ' A copy that is not a TContent counts as no copy and takes the MatchData path
              ' below.
              Dim replacement As TContent = TryCast(source.MakeCopy(), TContent)
              If replacement IsNot Nothing Then
                Dim trackValue As String = Nothing
                If newContent.Fields.TryGetValue(TrackInfo.Key, trackValue) Then
                  replacement.Fields.Add(TrackInfo.Key, trackValue).IsHiddenInAutoUI = True
                End If

                If modelContent.Notes IsNot Nothing Then
                  replacement.Notes = modelContent.Notes
                End If

                If Not modelContent.Tags.IsDefault Then
                  replacement.Tags = CStr(modelContent.Tags)
                End If

                replacement.Name = name
              End If

              If replacement Is Nothing OrElse Not newContent.Replace(replacement) Then
                newContent.MatchData(source)
                If modelContent.Notes IsNot Nothing Then
                  newContent.Notes = modelContent.Notes
                End If

                If Not modelContent.Tags.IsDefault Then
                  newContent.Tags = CStr(modelContent.Tags)
                End If

                newContent.Name = name
                If replacement IsNot Nothing Then
                  replacement.Dispose()
                End If

              Else
                content = Nothing
              End If
            End If

          Finally
            ' EndChange goes to the original object even after content has been set to Nothing.
            newContent.EndChange()
          End Try

          If content Is Nothing Then
            content = TryCast(Rhino.Render.RenderContent.FromId(document, id), TContent)
          End If

          Return content IsNot Nothing
        End If

        Return False
      End Function
    End Class
  End Class
End Namespace
