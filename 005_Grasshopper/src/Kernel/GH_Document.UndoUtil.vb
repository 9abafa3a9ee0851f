Imports System.ComponentModel

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Undo.Actions
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel

    Partial Public NotInheritable Class GH_Document

#Region "Undo Management"
        ''' <summary>
        ''' This type is hidden from editor completion lists but remains public. The constructor is
        ''' Friend, so each instance is created by, and bound to, a single owning document.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public NotInheritable Class GH_UndoUtil
            ''' <summary>
            ''' The owning document. Every record this helper pushes goes onto that document's undo
            ''' server.
            ''' </summary>
            Private m_doc As GH_Document
            Friend Sub New(owner As GH_Document)
                Me.m_doc = owner
            End Sub

            ''' <summary>
            ''' A null record is ignored: nothing is pushed and Guid.Empty is returned. The
            ''' Record*Event helpers never reach this case, because their Create*Event calls throw
            ''' on null before anything is pushed.
            ''' </summary>
            Public Function RecordEvent(record As GH_UndoRecord) As Guid

                If record Is Nothing Then
                    Return Guid.Empty
                End If

                m_doc.UndoServer.PushUndoRecord(record)
                Return record.Guid
            End Function
            ''' <summary>
            ''' Unlike the overload that takes a record, this overload and the next two have no null
            ''' check of their own. They always build a new record and push it.
            ''' </summary>
            Public Function RecordEvent(name As String, action As IGH_UndoAction) As Guid
                Dim record = New GH_UndoRecord(name, action)
                m_doc.UndoServer.PushUndoRecord(record)
                Return record.Guid
            End Function
            ''' <summary>
            ''' The ParamArray form lets callers pass several actions inline. They all end up in one
            ''' record, so they undo as a single step.
            ''' </summary>
            Public Function RecordEvent(name As String, ParamArray actions As IGH_UndoAction()) As Guid
                Dim record = New GH_UndoRecord(name, actions)
                m_doc.UndoServer.PushUndoRecord(record)
                Return record.Guid
            End Function
            Public Function RecordEvent(name As String, actions As IEnumerable(Of IGH_UndoAction)) As Guid
                Dim record = New GH_UndoRecord(name, actions)
                m_doc.UndoServer.PushUndoRecord(record)
                Return record.Guid
            End Function
            ''' <summary>
            ''' This forwards count unchanged to the document's undo server. Its result and the
            ''' effect on existing records are decided there.
            ''' </summary>
            Public Function MergeRecords(count As Integer) As Boolean
                Return m_doc.m_undoServer.MergeRecords(count)
            End Function

            ''' <summary>
            ''' Creates a new undo record with a pivot undo action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a pivot action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreatePivotEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_PivotAction(obj))
            End Function
            ''' <summary>
            ''' Records a pivot event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordPivotEvent(name As String, obj As IGH_DocumentObject) As Guid
                ' If obj is null, CreatePivotEvent throws first, so the undo stack is left
                ' untouched.
                Return RecordEvent(CreatePivotEvent(name, obj))
            End Function
            ''' <summary>
            ''' Creates a new undo record with pivot undo actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with pivot actions.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function CreatePivotEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As GH_UndoRecord
                If objs Is Nothing Then
                    Throw New ArgumentNullException("obj")
                End If

                ' An empty objs sequence still produces a record, just one with no actions. The
                ' Record variant pushes that empty record too.
                Dim actions As New List(Of IGH_UndoAction)

                ' Each object gets its own pivot action, in enumeration order, inside one shared
                ' record, so undo restores all of them together.
                For Each obj In objs
                    actions.Add(New GH_PivotAction(obj))
                Next

                Return New GH_UndoRecord(name, actions)
            End Function
            ''' <summary>
            ''' Records a pivot event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function RecordPivotEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As Guid
                ' A null objs throws before anything is pushed. An empty objs still pushes a
                ' record.
                Return RecordEvent(CreatePivotEvent(name, objs))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a layout undo action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a layout action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateLayoutEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_LayoutAction(obj))
            End Function
            ''' <summary>
            ''' Records a layout event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordLayoutEvent(name As String, obj As IGH_DocumentObject) As Guid
                Return RecordEvent(CreateLayoutEvent(name, obj))
            End Function
            ''' <summary>
            ''' Creates a new undo record with layout undo actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with layout actions.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function CreateLayoutEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As GH_UndoRecord
                If objs Is Nothing Then
                    Throw New ArgumentNullException("obj")
                End If

                ' This follows the same pattern as the pivot collection overload: one action per
                ' object in one record, and empty input gives an empty record.
                Dim actions As New List(Of IGH_UndoAction)

                For Each obj In objs
                    actions.Add(New GH_LayoutAction(obj))
                Next

                Return New GH_UndoRecord(name, actions)
            End Function
            ''' <summary>
            ''' Records a layout event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function RecordLayoutEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As Guid
                Return RecordEvent(CreateLayoutEvent(name, objs))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a nickname action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a nickname action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateNickNameEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_NickNameAction(obj))
            End Function
            ''' <summary>
            ''' Records a nickname event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordNickNameEvent(name As String, obj As IGH_DocumentObject) As Guid
                Return RecordEvent(CreateNickNameEvent(name, obj))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a hidden action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a hidden action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreatePreviewEvent(name As String, obj As IGH_ActiveObject) As GH_UndoRecord
                ' The preview event wraps a GH_HiddenAction and requires an IGH_ActiveObject
                ' rather than any document object.
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_HiddenAction(obj))
            End Function
            ''' <summary>
            ''' Records a preview event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordPreviewEvent(name As String, obj As IGH_ActiveObject) As Guid
                Return RecordEvent(CreatePreviewEvent(name, obj))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a locked action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a locked action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateEnabledEvent(name As String, obj As IGH_ActiveObject) As GH_UndoRecord
                ' The enabled event wraps a GH_LockedAction and, like the preview event, accepts
                ' only active objects.
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_LockedAction(obj))
            End Function
            ''' <summary>
            ''' Records a locked event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordEnabledEvent(name As String, obj As IGH_ActiveObject) As Guid
                Return RecordEvent(CreateEnabledEvent(name, obj))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a wire action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="param">Parameter to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a wire action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="param"/> is null.</exception>
            Public Function CreateWireEvent(name As String, param As IGH_Param) As GH_UndoRecord
                ' The wire event is built from a parameter, not a general document object.
                If param Is Nothing Then
                    Throw New ArgumentNullException(NameOf(param))
                End If

                Return New GH_UndoRecord(name, New GH_WireAction(param))
            End Function
            ''' <summary>
            ''' Records a wire event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="param">Parameter to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="param"/> is null.</exception>
            Public Function RecordWireEvent(name As String, param As IGH_Param) As Guid
                Return RecordEvent(CreateWireEvent(name, param))
            End Function
            ''' <summary>
            ''' Creates a new undo record with wire undo actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="params">Parameters to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with wire actions.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="params"/> is null.</exception>
            Public Function CreateWireEvent(name As String, params As IEnumerable(Of IGH_Param)) As GH_UndoRecord
                If params Is Nothing Then
                    Throw New ArgumentNullException(NameOf(params))
                End If

                ' The record is created empty and filled one action at a time. If params is empty,
                ' the record has no actions but is still returned, and the Record variant still
                ' pushes it.
                Dim urecord = New GH_UndoRecord(name)

                For Each [param] In params
                    ' Each parameter gets its own wire action. All of them share the one record,
                    ' so a single undo restores the wiring of every parameter listed.
                    Dim action = New GH_WireAction([param])
                    urecord.AddAction(action)
                Next

                Return urecord
            End Function
            ''' <summary>
            ''' Records a wire event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="params">Parameters to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="params"/> is null.</exception>
            Public Function RecordWireEvent(name As String, params As IEnumerable(Of IGH_Param)) As Guid
                Return RecordEvent(CreateWireEvent(name, params))
            End Function

            ''' <summary>
            ''' Creates a new undo record with an AddObject action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with an AddObject action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateAddObjectEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_AddObjectAction(obj))
            End Function
            ''' <summary>
            ''' Records an AddObject event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordAddObjectEvent(name As String, obj As IGH_DocumentObject) As Guid
                Return RecordEvent(CreateAddObjectEvent(name, obj))
            End Function
            ''' <summary>
            ''' Creates a new undo record with AddObject undo actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with AddObject actions.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function CreateAddObjectEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As GH_UndoRecord
                If objs Is Nothing Then
                    Throw New ArgumentNullException(NameOf(objs))
                End If

                ' Every object gets an add action in the same record. Duplicates in objs are not
                ' filtered, so they produce duplicate actions.
                Dim actions As New List(Of IGH_UndoAction)

                For Each obj In objs
                    actions.Add(New GH_AddObjectAction(obj))
                Next

                Return New GH_UndoRecord(name, actions)
            End Function
            ''' <summary>
            ''' Records a AddObject event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function RecordAddObjectEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As Guid
                Return RecordEvent(CreateAddObjectEvent(name, objs))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a RemoveObject action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a RemoveObject action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateRemoveObjectEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_RemoveObjectAction(obj))
            End Function
            ''' <summary>
            ''' Records a RemoveObject event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordRemoveObjectEvent(name As String, obj As IGH_DocumentObject) As Guid
                Return RecordEvent(CreateRemoveObjectEvent(name, obj))
            End Function
            ''' <summary>
            ''' Creates a new undo record with RemoveObject undo actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with RemoveObject actions.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function CreateRemoveObjectEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As GH_UndoRecord
                If objs Is Nothing Then
                    Throw New ArgumentNullException(NameOf(objs))
                End If

                ' The list holds the relay disconnect actions and the removal actions in that
                ' order.
                Dim actions As New List(Of IGH_UndoAction)

                For Each obj In objs
                    ' Every relay in the list is disconnected before any object gets its removal
                    ' action, so the disconnect actions from SafeDisconnect all come before the
                    ' removal actions in the record. This takes two passes over objs, so objs must
                    ' yield the same objects, in the same order, both times.
                    Dim relay = TryCast(obj, GH_Relay)
                    If relay IsNot Nothing Then
                        actions.AddRange(relay.SafeDisconnect())
                    End If
                Next

                ' This second pass adds one removal action per object, relays included. It runs
                ' after all disconnect actions have been collected, so a relay's wiring is
                ' captured before the relay itself is taken out.
                For Each obj In objs
                    actions.Add(New GH_RemoveObjectAction(obj))
                Next

                Return New GH_UndoRecord(name, actions)
            End Function
            ''' <summary>
            ''' Records a RemoveObject event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="objs">Objects to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="objs"/> is null.</exception>
            Public Function RecordRemoveObjectEvent(name As String, objs As IEnumerable(Of IGH_DocumentObject)) As Guid
                Return RecordEvent(CreateRemoveObjectEvent(name, objs))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a generic object action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a generic object action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreateGenericObjectEvent(name As String, obj As IGH_DocumentObject) As GH_UndoRecord
                ' The generic object event wraps a GH_GenericObjectAction around any document
                ' object; null is rejected as in the other single-object helpers.
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_GenericObjectAction(obj))
            End Function
            ''' <summary>
            ''' Records a generic object event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Object to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordGenericObjectEvent(name As String, obj As IGH_DocumentObject) As Guid
                Return RecordEvent(CreateGenericObjectEvent(name, obj))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a persistent data action. Does not record the undo event.
            ''' </summary>
            ''' <typeparam name="T">Type of parameter to record.</typeparam>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Parameter to record.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a persistent data action.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function CreatePersistentDataEvent(Of T As {Class, IGH_Goo})(name As String, obj As GH_PersistentParam(Of T)) As GH_UndoRecord
                ' T is limited to reference types that implement IGH_Goo, matching
                ' GH_PersistentParam(Of T).
                If obj Is Nothing Then
                    Throw New ArgumentNullException(NameOf(obj))
                End If

                Return New GH_UndoRecord(name, New GH_PersistentDataAction(Of T)(obj))
            End Function
            ''' <summary>
            ''' Records a persistent data event.
            ''' </summary>
            ''' <typeparam name="T">Type of parameter to record.</typeparam>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="obj">Parameter to record.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="ArgumentNullException">If <paramref name="obj"/> is null.</exception>
            Public Function RecordPersistentDataEvent(Of T As {Class, IGH_Goo})(name As String, obj As GH_PersistentParam(Of T)) As Guid
                ' The type argument is passed explicitly so that the matching
                ' GH_PersistentDataAction(Of T) is built.
                Return RecordEvent(CreatePersistentDataEvent(Of T)(name, obj))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a state removal action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="state">State.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a state removal action.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="state"/> is null.</exception>
            Public Function CreateRemoveStateEvent(name As String, stateIndex As Integer, state As GH_State) As GH_UndoRecord
                ' Only negative indices are rejected here. The exception type is
                ' IndexOutOfRangeException rather than an argument exception, and callers that
                ' catch by type depend on that.
                If stateIndex < 0 Then
                    Throw New IndexOutOfRangeException("stateIndex too low")
                End If

                If state Is Nothing Then
                    Throw New ArgumentNullException(NameOf(state))
                End If

                Return New GH_UndoRecord(name, New GH_RemoveStateAction(stateIndex, state))
            End Function
            ''' <summary>
            ''' Records a state removal event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="state">State.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="state"/> is null.</exception>
            Public Function RecordRemoveStateEvent(name As String, stateIndex As Integer, state As GH_State) As Guid
                Return RecordEvent(CreateRemoveStateEvent(name, stateIndex, state))
            End Function

            ''' <summary>
            ''' Creates a new undo record with a state addition action. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="state">State.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with a state addition action.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="state"/> is null.</exception>
            Public Function CreateAddStateEvent(name As String, stateIndex As Integer, state As GH_State) As GH_UndoRecord
                ' Same rule as for removal: the index must not be negative, and it is checked
                ' before the state.
                If stateIndex < 0 Then
                    Throw New IndexOutOfRangeException("stateIndex too low")
                End If

                ' The state must not be null, and this is checked only after the index check has
                ' passed.
                If state Is Nothing Then
                    Throw New ArgumentNullException(NameOf(state))
                End If

                Return New GH_UndoRecord(name, New GH_AddStateAction(stateIndex, state))
            End Function
            ''' <summary>
            ''' Records a state addition event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="state">State.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="state"/> is null.</exception>
            Public Function RecordAddStateEvent(name As String, stateIndex As Integer, state As GH_State) As Guid
                Return RecordEvent(CreateAddStateEvent(name, stateIndex, state))
            End Function

            ''' <summary>
            ''' Creates a new undo record with both state swap actions. Does not record the undo event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="oldState">Original state.</param>
            ''' <param name="newState">New state.</param>
            ''' <returns>New <see cref="GH_UndoRecord"/> with the required state swap actions.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="oldState"/> or <paramref name="newState"/> is null.</exception>
            Public Function CreateReplaceStateEvent(name As String, stateIndex As Integer, oldState As GH_State, newState As GH_State) As GH_UndoRecord
                ' Only the lower bound is checked here; an index past the end of the state list is
                ' not rejected by this method. The index check comes before the null checks, so a
                ' negative index with a null state raises IndexOutOfRangeException.
                If stateIndex < 0 Then
                    Throw New IndexOutOfRangeException("stateIndex too low")
                End If

                ' Both states are required. oldState is checked first, so when both are null the
                ' exception names oldState.
                If oldState Is Nothing Then
                    Throw New ArgumentNullException(NameOf(oldState))
                End If

                If newState Is Nothing Then
                    Throw New ArgumentNullException(NameOf(newState))
                End If

                ' Both actions use the same stateIndex, and the removal of oldState comes before
                ' the addition of newState. The swap is kept as a single record, so it undoes as
                ' one step.
                Return New GH_UndoRecord(name, New IGH_UndoAction() {
                                         New GH_RemoveStateAction(stateIndex, oldState),
                                         New GH_AddStateAction(stateIndex, newState)
                                         })
            End Function
            ''' <summary>
            ''' Records a state swap event.
            ''' </summary>
            ''' <param name="name">Name of undo record.</param>
            ''' <param name="stateIndex">State index.</param>
            ''' <param name="oldState">Original state.</param>
            ''' <param name="newState">New state.</param>
            ''' <returns>The Id of the new record.</returns>
            ''' <exception cref="IndexOutOfRangeException">If <paramref name="stateIndex"/> is negative.</exception>
            ''' <exception cref="ArgumentNullException">If <paramref name="oldState"/> or <paramref name="newState"/> is null.</exception>
            Public Function RecordReplaceStateEvent(name As String, stateIndex As Integer, oldState As GH_State, newState As GH_State) As Guid
                ' If any argument check fails, nothing is pushed.
                Return RecordEvent(CreateReplaceStateEvent(name, stateIndex, oldState, newState))
            End Function
        End Class
#End Region

        Friend ReadOnly Iterator Property CustomPreviewCaches As IEnumerable(Of IGH_CustomPreviewObject)
            Get
                ' Entries in m_drawList that are not an IGH_CustomPreviewObject are skipped, and
                ' every preview object is yielded in draw list order. For example, with
                ' [preview, preview, other, preview], all three preview objects are yielded.
                For i As Integer = 0 To m_drawList.Count - 1
                    Dim previewObject = TryCast(m_drawList(i), IGH_CustomPreviewObject)
                    ' Continue For skips the entry, so preview objects that appear later in the
                    ' draw list are still yielded.
                    If previewObject Is Nothing Then Continue For
                    Yield previewObject
                Next
            End Get
        End Property

#Region "Hook Sort Support"
        Partial Private Structure GH_HookSortElement
            Implements IComparable(Of GH_HookSortElement)

            Private m_hook As IGH_DocumentObject

            ''' <summary>
            ''' Sorts a hook by the pivot of its attributes, top to bottom and left to right.
            ''' </summary>
            Public Sub New(hook As IGH_DocumentObject, index As Integer)
                m_hook = hook
                m_index = index
                m_point = hook.Attributes.Pivot
            End Sub
            Public ReadOnly Property InputHook As GH_ClusterInputHook
                Get
                    Return TryCast(m_hook, GH_ClusterInputHook)
                End Get
            End Property
            Public ReadOnly Property OutputHook As GH_ClusterOutputHook
                Get
                    Return TryCast(m_hook, GH_ClusterOutputHook)
                End Get
            End Property

            ''' <summary>
            ''' This is the position of the element in the original sequence, used only to break
            ''' ties between equal points.
            ''' </summary>
            Private m_index As Integer
            ''' <summary>
            ''' The hook point used for the comparison. Y is compared before X.
            ''' </summary>
            Private m_point As PointF

            ''' <summary>
            ''' Points sort top to bottom by Y, then left to right by X. The stored index breaks
            ''' ties, so no two elements compare equal unless their indices also match. For example,
            ''' (10, 5) sorts before (0, 8) because its Y is smaller, and two hooks both at (3, 3)
            ''' sort by index.
            ''' </summary>
            Public Function CompareTo(other As GH_HookSortElement) As Integer Implements IComparable(Of GH_HookSortElement).CompareTo
                If m_point.Y < other.m_point.Y Then Return -1
                If m_point.Y > other.m_point.Y Then Return 1
                If m_point.X < other.m_point.X Then Return -1
                If m_point.X > other.m_point.X Then Return 1
                ' Falling back to the index gives a deterministic order for coincident points,
                ' even though the sort in use may not be stable.
                Return m_index.CompareTo(other.m_index)
            End Function
        End Structure
#End Region

#Region "Standard Layout"
        ''' <summary>
        ''' A node in the standard layout tree: one active object, its child nodes, and flags
        ''' recording whether its X and Y have already been adjusted.
        ''' </summary>
        Private Class LayoutNode

            Private _DocObject As IGH_ActiveObject
            Private _Children As List(Of LayoutNode)
            Private _Id As Guid
            Private _IsRoot As Boolean
            Private _AdjustedX As Boolean
            Private _AdjustedY As Boolean
            Private _Bounds As RectangleF

            Public ReadOnly Property DocObject As IGH_ActiveObject
                Get
                    Return Me._DocObject
                End Get
            End Property

            Public ReadOnly Property Children As List(Of LayoutNode)
                Get
                    Return Me._Children
                End Get
            End Property

            Public ReadOnly Property Id As Guid
                Get
                    Return Me._Id
                End Get
            End Property

            Public Property IsRoot As Boolean
                Get
                    Return Me._IsRoot
                End Get
                Set(value As Boolean)
                    Me._IsRoot = value
                End Set
            End Property

            Public Property AdjustedX As Boolean
                Get
                    Return Me._AdjustedX
                End Get
                Set(value As Boolean)
                    Me._AdjustedX = value
                End Set
            End Property

            Public Property AdjustedY As Boolean
                Get
                    Return Me._AdjustedY
                End Get
                Set(value As Boolean)
                    Me._AdjustedY = value
                End Set
            End Property

            Public Property Bounds As RectangleF
                Get
                    Return Me._Bounds
                End Get
                Set(value As RectangleF)
                    Me._Bounds = value
                End Set
            End Property

            ''' <summary>
            ''' obj and obj.Attributes must both be non-null. Both are read here without a check.
            ''' </summary>
            Public Sub New(obj As IGH_ActiveObject)
                Me._DocObject = obj
                ' Both adjustment flags start as False, so each axis is treated as unadjusted
                ' until it is set.
                Me.AdjustedX = False
                Me.AdjustedY = False
                ' The Id is read from the object once, at construction time.
                Me._Id = obj.InstanceGuid
                ' RectangleF is a structure, so this stores a copy of the current bounds. Later
                ' moves of the object's attributes do not change Bounds until it is assigned
                ' again.
                Me.Bounds = obj.Attributes.Bounds
                ' Every node starts as a root with no children.
                Me.IsRoot = True
                Me._Children = New List(Of LayoutNode)
            End Sub

        End Class
#End Region

#Region "Text Dot Preview"

        ''' <summary>
        ''' Holds the data needed to draw one text dot in the preview: position, text, font, text
        ''' height, colors, and whether it is selected.
        ''' </summary>
        Private Structure TextDotPreview

            Public Selected As Boolean
            Public Position As Rhino.Geometry.Point3d
            Public Text As String
            Public TextColor As Color
            ''' <summary>
            ''' The text height is stored as an Integer, so fractional heights cannot be held.
            ''' </summary>
            Public TextHeight As Integer
            Public TextFont As String
            Public FillColor As Color
            Public BorderColor As Color

        End Structure

#End Region

#Region "Delegates"
        Public Delegate Sub ContextChangedEventHandler(sender As Object, e As GH_DocContextEventArgs)
        Public Delegate Sub DefaultPreviewColourChangedEventHandler(colour As Color)
        Public Delegate Sub DefaultSelectedPreviewColourChangedEventHandler(colour As Color)
        Public Delegate Sub EnableSolutionsChangedEventHandler(state As Boolean)
        Public Delegate Sub EnabledChangedEventHandler(sender As Object, e As GH_DocEnabledEventArgs)
        Public Delegate Sub FilePathChangedEventHandler(sender As Object, e As GH_DocFilePathEventArgs)
        ''' <summary>
        ''' A predicate over active objects, used to choose which objects an operation applies to.
        ''' </summary>
        Public Delegate Function GH_ActiveObjectFilter(iObj As IGH_ActiveObject) As Boolean
        ''' <summary>
        ''' A callback that receives the document it was scheduled on.
        ''' </summary>
        Public Delegate Sub GH_ScheduleDelegate(doc As GH_Document)
        Public Delegate Sub ModifiedChangedEventHandler(sender As Object, e As GH_DocModifiedEventArgs)
        Public Delegate Sub ObjectsAddedEventHandler(sender As Object, e As GH_DocObjectEventArgs)
        Public Delegate Sub ObjectsDeletedEventHandler(sender As Object, e As GH_DocObjectEventArgs)
        Public Delegate Sub SettingsChangedEventHandler(sender As Object, e As GH_DocSettingsEventArgs)
        Public Delegate Sub SolutionEndEventHandler(sender As Object, e As GH_SolutionEventArgs)
        Public Delegate Sub SolutionStartEventHandler(sender As Object, e As GH_SolutionEventArgs)
        Public Delegate Sub UndoStateChangedEventHandler(sender As Object, e As GH_DocUndoEventArgs)
#End Region
    End Class

End Namespace
