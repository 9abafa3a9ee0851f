' Tracks which Rhino document objects a consumer cares about and tells that consumer when to
' recompute. While Enabled, Rhino add, delete and undelete events pass through HandleObjectEvent.
' That method asks the consumer whether each object is relevant and, if it is, records its id and
' runtime serial number and raises the pending-update flag. When an undo, redo or recording
' finishes with that flag up, the consumer gets a partial expiration and the table is reset.
' Opening a non-reference document also resets everything, and asks for a total expiration
' instead.
Imports System
Imports System.Collections.Generic

Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Provides basic I/O event serving operations for Grasshopper objects.
  ''' </summary>
  Public Class GH_CustomEventServer

    Private m_enabled As Boolean = False
    Private m_update As Boolean = False
    Private ReadOnly m_consumer As IGH_EventConsumer
    ''' <summary>
    ''' Maps each object id to the runtime serial number seen at its first relevant event; it fills
    ''' up between resets and the consumer reads it through GuidTable.
    ''' </summary>
    Private ReadOnly m_table As New SortedDictionary(Of Guid, UInt32)

    Public Sub New(consumer As IGH_EventConsumer)
      If consumer Is Nothing Then Throw New ArgumentNullException("consumer")
      m_consumer = consumer
    End Sub

    Private Sub AddHandlers()
      AddHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      AddHandler Command.UndoRedo, AddressOf OnUndoRedo
      AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
    End Sub

    Private Sub RemoveHandlers()
      RemoveHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      RemoveHandler Command.UndoRedo, AddressOf OnUndoRedo
      RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
    End Sub

    Public Property Enabled As Boolean
      Get
        Return m_enabled
      End Get
      Set(value As Boolean)
        ' Setting the current value again returns early, so handlers are never attached twice or
        ' removed when they were not attached.
        If m_enabled = value Then Return
        If value Then
          m_enabled = True
          AddHandlers()
        Else
          m_enabled = False
          RemoveHandlers()
        End If
      End Set
    End Property

    Private Sub OnEndOpenDocument(sender As Object, e As DocumentOpenEventArgs)
      'Prompt for a total solution update.
      If e.Reference Then Return
      ' Reference documents are skipped above; for any other opened document the collected ids are
      ' discarded before the consumer is asked for a total expiration.
      m_update = False
      m_table.Clear()
      m_consumer.TotalExpiration(Me)
    End Sub

    Private Sub OnUndoRedo(sender As Object, e As UndoRedoEventArgs)
      'Only react when the undo/redo command is done
      If Not (e.IsEndRecording OrElse e.IsEndUndo OrElse e.IsEndRedo) Then Return
      'Check if we need to reset anything, and do so.
      If m_update Then
        ' The consumer is called before the table is cleared, so it can still read the ids
        ' collected since the last reset through GuidTable.
        m_consumer.PartialExpiration(Me)
        m_table.Clear()
        m_update = False
      End If
    End Sub

    ''' <summary>
    ''' Id of the most recently deleted object; any later add or undelete clears it, so it can only
    ''' match an add that comes straight after the delete.
    ''' </summary>
    Private cache_eventId As Guid = Guid.Empty
    Private Sub OnObjectAdded(sender As Object, e As RhinoObjectEventArgs)
      'For undo conditions, the id numbers should match
      If (m_update AndAlso cache_eventId.Equals(e.ObjectId)) Then
        ' An add that reuses the id just deleted, while an update is already pending, is swallowed
        ' here rather than handled as a new event.
        cache_eventId = Guid.Empty
        Return
      End If
      cache_eventId = Guid.Empty
      HandleObjectEvent(e)
    End Sub

    Private Sub OnObjectDeleted(sender As Object, e As RhinoObjectEventArgs)
      cache_eventId = e.ObjectId
      HandleObjectEvent(e)
    End Sub
    Private Sub OnObjectUndeleted(sender As Object, e As RhinoObjectEventArgs)
      cache_eventId = Guid.Empty
      HandleObjectEvent(e)
    End Sub

    Private Sub HandleObjectEvent(e As RhinoObjectEventArgs)
      ' An id already in the table is ignored, so the first serial number recorded for it stays
      ' until the next reset.
      If m_table.ContainsKey(e.ObjectId) Then Return
      If Not m_consumer.IsRelevantEvent(e.TheObject) Then Return
      m_table.Add(e.ObjectId, e.TheObject.RuntimeSerialNumber)
      ' The flag is raised only for relevant objects, so irrelevant edits never cause an
      ' expiration on undo or redo.
      m_update = True
    End Sub

    Public ReadOnly Property GuidTableCount As Integer
      Get
        If m_table Is Nothing Then
          Return 0
        Else
          Return m_table.Count
        End If
      End Get
    End Property

    Public ReadOnly Property GuidTable As SortedDictionary(Of Guid, UInt32)
      Get
        ' Returns the live dictionary rather than a copy; its contents are cleared at every reset.
        Return m_table
      End Get
    End Property

  End Class

End Namespace
