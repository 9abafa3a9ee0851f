' Undo record for a change to one parameter's incoming wires. Construction stores one
' GH_WireTopology per source. Internal_Undo looks the parameter up again by its instance GUID and
' swaps the stored sources with the current ones; Internal_Redo repeats the swap.
Namespace Grasshopper.Kernel.Undo
Public Class GH_UndoAction_WireEvent
    Inherits GH_UndoAction
#Region "members"
    Private m_wires As New GH_WireTopologyDiagram
    Private m_param As Guid
#End Region
    Public Sub New(param As IGH_Param)
        If param Is Nothing Then
            Throw New ArgumentNullException("m_param")
        End If

        Me.m_param = param.InstanceGuid
        For i = 0 To param.SourceCount - 1
            Me.m_wires.Add(New GH_WireTopology(param, i))
        Next i
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Sub Internal_Undo(doc As GH_Document)
        Dim p As IGH_Param = doc.FindParameter(Me.m_param)
        If p Is Nothing Then Throw New GH_UndoException("Parameter could not be found")

        ' The current sources are recorded before anything is removed, so the next swap can
        ' restore them.
        Dim wires As New GH_WireTopologyDiagram
        For i As Integer = 0 To p.SourceCount - 1
            wires.Add(New GH_WireTopology(p, i))
        Next i

        ' All current sources are removed before the stored ones are reconnected, so the result
        ' holds only the stored wires.
        p.RemoveAllSources()
        Dim hint As String = Nothing
        Me.m_wires.EnsureConnections(doc, False)

        Me.m_wires = wires
    End Sub
    Protected Overrides Sub Internal_Redo(doc As GH_Document)
        Me.Internal_Undo(doc)
    End Sub
End Class
End Namespace
