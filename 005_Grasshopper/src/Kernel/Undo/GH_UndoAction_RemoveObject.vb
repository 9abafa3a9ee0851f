Namespace Grasshopper.Kernel.Undo
''' <summary>
''' Undo step for a removed object: Undo rebuilds it from a snapshot, Redo removes it again.
''' </summary>
Public Class GH_UndoAction_RemoveObject
    Inherits GH_ArchivedUndoAction
#Region "members"
    Dim m_wires As New GH_WireTopologyDiagram
    ''' <summary>
    ''' Stays Integer.MaxValue when the object has no document, and is passed to AddObject unchanged
    ''' on Undo.
    ''' </summary>
    Dim m_object_index As Integer = Integer.MaxValue
    Dim m_object_id As Guid
    Dim m_type_id As Guid
#End Region
    ' Note: Wire IO data is collected upon construction of the undo record.
    Public Sub New(ByVal obj As IGH_DocumentObject)
        If obj Is Nothing Then Throw New ArgumentNullException("obj")

        'Get current index
        Dim doc As GH_Document = obj.OnPingDocument
        If doc IsNot Nothing Then
            Me.m_object_index = doc.Objects.IndexOf(obj)
        End If

        'Get carbon copy of document object
        'serializing and then immediately de-serializing the param the param will keep
        'it's original ID.

        Me.m_object_id = obj.InstanceGuid
        Me.m_type_id = obj.ComponentGuid

        ' Taken now, while the object and its wires still exist.
        Me.Serialize(obj)

        'Gather wire topology data
        Me.m_wires.AppendDiagram(obj)
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
        ' A fresh instance is emitted from the stored type id and then filled from the snapshot.
        Dim obj As IGH_DocumentObject = GH_InstanceServer.ComponentServer.EmitObject(Me.m_type_id)
        If (obj Is Nothing) Then Throw New NullReferenceException("Object type could not be reconstructed")
        If (obj.Attributes Is Nothing) Then obj.CreateAttributes()

        'Deserialize Input / Output data in the object
        Me.Deserialize(obj)

        'Add the object to the document
        doc.AddObject(obj, False, Me.m_object_index)

        'Fix dangling proxies.
        Dim tlAttributes As New List(Of IGH_Attributes)
        obj.Attributes.AppendToAttributeTree(tlAttributes)
        ' Proxy sources from the snapshot are cleared, so only the recorded wires get rebuilt.
        For Each attrib In tlAttributes
            If TypeOf attrib.DocObject Is IGH_Param Then
                Dim par As IGH_Param = CType(attrib.DocObject, IGH_Param)
                par.ClearProxySources()
            End If
        Next

        'Create proper connectivity
        Me.m_wires.EnsureConnections(doc, False)

        'Update component visuals to reflect new connectivity
        obj.Attributes.ExpireLayout()

        'Solve instance
        obj.ExpireSolution(False)
    End Sub
    Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
        Dim obj As IGH_DocumentObject = doc.FindObject(Me.m_object_id, True)
        If (obj Is Nothing) Then Throw New GH_UndoException("Object cannot be deleted again because it cannot be found")
        ' The snapshot and wires are taken again, so the next Undo restores the object as it was
        ' just before this removal.
        Me.Serialize(obj)
        Me.m_wires.Clear()
        Me.m_wires.AppendDiagram(obj)
        doc.RemoveObject(obj, False)
    End Sub
End Class
End Namespace
