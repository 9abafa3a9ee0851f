' Concrete undo actions, each recording one aspect of a document object, its wiring, or the
' document's state list. Most property actions store the old value and swap it with the object's
' current value on Undo, so Redo just calls Undo again and the two values alternate. Single-object
' actions derive from GH_ObjectUndoAction and receive the object already resolved by id.
' Whole-object and state actions derive from GH_ArchivedUndoAction and keep a binary chunk in
' m_data. Wiring is captured separately as a GH_WireTopologyDiagram and re-established after the
' object's data is restored.
Imports System.Drawing
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Undo.Actions

    ''' <summary>
    ''' Records an object's attribute pivot. Example: the pivot is captured at (10,20) before a drag
    ''' to (50,60); Undo puts the object back at (10,20) and keeps (50,60), and a later Redo swaps
    ''' them again.
    ''' </summary>
    Public Class GH_PivotAction
        Inherits GH_ObjectUndoAction

        Private m_pivot As PointF

        Public Sub New(ByVal obj As IGH_DocumentObject)
            MyBase.New(obj.InstanceGuid)

            m_pivot = obj.Attributes.Pivot
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            ' The current pivot must be read before it is overwritten, because it becomes the
            ' value the next Redo restores.
            Dim old_pivot As PointF = obj.Attributes.Pivot
            obj.Attributes.Pivot = m_pivot

            ' Layout is expired and then performed on the top-level attributes rather than on
            ' obj's own, so an object nested in another has its owner's layout refreshed too.
            obj.Attributes.GetTopLevel.ExpireLayout()
            obj.Attributes.GetTopLevel.PerformLayout()

            m_pivot = old_pivot
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Works like GH_PivotAction, but also swaps the attribute bounds, for changes that alter size
    ''' as well as position.
    ''' </summary>
    Public Class GH_LayoutAction
        Inherits GH_ObjectUndoAction

        Private m_pivot As PointF, m_bounds As RectangleF

        Public Sub New(ByVal obj As IGH_DocumentObject)
            MyBase.New(obj.InstanceGuid)

            m_pivot = obj.Attributes.Pivot
            m_bounds = obj.Attributes.Bounds
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            Dim old_pivot As PointF = obj.Attributes.Pivot, old_bounds As RectangleF = obj.Attributes.Bounds
            obj.Attributes.Pivot = m_pivot
            obj.Attributes.Bounds = m_bounds

            obj.Attributes.GetTopLevel.ExpireLayout()
            obj.Attributes.GetTopLevel.PerformLayout()

            m_pivot = old_pivot
            m_bounds = old_bounds
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Nickname and icon display mode are captured together and swapped as a pair.
    ''' </summary>
    Public Class GH_NickNameAction
        Inherits GH_ObjectUndoAction

        Private m_nickname As String
        Private m_iconmode As GH_IconDisplayMode

        Public Sub New(ByVal obj As IGH_DocumentObject)
            MyBase.New(obj.InstanceGuid)

            m_nickname = obj.NickName
            m_iconmode = obj.IconDisplayMode
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            Dim old_nickname As String = obj.NickName
            Dim old_iconmode As GH_IconDisplayMode = obj.IconDisplayMode

            obj.NickName = m_nickname
            obj.IconDisplayMode = m_iconmode

            obj.Attributes.GetTopLevel.ExpireLayout()
            obj.Attributes.GetTopLevel.PerformLayout()
            ' Raises a NickNameAccepted change on the object only after the new nickname and the
            ' layout are in place.
            obj.OnObjectChanged(GH_ObjectEventType.NickNameAccepted)

            m_nickname = old_nickname
            m_iconmode = old_iconmode
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Takes an IGH_ActiveObject at construction, but Object_Undo receives a general document
    ''' object, so the type is checked again there.
    ''' </summary>
    Public Class GH_LockedAction
        Inherits GH_ObjectUndoAction

        Private m_locked As Boolean

        Public Sub New(ByVal obj As IGH_ActiveObject)
            MyBase.New(obj.InstanceGuid)

            m_locked = obj.Locked
        End Sub

        ''' <summary>
        ''' Returns True so that the enclosing record reports that the solution must be recomputed
        ''' after a lock toggle.
        ''' </summary>
        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If Not TypeOf obj Is IGH_ActiveObject Then
                Throw New GH_UndoException("Object is not of type IGH_ActiveObject")
            End If

            Dim active_obj As IGH_ActiveObject = CType(obj, IGH_ActiveObject)

            Dim old_locked As Boolean = active_obj.Locked
            active_obj.Locked = m_locked

            ' Only the layout is expired here; unlike the pivot and nickname actions,
            ' PerformLayout is not called.
            active_obj.Attributes.GetTopLevel.ExpireLayout()

            m_locked = old_locked
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    Public Class GH_HiddenAction
        Inherits GH_ObjectUndoAction

        Private m_hidden As Boolean

        Public Sub New(ByVal obj As IGH_ActiveObject)
            MyBase.New(obj.InstanceGuid)

            ' Objects that are not previews have no Hidden flag. True is stored for them, and
            ' Object_Undo skips such objects, so the action then changes nothing.
            If TypeOf obj Is IGH_PreviewObject Then
                Me.m_hidden = CType(obj, IGH_PreviewObject).Hidden
            Else
                Me.m_hidden = True
            End If
        End Sub

        ''' <summary>
        ''' Reports a display expiry rather than a solution expiry, since only the preview flag
        ''' changes.
        ''' </summary>
        Public Overrides ReadOnly Property ExpiresDisplay() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If TypeOf obj Is IGH_PreviewObject Then
                Dim preview_obj As IGH_PreviewObject = CType(obj, IGH_PreviewObject)

                Dim old_hidden As Boolean = preview_obj.Hidden
                preview_obj.Hidden = m_hidden
                obj.Attributes.GetTopLevel.ExpireLayout()

                m_hidden = old_hidden
            End If

        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Swaps the icon display mode on its own, without the nickname that GH_NickNameAction also
    ''' records.
    ''' </summary>
    Public Class GH_IconDisplayAction
        Inherits GH_ObjectUndoAction

        Private m_display As GH_IconDisplayMode

        Public Sub New(ByVal obj As IGH_DocumentObject)
            MyBase.New(obj.InstanceGuid)

            Me.m_display = obj.IconDisplayMode
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            Dim old_display As GH_IconDisplayMode = obj.IconDisplayMode
            obj.IconDisplayMode = Me.m_display

            obj.Attributes.GetTopLevel.ExpireLayout()
            obj.Attributes.GetTopLevel.PerformLayout()

            m_display = old_display
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Holds a copy of the icon override. m_icon stays Nothing when the object has no override or
    ''' is not a GH_DocumentObject.
    ''' </summary>
    Public Class GH_IconOverrideAction
        Inherits GH_ObjectUndoAction

        Private m_icon As Bitmap

        Public Sub New(ByVal obj As IGH_DocumentObject)
            MyBase.New(obj.InstanceGuid)

            If TypeOf obj Is GH_DocumentObject Then
                Dim cmp As GH_DocumentObject = CType(obj, GH_DocumentObject)
                If cmp.m_icon_override IsNot Nothing Then
                    ' Clone takes an independent bitmap, so later changes to the object's own
                    ' override do not alter the stored copy.
                    Me.m_icon = CType(cmp.m_icon_override.Clone, Bitmap)
                End If
            End If
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If TypeOf obj Is GH_DocumentObject Then
                Dim cmp As GH_DocumentObject = CType(obj, GH_DocumentObject)

                ' The current override is cloned before SetIconOverride replaces it, and that
                ' clone is what the next Redo restores. When m_icon is Nothing, Nothing is passed
                ' on to SetIconOverride.
                Dim temp As Bitmap = cmp.m_icon_override
                If temp IsNot Nothing Then
                    temp = CType(temp.Clone, Bitmap)
                End If

                cmp.SetIconOverride(m_icon)
                m_icon = temp

            End If
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    Public Class GH_DataMatchingAction
        Inherits GH_ObjectUndoAction

        Private m_match As GH_DataComparison

        ''' <summary>
        ''' Records a component's DataComparison mode.
        ''' </summary>
        Public Sub New(ByVal obj As IGH_Component)
            MyBase.New(obj.InstanceGuid)

            m_match = obj.DataComparison
        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If Not TypeOf obj Is IGH_Component Then
                Throw New InvalidCastException("Undo object must be of type IGH_Component")
            End If

            Dim compo As IGH_Component = CType(obj, IGH_Component)

            Dim old_match As GH_DataComparison = compo.DataComparison
            compo.DataComparison = m_match

            m_match = old_match

            ' The component is expired after the swap, so any recomputation sees the restored
            ' matching mode.
            compo.ExpireSolution(False)
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Records a parameter's Reverse, Simplify and DataMapping settings together and swaps all
    ''' three on each Undo or Redo.
    ''' </summary>
    Public Class GH_DataModificationAction
        Inherits GH_ObjectUndoAction

        Private m_simplify As Boolean, m_reverse As Boolean, m_mapping As GH_DataMapping

        Public Sub New(ByVal obj As IGH_Param)
            MyBase.New(obj.InstanceGuid)

            Me.m_reverse = obj.Reverse
            Me.m_simplify = obj.Simplify
            Me.m_mapping = obj.DataMapping

        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If Not TypeOf obj Is IGH_Param Then
                Throw New InvalidCastException("Undo object must be of type IGH_Param")
            End If

            Dim par As IGH_Param = CType(obj, IGH_Param)

            Dim old_reverse As Boolean = par.Reverse, old_simplify As Boolean = par.Simplify, old_mapping As GH_DataMapping = par.DataMapping

            par.Reverse = Me.m_reverse
            par.Simplify = Me.m_simplify
            par.DataMapping = m_mapping


            Me.m_reverse = old_reverse
            Me.m_simplify = old_simplify
            Me.m_mapping = old_mapping

            par.ExpireSolution(False)
            ' When the parameter is an output, ExpireOwner is also called by name through
            ' Utility.InvokeMethodSafe, in addition to expiring the parameter itself.
            If par.Kind = GH_ParamKind.output Then Grasshopper.Utility.InvokeMethodSafe(par, "ExpireOwner")
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Swaps a parameter's wire display mode. No expiry is reported, and objects that are not
    ''' parameters are left unchanged.
    ''' </summary>
    Public Class GH_WireDisplayAction
        Inherits GH_ObjectUndoAction

        Private m_display As GH_ParamWireDisplay

        Public Sub New(ByVal obj As IGH_Param)
            MyBase.New(obj.InstanceGuid)

            Me.m_display = obj.WireDisplay
        End Sub

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

            If TypeOf obj Is IGH_Param Then
                Dim par As IGH_Param = CType(obj, IGH_Param)

                Dim old_display As GH_ParamWireDisplay = par.WireDisplay
                par.WireDisplay = Me.m_display

                m_display = old_display
            End If

        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Snapshots every source wire of one parameter, by source index, and restores exactly that set
    ''' on Undo, whatever sources were added or removed since.
    ''' </summary>
    Public Class GH_WireAction
        Inherits GH_UndoAction

        ''' <summary>
        ''' Only the parameter's id is kept, so the parameter is looked up again in the document on
        ''' each Undo or Redo.
        ''' </summary>
        Private m_wires As New GH_WireTopologyDiagram, m_param As Guid

        Public Sub New(ByVal param As IGH_Param)
            If param Is Nothing Then Throw New ArgumentNullException("m_param")
            Me.m_param = param.InstanceGuid

            For i As Integer = 0 To param.SourceCount - 1
                m_wires.Add(New GH_WireTopology(param, i))
            Next

        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            Dim param As IGH_Param = doc.FindParameter(Me.m_param)
            If param Is Nothing Then Throw New GH_UndoException("Parameter could not be found")

            ' The current sources must be captured before RemoveAllSources clears them, because
            ' they become the set the next Redo restores. Example: stored sources are A,B and
            ' current sources are A,C; after Undo the parameter has A,B and the action holds A,C.
            Dim wires As New GH_WireTopologyDiagram
            For i As Integer = 0 To param.SourceCount - 1
                wires.Add(New GH_WireTopology(param, i))
            Next

            param.RemoveAllSources()

            m_wires.EnsureConnections(doc, False)
            m_wires = wires
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            Me.Internal_Undo(doc)
        End Sub

    End Class

    ''' <summary>
    ''' Records an object that was added. The constructor keeps only the instance and type ids. The
    ''' serialized data and wiring are captured when Undo removes the object, so Redo throws unless
    ''' Undo ran first.
    ''' </summary>
    Public Class GH_AddObjectAction
        Inherits GH_UndoAction

        Private m_object_id As Guid, m_type_id As Guid
        Private m_object_data As Byte()
        Private m_wire_data As GH_WireTopologyDiagram

        Public Sub New(ByVal obj As IGH_DocumentObject)
            If obj Is Nothing Then Throw New ArgumentNullException("obj")
            m_object_id = obj.InstanceGuid
            m_type_id = obj.ComponentGuid
        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            Dim obj As IGH_DocumentObject = doc.FindObject(m_object_id, True)
            If obj Is Nothing Then Throw New NullReferenceException("Object could not be found")

            ' Object data and wires are captured before RemoveObject, so Redo rebuilds the object
            ' as it was when it was removed, not as it was when it was added.
            Dim chunk As New GH_LooseChunk("data")
            obj.Write(chunk)
            Me.m_object_data = chunk.Serialize_Binary

            Me.m_wire_data = New GH_WireTopologyDiagram
            Me.m_wire_data.AppendDiagram(obj)

            doc.RemoveObject(obj, False)
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            If m_object_data Is Nothing Then Throw New NullReferenceException("Redo data is missing")

            Dim chunk As New GH_LooseChunk("data")
            chunk.Deserialize_Binary(m_object_data)

            ' A new instance is emitted from the type id and filled from the chunk. Attributes are
            ' created first when the new instance has none.
            Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(m_type_id)
            If obj Is Nothing Then Throw New GH_UndoException("Objetc ID is unknown")
            If obj.Attributes Is Nothing Then obj.CreateAttributes()
            obj.Read(chunk)

            ' Integer.MaxValue is the insertion index, the same value GH_RemoveObjectAction falls
            ' back to when it has no index. Proxy sources are repaired before the stored wires are
            ' re-established.
            doc.AddObject(obj, False, Integer.MaxValue)
            doc.RepairProxySources()

            m_wire_data.EnsureConnections(doc, True)
        End Sub

    End Class

    ''' <summary>
    ''' Records an object being deleted, keeping its data, type id, instance id, position in
    ''' doc.Objects and wiring so that Undo can re-create it.
    ''' </summary>
    Public Class GH_RemoveObjectAction
        Inherits GH_ArchivedUndoAction

        Private m_wires As New GH_WireTopologyDiagram
        ''' <summary>
        ''' Stays Integer.MaxValue when the object has no document at construction.
        ''' </summary>
        Private m_object_index As Integer = Integer.MaxValue
        Private m_object_id As Guid, m_type_id As Guid


        Public Sub New(ByVal obj As IGH_DocumentObject)
            If obj Is Nothing Then Throw New ArgumentNullException("obj")

            Dim doc As GH_Document = obj.OnPingDocument
            If doc IsNot Nothing Then
                m_object_index = doc.Objects.IndexOf(obj)
            End If

            m_object_id = obj.InstanceGuid
            m_type_id = obj.ComponentGuid

            ' The object is serialized and its wiring captured while it is still in the document.
            Me.Serialize(obj)
            Me.m_wires.AppendDiagram(obj)
        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(m_type_id)
            If obj Is Nothing Then Throw New NullReferenceException("Object type could not be reconstructed")
            If obj.Attributes Is Nothing Then obj.CreateAttributes()

            Me.Deserialize(obj)
            ' The new object is inserted at the index recorded at construction.
            doc.AddObject(obj, False, m_object_index)

            ' Every attribute in the new object's tree is walked, and each parameter's proxy
            ' sources are cleared before the recorded wires are re-established.
            Dim atts As New List(Of IGH_Attributes)
            obj.Attributes.AppendToAttributeTree(atts)
            For Each att As IGH_Attributes In atts
                If TypeOf att.DocObject Is IGH_Param Then
                    CType(att.DocObject, IGH_Param).ClearProxySources()
                End If
            Next

            Me.m_wires.EnsureConnections(doc, False)

            obj.Attributes.ExpireLayout()
            obj.ExpireSolution(False)
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            Dim obj As IGH_DocumentObject = doc.FindObject(m_object_id, True)
            If obj Is Nothing Then Throw New GH_UndoException("Object cannot be deleted again because it cannot be found")
            ' Data and wiring are captured again before the object is removed, because it may have
            ' changed since Undo restored it. The next Undo then restores this newer state.
            Serialize(obj)

            m_wires.Clear()
            m_wires.AppendDiagram(obj)

            doc.RemoveObject(obj, False)
        End Sub

    End Class

    ''' <summary>
    ''' Records the full state of one object and its wiring at construction. Each Undo or Redo then
    ''' swaps that snapshot with the object's current state.
    ''' </summary>
    Public Class GH_GenericObjectAction
        Inherits GH_ArchivedUndoAction

        Private m_wires As New GH_WireTopologyDiagram
        Private m_object_id As Guid

        Public Sub New(ByVal obj As IGH_DocumentObject)
            If obj Is Nothing Then Throw New ArgumentNullException("obj")
            m_object_id = obj.InstanceGuid

            m_wires = New GH_WireTopologyDiagram
            m_wires.AppendDiagram(obj)

            Me.Serialize(obj)
        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)

            Dim obj As IGH_DocumentObject = doc.FindObject(m_object_id, False)
            If obj.Attributes Is Nothing Then
                Throw New GH_UndoException("Object attributes must exist for the GH_UndoAction_ChangeObject event")
            End If

            Dim temp_wires As New GH_WireTopologyDiagram
            temp_wires.AppendDiagram(obj)

            ' Current state and wires are captured before anything changes; they become the
            ' snapshot the next Redo restores.
            Dim temp_data As Byte() = Me.SerializeToByteArray(obj)

            ' Current connections are destroyed before the stored data is read back, and the
            ' stored wires are connected only afterwards.
            temp_wires.DestroyConnections(doc, True)

            Dim compo As IGH_Component
            Try
                Me.Deserialize(obj)

                Dim attlist As New List(Of IGH_Attributes)
                obj.Attributes.AppendToAttributeTree(attlist)

                For Each att As IGH_Attributes In attlist
                    If TypeOf att.DocObject Is IGH_Param Then
                        CType(att.DocObject, IGH_Param).ClearProxySources()
                    End If
                Next

                Me.m_wires.EnsureConnections(doc, True)

            Catch ex As Exception
                ' A failure while restoring is reported through Tracing.Assert rather than
                ' rethrown, and the method continues to the expiry steps.
                Tracing.Assert(New Guid("{CC49BADA-D4FB-4014-8410-6D9D9AFC01D7}"), "An error occured in the GH_UndoAction_GenericObjectChange class: " & Environment.NewLine & ex.Message)
            Finally
                ' The Finally block installs the pre-call snapshot even when restoring failed, so
                ' the next call restores what was there before this one.
                Me.m_data = temp_data
                Me.m_wires = temp_wires
            End Try

            If TypeOf obj Is IGH_Param AndAlso CType(obj, IGH_Param).Kind = GH_ParamKind.output Then Grasshopper.Utility.InvokeMethodSafe(obj, "ExpireOwner")

            obj.ExpireSolution(False)

            ' For a component, each input parameter is expired as well as the component itself.
            compo = TryCast(obj, IGH_Component)
            If compo IsNot Nothing Then
                For Each par As IGH_Param In compo.Params.Input
                    par.ExpireSolution(False)
                Next
            End If

            obj.Attributes.GetTopLevel.ExpireLayout()
            obj.Attributes.GetTopLevel.PerformLayout()
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            Me.Internal_Undo(doc)
        End Sub

    End Class

    ''' <summary>
    ''' Records the persistent data of a GH_PersistentParam(Of T) as a binary chunk.
    ''' </summary>
    Public Class GH_PersistentDataAction(Of T As {Class, IGH_Goo})
        Inherits GH_ObjectUndoAction

        Private m_data As Byte()

        Public Sub New(ByVal obj As GH_PersistentParam(Of T))
            MyBase.New(obj.InstanceGuid)

            m_data = SerializePersistentData(obj)
        End Sub

        Public Overrides ReadOnly Property ExpiresSolution() As Boolean
            Get
                Return True
            End Get
        End Property

        Private Function SerializePersistentData(ByVal obj As GH_PersistentParam(Of T)) As Byte()


            ' An empty parameter is recorded as Nothing rather than as an empty chunk. Example: a
            ' parameter with no values is given one value; Undo clears it and reads nothing back,
            ' and stores the one value for Redo.
            If obj.PersistentDataCount = 0 Then Return Nothing

            Dim chunk As New GH_LooseChunk("persistent_data")
            CType(obj.PersistentData, GH_IO.GH_ISerializable).Write(chunk)
            Return chunk.Serialize_Binary

        End Function

        Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            If Not TypeOf obj Is GH_PersistentParam(Of T) Then Throw New GH_UndoException("Parameter is of a wrong type")
            Dim par As GH_PersistentParam(Of T) = CType(obj, GH_PersistentParam(Of T))

            Dim old_data As Byte() = SerializePersistentData(par)
            ' The data is cleared before reading, so the restored set replaces the current values
            ' instead of adding to them.
            par.PersistentData.Clear()

            If Me.m_data IsNot Nothing Then
                Dim chunk As New GH_LooseChunk("persistent_data")
                chunk.Deserialize_Binary(m_data)
                CType(par.PersistentData, GH_IO.GH_ISerializable).Read(chunk)
            End If

            par.ExpireSolution(False)

            m_data = old_data
        End Sub

        Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
            Me.Object_Undo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Records a state inserted into doc.StateServer at m_index. Undo removes that index, and Redo
    ''' deserializes the stored GH_State and inserts it there again.
    ''' </summary>
    Public Class GH_AddStateAction
        Inherits GH_ArchivedUndoAction

        Private m_index As Integer = -1

        Public Sub New(ByVal index As Integer, ByVal state As GH_State)
            If index < 0 Then Throw New IndexOutOfRangeException("index too low")
            If state Is Nothing Then Throw New ArgumentNullException("state")
            m_index = index

            Me.Serialize(state)
        End Sub

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            doc.StateServer.RemoveAt(m_index)
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            Dim state As New GH_State
            Me.Deserialize(state)

            doc.StateServer.Insert(m_index, state)
        End Sub

        ''' <summary>
        ''' The index is written under StateIndex before the base data and state, so a persisted
        ''' action can be replayed.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            writer.SetInt32("StateIndex", m_index)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Read follows the same order as Write: the index first, then the base data and state.
            reader.TryGetInt32("StateIndex", m_index)
            Return MyBase.Read(reader)
        End Function

    End Class

    ''' <summary>
    ''' Mirror of GH_AddStateAction for a removed state: Undo inserts the stored state back at
    ''' m_index, and Redo removes it again.
    ''' </summary>
    Public Class GH_RemoveStateAction
        Inherits GH_ArchivedUndoAction

        Private m_index As Integer = -1

        Public Sub New(ByVal index As Integer, ByVal state As GH_State)
            If index < 0 Then Throw New IndexOutOfRangeException("index too low")
            If state Is Nothing Then Throw New ArgumentNullException("state")
            m_index = index
            Me.Serialize(state)
        End Sub

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            Dim state As New GH_State
            Me.Deserialize(state)

            doc.StateServer.Insert(m_index, state)
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            doc.StateServer.RemoveAt(m_index)
        End Sub

        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            writer.SetInt32("StateIndex", m_index)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            reader.TryGetInt32("StateIndex", m_index)
            Return MyBase.Read(reader)
        End Function

    End Class

End Namespace
