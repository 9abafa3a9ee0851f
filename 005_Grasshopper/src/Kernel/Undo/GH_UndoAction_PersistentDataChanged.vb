' Undo record for the persistent data of a GH_PersistentParam(Of T). The data list is serialized
' to a byte array at construction. Object_Undo swaps it with the parameter's current list, and
' Object_Redo repeats the swap, so each call flips between the two states.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Undo
Public Class GH_UndoAction_PersistentDataChanged(Of T As {Class, IGH_Goo})
    Inherits GH_ObjectUndoAction

#Region "members"
    Private m_data As Byte()
#End Region

    Public Sub New(ByVal obj As GH_PersistentParam(Of T))
        MyBase.New(obj.InstanceGuid)
        m_data = SerializePersistentData(obj)
    End Sub

    Public Overrides ReadOnly Property ExpiresSolution As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an empty list. Otherwise it writes data_count plus one data chunk per
    ''' non-null item, indexed by that item's list position, and null items get no chunk. Example:
    ''' [a, Nothing, c] gives data_count 3 with chunks 0 and 2.
    ''' </summary>
    Private Function SerializePersistentData(ByVal obj As GH_PersistentParam(Of T)) As Byte()
        If obj.PersistentDataCount = 0 Then
            Return Nothing
        End If
        Dim lc As New GH_LooseChunk("persistent_data")
        lc.SetInt32("data_count", obj.PersistentDataCount)
        For i = 0 To obj.PersistentDataCount - 1
            Dim datum As T = obj.PersistentData(i)
            If (datum Is Nothing) Then Continue For

            Dim cc As GH_IWriter = lc.CreateChunk("data", i)
            datum.Write(cc)
        Next i

        Return lc.Serialize_Binary()
    End Function

    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
        If Not (TypeOf obj Is GH_PersistentParam(Of T)) Then
            Throw New GH_UndoException("Parameter is of a wrong type")
        End If

        Dim pp As GH_PersistentParam(Of T) = CType(obj, GH_PersistentParam(Of T))
        ' The current list is serialized before it is cleared, so it can be stored for the next
        ' swap.
        Dim buf As Byte() = SerializePersistentData(pp)
        pp.ClearPersistentData()
        ' Nothing stands for an empty list, so the cleared parameter stays empty in that case.
        If (m_data IsNot Nothing) Then
            Dim lc As New GH_LooseChunk("persistent_data")
            lc.Deserialize_Binary(m_data)

            Dim num_data As Integer = lc.GetInt32("data_count")
            For i = 0 To num_data - 1
                Dim cc As GH_IReader = lc.FindChunk("data", i)
                ' A missing chunk at this index means the item was Nothing when saved, so Nothing
                ' is added to keep later items at their original positions.
                If (cc Is Nothing) Then
                    pp.AddPersistentData(Nothing)
                Else
                    ' Activator requires T to have a public parameterless constructor; without one
                    ' this call throws.
                    Dim gh_obj As T = CType(Activator.CreateInstance(GetType(T)), T)
                    gh_obj.Read(cc)
                    pp.AddPersistentData(gh_obj)
                End If
            Next i
        End If
        pp.ExpireSolution(False)
        Me.m_data = buf
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
        Me.Object_Undo(doc, obj)
    End Sub

End Class
End Namespace
