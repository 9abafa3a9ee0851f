' Moves a set of document objects one step of a force layout: CreateNodeList wraps each object to
' be moved in a node, CreateContext supplies the objects that push them away, and Sort computes
' every node's forces and then moves each node.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Expressions
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Sorting

  Public Class GH_NetworkSorter

#Region "members"

    Protected m_nodes As New List(Of GH_NetworkSorterNode)()
    Protected m_context As List(Of IGH_DocumentObject)

#End Region ' members

#Region "construction"

    Public Sub CreateNodeList(ByVal objs As List(Of IGH_DocumentObject))
      m_nodes.Clear()
      m_nodes.Capacity = objs.Count

      For Each target As IGH_DocumentObject In objs
        Dim node As New GH_NetworkSorterNode(target)
        m_nodes.Add(node)
      Next
    End Sub
    Public Sub CreateContext(ByVal objs As List(Of IGH_DocumentObject))

      m_context = objs

    End Sub

#End Region ' construction

#Region "Methods"

    ''' <summary>
    ''' CreateContext must have run first or this throws; an empty node list does nothing. All
    ''' forces are computed in the first loop before any object moves, so objects moved early don't
    ''' alter the forces on later nodes; bDamp scales and bLimit clamps each node's step.
    ''' </summary>
    Public Sub Sort(Optional ByVal bDamp As Single = 1.0F, Optional ByVal bLimit As Single = 100.0F)

      If (m_context Is Nothing) Then
        Throw New Exception("Context hasn't been constructed")
      End If

      If (m_nodes.Count = 0) Then
        Return
      End If

      For Each node As GH_NetworkSorterNode In m_nodes
        node.ConstructLinkForces()
        node.ConstructNodeForces(m_context)
      Next

      For Each node As GH_NetworkSorterNode In m_nodes
        node.AdjustTarget(bDamp, bLimit)
      Next

    End Sub

#End Region ' Methods

  End Class
End Namespace
