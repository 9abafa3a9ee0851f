' Undo record for an arbitrary change to one object, built on whole-object serialization.
' Construction stores the object's serialized state and its wire diagram. Internal_Undo swaps that
' stored state with the current one, and Internal_Redo simply calls it again, because a swap
' undoes itself.
Namespace Grasshopper.Kernel.Undo
Public Class GH_UndoAction_GenericObjectChange
        Inherits GH_ArchivedUndoAction
#Region " private members"
    ' GUID of the object we're messing with.
    Dim m_object_id As Guid
    ' Wires used by the object.
    Private m_wires As New GH_WireTopologyDiagram
#End Region
    Public Sub New(obj As IGH_DocumentObject)
        If obj Is Nothing Then
            Throw New ArgumentNullException("obj")
        End If
        Me.m_object_id = obj.InstanceGuid
        Me.m_wires = New GH_WireTopologyDiagram
        Me.m_wires.AppendDiagram(obj)
        Me.Serialize(obj)
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
        Dim obj = doc.FindObject(Me.m_object_id, False)
        If obj.Attributes Is Nothing Then Throw New GH_UndoException("Object attributes must exist for the GH_UndoAction_ChangeObject event")

        Dim wt As New GH_WireTopologyDiagram
        wt.AppendDiagram(obj)
        ' The current state and wires are captured first so the Finally block can store them for
        ' the next swap. Example: stored A, object now B; undo restores A and keeps B, then redo
        ' restores B and keeps A.
        Dim buf As Byte() = Me.SerializeToByteArray(obj)
        ' Existing connections are removed before the stored state is read, so afterwards only the
        ' stored diagram's wires remain.
        wt.DestroyConnections(doc, True)

        Try
            ' Deserialize.
            Me.Deserialize(obj)

            ' Remove all proxies.
            Dim attr_list As New List(Of IGH_Attributes)
            obj.Attributes.AppendToAttributeTree(attr_list)
            For Each attr In attr_list
                If TypeOf attr.DocObject Is IGH_Param Then
                    Dim param As IGH_Param = CType(attr.DocObject, IGH_Param)
                    param.ClearProxySources()
                End If
            Next

            ' Make wire connections.
            Me.m_wires.EnsureConnections(doc, True)
        Catch ex As Exception
            ' A failed restore is reported rather than rethrown; the swap in Finally and the
            ' expiry below still run.
            ASSERT_Util.ASSERT(New Guid("{CC49BADA-D4FB-4014-8410-6D9D9AFC01D7}"), "An error occured in the GH_UndoAction_GenericObjectChange class: " & ASSERT_Util.lf & ex.Message)
        Finally
            Me.m_data = buf
            Me.m_wires = wt
        End Try

        ' Expiring the solution and then re-laying out the top-level attributes makes the restored
        ' object solve again and redraw.
        obj.ExpireSolution(False)
        obj.Attributes.GetTopLevel.ExpireLayout()
        obj.Attributes.GetTopLevel.PerformLayout()
    End Sub
    Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
        Internal_Undo(doc)
    End Sub
End Class
End Namespace
