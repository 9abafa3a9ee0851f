' Watches Rhino document events and turns them into new solutions of one definition. Deleting or
' undeleting an object looks up its id in a table filled by CreateUUIDList, expires the active
' objects registered for that id, and sets a pending-update flag. The solution then runs when the
' command ends or when undo recording or redo ends, and the flag clears. Opening a document always
' solves with everything expired. Every override does nothing while the definition's
' RespondToRhinoEvents is false.
Imports Grasshopper.Display
Imports Grasshopper.Kernel


Namespace Grasshopper.Kernel

  Public Class EH_EventServer
    Inherits RMA.Rhino.MRhinoEventWatcher

    Protected m_Definition As EH_Definition
    Protected m_UUID_list As New EH_UUID_Lut
    Protected m_UpdateRequired As Boolean = False

    ''' <summary>
    ''' The watcher is registered and enabled before the definition is stored, and the handlers use
    ''' m_Definition without a null check.
    ''' </summary>
    Sub New(ByVal nNetwork As EH_Definition)
      MyBase.Register()
      MyBase.Enable(True)
      m_Definition = nNetwork
    End Sub

    ''' <summary>
    ''' Clearing the flag means later command ends do not solve again until another watched object
    ''' changes.
    ''' </summary>
    Public Sub OnInputChanged(ByVal bExpireEverything As Boolean)
      m_Definition.NewSolution(bExpireEverything)
      m_UpdateRequired = False
    End Sub
    Public Overrides Sub OnEndOpenDocument(ByRef doc As RMA.Rhino.MRhinoDoc, ByVal filename As String, ByVal bMerge As Boolean, ByVal bReference As Boolean)
      If Not (m_Definition.RespondToRhinoEvents) Then Exit Sub
      OnInputChanged(True)
    End Sub
    Public Overrides Sub OnEndCommand(ByVal command As RMA.Rhino.IRhinoCommand, ByVal context As RMA.Rhino.IRhinoCommandContext, ByVal rc As RMA.Rhino.IRhinoCommand.result)
      If Not (m_Definition.RespondToRhinoEvents) Then Exit Sub
      If (m_UpdateRequired) Then
        OnInputChanged(False)
      End If
    End Sub

    Public Overrides Sub UndoEvent(ByVal undo_event As RMA.Rhino.IRhinoEventWatcher.undo_event, ByVal undo_record_serialnumber As UInteger, ByVal cmd As RMA.Rhino.IRhinoCommand)
      If Not (m_Definition.RespondToRhinoEvents) Then Exit Sub
      ' Only solves if a delete or undelete of a registered id set the flag.
      If Not (m_UpdateRequired) Then Exit Sub
      Select Case undo_event
        Case RMA.Rhino.IRhinoEventWatcher.undo_event.end_recording
          OnInputChanged(False)
        Case RMA.Rhino.IRhinoEventWatcher.undo_event.end_redo
          OnInputChanged(False)
      End Select
    End Sub

    Public Overrides Sub OnDeleteObject(ByRef doc As RMA.Rhino.MRhinoDoc, ByRef obj As RMA.Rhino.MRhinoObject)
      If Not (m_Definition.RespondToRhinoEvents) Then Exit Sub
      If HandleUUIDEvent(obj.Attributes().m_uuid) > 0 Then m_UpdateRequired = True
    End Sub

    Public Overrides Sub OnUnDeleteObject(ByRef doc As RMA.Rhino.MRhinoDoc, ByRef obj As RMA.Rhino.MRhinoObject)
      If Not (m_Definition.RespondToRhinoEvents) Then Exit Sub
      If HandleUUIDEvent(obj.Attributes().m_uuid) > 0 Then m_UpdateRequired = True
    End Sub

    ''' <summary>
    ''' Returns how many objects were expired, so zero means no object registered this id.
    ''' </summary>
    Public Function HandleUUIDEvent(ByVal uuid As System.Guid) As Integer
      Dim lst As List(Of IEH_ActiveObject) = m_UUID_list.Objects(uuid)

      Dim cnd As EH_Conduit = Nothing
      If Not (m_Definition Is Nothing) Then cnd = m_Definition.Conduit

      For Each obj As IEH_ActiveObject In lst
        obj.ExpireSolution(False)
      Next

      Return lst.Count
    End Function

    Public Sub DestroyUUIDList()
      m_UUID_list.DestroyCache()
    End Sub
    Public Sub CreateUUIDList()
      ' The table is rebuilt from scratch on each call, so ids from earlier registrations do not
      ' remain.
      DestroyUUIDList()
      For Each obj As IEH_DefinitionObject In m_Definition.Objects
        If (TypeOf obj Is IEH_ActiveObject) Then
          CType(obj, IEH_ActiveObject).RegisterRemoteUUIDs(m_UUID_list)
        End If
      Next
    End Sub

  End Class

End Namespace
