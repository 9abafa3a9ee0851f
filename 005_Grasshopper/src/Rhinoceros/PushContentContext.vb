' Carries the settings and shared state for pushing model content into a Rhino document:
' permissions, a primary flag, the target document, object attributes, a batch name, tracking
' info, a message list and a map from (batch, content) to content ids already assigned. Each
' derived context is a new read-only structure, but the message list and object map are passed
' along by reference. Nested pushes made through Reference, UnsetReference and Geometry therefore
' report into the same list and reuse ids from the same map. The Bake and Push presets, and
' contexts converted from a permission value, have neither, so their messages and id caching are
' dropped.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports System.Collections.Concurrent

Namespace Grasshopper.Rhinoceros
  Friend Structure PushContentMessage
#Disable Warning CA1051 ' Do not declare visible instance fields
    Public ReadOnly Severity As PushContentMessageSeverity
    Public ReadOnly Message As String
#Enable Warning CA1051 ' Do not declare visible instance fields
    Public Sub New(severity As PushContentMessageSeverity, message As String)
      Me.Severity = severity : Me.Message = message
    End Sub
  End Structure

  <DebuggerDisplay("{Permisions}", Name:="{TrackingId}")>
  Friend Structure PushContentContext
    ''' <summary>
    ''' Presets with no messages, map, target or batch. Both are primary.
    ''' </summary>
    Public Shared ReadOnly Bake As New PushContentContext(Nothing, Nothing, Nothing, Nothing, Nothing, PushContentPermissions.Bake, True, Nothing, Nothing)
    Public Shared ReadOnly Push As New PushContentContext(Nothing, Nothing, Nothing, Nothing, Nothing, PushContentPermissions.Push, True, Nothing, Nothing)

    Private ReadOnly _Messages As IList(Of PushContentMessage)
    Public ReadOnly Property Messages As IEnumerable(Of PushContentMessage)
      Get
        Return _Messages
      End Get
    End Property

    ''' <summary>
    ''' Message returns True while Warning and Error return False, so a push can end with Return
    ''' context.Warning(...). For all three, empty text records nothing and returns True.
    ''' </summary>
    Public Function Message(text As String) As Boolean
      If String.IsNullOrEmpty(text) Then Return True
      _Messages?.Add(New PushContentMessage(PushContentMessageSeverity.Message, text))
      Return True
    End Function

    Public Function Warning(text As String) As Boolean
      If String.IsNullOrEmpty(text) Then Return True
      _Messages?.Add(New PushContentMessage(PushContentMessageSeverity.Warning, text))
      Return False
    End Function

    Public Function [Error](text As String) As Boolean
      If String.IsNullOrEmpty(text) Then Return True
      _Messages?.Add(New PushContentMessage(PushContentMessageSeverity.Error, text))
      Return False
    End Function

    ''' <summary>
    ''' Fresh attributes for a pushed object: an optional id, an empty name, layer and material
    ''' indices of -1, and colour taken from the layer.
    ''' </summary>
    Public Shared Function CreateObjectAttributes(Optional objectId As Guid? = Nothing) As Rhino.DocObjects.ObjectAttributes
      Return New Rhino.DocObjects.ObjectAttributes With {
        .ObjectId = If(objectId, Guid.Empty),
        .Name = String.Empty,
        .LayerIndex = -1,
        .MaterialIndex = -1,
        .ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromLayer,
        .Mode = Rhino.DocObjects.ObjectMode.Normal
      }
    End Function

    ''' <summary>
    ''' Keys pair the batch name with the content, so the same content pushed under two batches gets
    ''' two entries.
    ''' </summary>
    Public Shared Function CreateObjectMap() As IDictionary(Of (ContentId As String, IGH_ModelContent), String)
      Return New Dictionary(Of (ContentId As String, IGH_ModelContent), String)
    End Function

    Private Sub AddContentId(modelContent As IGH_ModelContent, contentId As String)
      ' Dictionary.Add throws on a duplicate key, and callers avoid that by checking
      ' TryGetContentId first. With no map, nothing is cached.
      _ObjectMap?.Add((CType(_Batch, String), modelContent), contentId)
    End Sub

    Private Function TryGetContentId(modelContent As IGH_ModelContent, ByRef contentId As String) As Boolean
      ' Without a map this always reports a miss.
      Return If(_ObjectMap?.TryGetValue((CType(_Batch, String), modelContent), contentId), False)
    End Function

    Private ReadOnly _ObjectMap As IDictionary(Of (ContentId As String, IGH_ModelContent), String)

    Private ReadOnly _Permisions As PushContentPermissions
    ' A primary context that may add content may also modify it
    Public ReadOnly Property Permisions As PushContentPermissions
      Get
        ' E.g. a primary context holding Add reports Add Or Modify, while a non-primary one
        ' reports its stored permissions unchanged.
        Return If(Primary AndAlso _Permisions.HasFlag(PushContentPermissions.Add),
          _Permisions Or PushContentPermissions.Modify, _Permisions)
      End Get
    End Property

    Public Shared Widening Operator CType(ByVal permissions As PushContentPermissions) As PushContentContext
      ' A context made from a bare permission value is primary unless that value is exactly Find.
      Return New PushContentContext(Nothing, Nothing, Nothing, Nothing, Nothing, permissions, Not permissions = PushContentPermissions.Find, Nothing, Nothing)
    End Operator

    Public ReadOnly Primary As Boolean

    Private Sub New(messages As IList(Of PushContentMessage), source As IGH_ActiveObject, trackingInfo As ModelContentEnabler.TrackInfo, batch As ModelContentName,
                    objectMap As IDictionary(Of (ContentId As String, IGH_ModelContent), String), permisions As PushContentPermissions,
                      primary As Boolean, target As Rhino.RhinoDoc, attributes As Rhino.DocObjects.ObjectAttributes)
      Me.Source = source
      Me.TrackInfo = trackingInfo
      Me._Batch = batch
      Me._ObjectMap = objectMap
      Me._Messages = messages
      Me._Permisions = permisions
      Me.Primary = primary
      Me.Target = target
      ' Missing attributes are replaced with the defaults from CreateObjectAttributes.
      Me.Attributes = If(attributes, CreateObjectAttributes())
    End Sub

    Private Function IsBatched(contentType As ContentType) As Boolean
      Select Case contentType
        ' Render materials, environments and textures are never batched. Batch returns the default
        ' name for them, and Path leaves their paths alone.
        Case ContentType.RenderMaterials, ContentType.RenderEnvironments, ContentType.RenderTextures
          Return False
        Case Else
          Return True
      End Select
    End Function

    Public Function Batch(contentType As ContentType) As ModelContentName
      Return If(Not IsBatched(contentType), Nothing, _Batch)
    End Function

    ''' <summary>
    ''' E.g. with batch Run1, a content path Walls becomes Run1&lt;sep&gt;Walls, while a path
    ''' already below Run1 is kept as it is.
    ''' </summary>
    Public Function Path(modelContent As ModelContent) As ModelContentName
      Dim contentPath As ModelContentName = modelContent.Path
      If _Batch.IsDefault OrElse Not IsBatched(modelContent.ContentEnabler.ContentType) Then
        Return contentPath
      ElseIf contentPath.StartsWith(_Batch) Then
        Return contentPath
      Else
        Return _Batch / contentPath
      End If
    End Function

    Private ReadOnly _Batch As ModelContentName

    Public Function [Content](objectMap As IDictionary(Of (ContentId As String, IGH_ModelContent), String),
                           source As IGH_ActiveObject, trackInfo As ModelContentEnabler.TrackInfo,
                           batch As String, target As Rhino.RhinoDoc,
                           Optional attributes As Rhino.DocObjects.ObjectAttributes = Nothing) _
        As PushContentContext
      ' Starts a fresh message list with the caller's object map and keeps the permissions and
      ' primary flag. Attributes are duplicated so the new context changes only its own copy.
      Return New PushContentContext(New List(Of PushContentMessage), source, trackInfo, CType(batch, ModelContentName),
                                  objectMap, Me._Permisions, Me.Primary, target, If(attributes, Me.Attributes).Duplicate())
    End Function

    Public ReadOnly Property TrackingId As String
      Get
        ' The tracking key with Secondary set to 0 for a primary context and 1 otherwise.
        Return TrackInfo.With(Nothing, Nothing, Nothing, If(Primary, 0, 1), Nothing).ToString()
      End Get
    End Property

    Public ReadOnly Source As IGH_ActiveObject

    Private ReadOnly TrackInfo As ModelContentEnabler.TrackInfo

    Public Function [Content](target As Rhino.RhinoDoc, Optional attributes As Rhino.DocObjects.ObjectAttributes = Nothing) As PushContentContext
      ' Unlike the other Content overload, this shares this context's messages, map, batch and
      ' tracking info.
      Return New PushContentContext(Me._Messages, Me.Source, Me.TrackInfo, Me._Batch, Me._ObjectMap,
                                   Me._Permisions, Me.Primary, target, If(attributes, Me.Attributes).Duplicate())
    End Function

    Friend Function NoBatch() As PushContentContext
      ' The same context with the default batch, so Path returns content paths unchanged.
      Return New PushContentContext(Me._Messages, Me.Source, Me.TrackInfo, Nothing, Me._ObjectMap,
        Me._Permisions, Me.Primary, Me.Target, Me.Attributes.Duplicate())
    End Function

    Friend Function UnsetReference(content As IGH_ModelContent, ByRef externalId As String) As Boolean
      ' The id is cached under this context's batch, even though the content is pushed as
      ' non-primary with Bake permissions, no batch and no tracking info.
      If TryGetContentId(content, externalId) Then Return True
      If Not content.PushContent(New PushContentContext(Me._Messages, Me.Source, Nothing, Nothing, Me._ObjectMap,
                                                        PushContentPermissions.Bake, False, Me.Target, Nothing),
                                 externalId) Then Return False
      AddContentId(content, externalId) : Return True
    End Function

    Public Function Reference(content As IGH_ModelContent, ByRef externalId As String) As Boolean
      If TryGetContentId(content, externalId) Then Return True
      ' Content already in the target document is referenced by its own id without a push. It must
      ' be found in the manifest under that id as this very instance and must not be deleted.
      If TypeOf content Is ModelContent Then
        'Check if content is in the current document
        Dim guidString = content.ContentId
        Dim contentGuid As Guid
        If Guid.TryParse(content.ContentId, contentGuid) Then
          Using ModelManifest.SynchronizedScope(True)
            Dim candidateContent As ModelContent = Nothing
            If ModelManifest.TryGetContent(Of ModelContent)(Me.Target, contentGuid, candidateContent) _
              AndAlso Object.ReferenceEquals(candidateContent, content) AndAlso
              Not candidateContent.Attribs.Deleted Then
              externalId = guidString
              Return True
            End If
          End Using
        End If
      End If
      ' Otherwise the content is pushed with this context's tracking, batch and stored permissions
      ' but as non-primary, so Permisions does not add Modify for it.
      If Not content.PushContent(New PushContentContext(Me._Messages, Me.Source, Me.TrackInfo, Me._Batch, Me._ObjectMap,
                                                        Me._Permisions, False, Me.Target, Nothing), externalId) Then Return False
      AddContentId(content, externalId) : Return True
    End Function

    Friend Function Geometry(content As IGH_PushAwareContentGeometry, ByRef geo As Rhino.Geometry.GeometryBase, ByRef att As Rhino.DocObjects.ObjectAttributes) As Boolean
      geo = Nothing : att = Nothing
      If content Is Nothing Then Return False
      ' The child context gets the effective Permisions and fresh attributes. Because
      ' ObjectAttributes is a class, whatever PushGeometry writes into them stays visible through
      ' pushGeoContext after the call and is returned in att.
      Dim pushGeoContext As New PushContentContext(Me._Messages, Me.Source, Me.TrackInfo, Me._Batch, Me._ObjectMap,
        Me.Permisions, Me.Primary, Me.Target, CreateObjectAttributes(Nothing))
      If Not content.PushGeometry(pushGeoContext, geo) Then Return False
      att = pushGeoContext.Attributes : Return True
    End Function

    Public ReadOnly Target As Rhino.RhinoDoc

    Public ReadOnly Attributes As Rhino.DocObjects.ObjectAttributes
  End Structure
End Namespace
