' Undo record for an object that was added to a document. Construction keeps only the object's
' instance GUID and component GUID. Undoing snapshots the object's data and wires and then removes
' it; redoing rebuilds it from that snapshot. Redo therefore depends on an earlier undo having
' filled m_object_data, and it throws otherwise.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Undo
Public Class GH_UndoAction_AddObject
    Inherits GH_UndoAction
#Region "members"
    Dim m_object_id As Guid
    Dim m_type_id As Guid
    Dim m_object_data As Byte()
    Dim m_wire_data As GH_WireTopologyDiagram
#End Region
    Public Sub New(ByVal obj As IGH_DocumentObject)
        If (obj Is Nothing) Then
            Throw New ArgumentNullException("obj")
        End If

        Me.m_object_id = obj.InstanceGuid
        Me.m_type_id = obj.ComponentGuid
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
        Dim obj As IGH_DocumentObject = doc.FindObject(Me.m_object_id, True)
        If (obj Is Nothing) Then Throw New NullReferenceException("Object could not be found")
        Dim archive As New GH_LooseChunk("data")
        obj.Write(archive)
        ' The snapshot is taken at undo time, so redo restores the object as it was just before
        ' removal, including edits made after it was first added.
        Me.m_object_data = archive.Serialize_Binary()
        Me.m_wire_data = New GH_WireTopologyDiagram
        ' Wires are recorded while the object is still in the document, and EnsureConnections
        ' replays this diagram after redo.
        Me.m_wire_data.AppendDiagram(obj)
        doc.RemoveObject(obj, False)
    End Sub
    Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
        If (Me.m_object_data Is Nothing) Then Throw New NullReferenceException("Redo data is missing")
        'Deserialize the data in the action
        Dim archive As New GH_LooseChunk("data")
        archive.Deserialize_Binary(Me.m_object_data)

        'Actually emit the object
        Dim obj As IGH_DocumentObject = GH_InstanceServer.ComponentServer.EmitObject(Me.m_type_id)
        If obj Is Nothing Then
            Throw New GH_UndoException("Objetc ID is unknown")
        End If
        If obj.Attributes Is Nothing Then obj.CreateAttributes()

        'Set it's id and read data
        obj.Read(archive)

        'Add it to the mix
        doc.AddObject(obj, False)

        ' Runs after AddObject and before the wires are restored, once the object is part of the
        ' document again.
        doc.RepairProxySources()

        'Make the proper connections
        Me.m_wire_data.EnsureConnections(doc, True)

    End Sub
End Class
End Namespace
