' Builds a graph of wire connections between the parameters of a document and answers which
' parameters feed into a given one or read from it. GH_ConnectivityDiagram makes one
' GH_ConnectivityNode per parameter, fills each node's inputs from that parameter's sources, and
' then derives every node's outputs by reversing those links. GH_ConnectivityDisparity compares a
' full diagram with a diagram of a subset and splits a node's links into those that stay inside
' the subset and those that cross its border.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Parameters
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel
  Public Class GH_ConnectivityNode

#Region " Members "
    ''' <summary>
    ''' Instance ID of the parameter this node stands for.
    ''' </summary>
    Friend m_id As Guid
    ''' <summary>
    ''' IDs of the sources wired into this parameter; a proxy source is recorded by its proxy ID.
    ''' </summary>
    Friend m_in As New List(Of Guid)
    ''' <summary>
    ''' IDs of the parameters that list this one as a source; the diagram fills this only after all
    ''' nodes exist.
    ''' </summary>
    Friend m_out As New List(Of Guid)
#End Region

#Region " Constructor(s) "
    Friend Sub New(ByVal node_id As Guid)
      m_id = node_id
    End Sub

#Region " Properties "
    Public ReadOnly Property [NodeID] As Guid
      Get
        Return Me.m_id
      End Get
    End Property
    Public ReadOnly Property [NodeIn] As ObjectModel.ReadOnlyCollection(Of Guid)
      Get
        ' The read-only wrapper shows later changes to the list instead of holding a copy.
        Return Me.m_in.AsReadOnly()
      End Get
    End Property
    Public ReadOnly Property [NodeOut] As ObjectModel.ReadOnlyCollection(Of Guid)
      Get
        Return Me.m_out.AsReadOnly()
      End Get
    End Property
#End Region

    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Copies the ID and puts both link lists into new lists, so later changes to either node's
    ''' links do not affect the other.
    ''' </summary>
    Public Sub New(ByVal other As GH_ConnectivityNode)
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.m_id = other.m_id
      Me.m_in.AddRange(other.m_in)
      Me.m_out.AddRange(other.m_out)
    End Sub
#End Region

#Region " Protected Methods "
    Friend Sub AddInput(ByVal id As Guid)
      ' Adds an ID only once; repeated calls with the same ID leave the list unchanged.
      If Not (Me.m_in.Contains(id)) Then Me.m_in.Add(id)
    End Sub
    Friend Sub AddOutput(ByVal id As Guid)
      If Not (Me.m_out.Contains(id)) Then Me.m_out.Add(id)
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Describes input and output connectivity between components.
  ''' </summary>
  Public Class GH_ConnectivityDiagram

    ''' <summary>
    ''' Nodes keyed and sorted by parameter instance ID, so Keys(i) and Values(i) belong to the same
    ''' node.
    ''' </summary>
    Private m_top As New SortedList(Of Guid, GH_ConnectivityNode)

    Public Sub New(ByVal doc As GH_Document)
      If (doc Is Nothing) Then Throw New ArgumentNullException("doc")

      For Each att As IGH_Attributes In doc.Attributes

        Dim obj As IGH_DocumentObject = att.DocObject
        ' Only parameters become nodes; other document objects are skipped.
        If (TypeOf obj Is IGH_Param) Then

          Dim prm As IGH_Param = CType(obj, IGH_Param)
          Dim con_node As New GH_ConnectivityNode(prm.InstanceGuid)
          For Each src As IGH_Param In prm.Sources
            If (TypeOf src Is GH_ProxyParameter) Then
              ' A proxy source contributes its ProxyGuid; if no node has that ID, the second pass
              ' records no output link for it.
              con_node.m_in.Add(CType(src, GH_ProxyParameter).ProxyGuid)
            Else
              con_node.m_in.Add(src.InstanceGuid)
            End If
          Next
          ' SortedList.Add throws if two parameters share an instance ID.
          Me.m_top.Add(prm.InstanceGuid, con_node)

        End If
      Next

      ' This second pass runs after every node exists, so each input can be matched to its node;
      ' for a parameter B with source A, B.m_in already holds A, and this pass adds B to A.m_out.
      For i As Integer = 0 To Me.m_top.Count - 1
        Dim con_node As GH_ConnectivityNode = Me.m_top.Values(i)
        For Each id As Guid In con_node.m_in

          Dim index As Integer = Me.m_top.IndexOfKey(id)
          If (index >= 0) Then
            ' Keys(i) is the ID of the node whose inputs are being walked.
            Me.m_top.Values(index).m_out.Add(Me.m_top.Keys(i))
          End If

        Next
      Next
    End Sub
    Public Sub New(ByVal other As GH_ConnectivityDiagram)
      If (other Is Nothing) Then Throw New ArgumentNullException("other")

      For i As Integer = 0 To other.m_top.Count - 1
        Dim key As Guid = other.m_top.Keys(i)
        ' Each node is copied, so the new diagram shares no lists with the old one.
        Dim con_node As New GH_ConnectivityNode(other.m_top.Values(i))
        Me.m_top.Add(key, con_node)
      Next
    End Sub

    ''' <summary>
    ''' Gets a read-only collection of ID's for all nodes in this diagram.
    ''' </summary>
    Public ReadOnly Property Nodes() As ObjectModel.ReadOnlyCollection(Of Guid)
      Get
        ' Returns a snapshot of the keys in Guid order; later changes to the diagram do not show
        ' in it.
        Return New List(Of Guid)(Me.m_top.Keys).AsReadOnly()
      End Get
    End Property
    ''' <summary>
    ''' Gets the total count of nodes in this diagram.
    ''' </summary>
    Public ReadOnly Property NodeCount() As Integer
      Get
        Return Me.m_top.Count
      End Get
    End Property
    ''' <summary>
    ''' Gets the node for a specified ID.
    ''' </summary>
    Default Public ReadOnly Property Node(ByVal id As Guid) As GH_ConnectivityNode
      Get
        Dim index As Integer = Me.m_top.IndexOfKey(id)
        ' An unknown ID gives Nothing instead of throwing.
        If (index < 0) Then Return Nothing
        Return Me.m_top.Values(index)
      End Get
    End Property
    Public Function ContainsID(ByVal id As Guid) As Boolean
      Return Me.m_top.ContainsKey(id)
    End Function

    ''' <summary>
    ''' Returns a new list, empty for an unknown ID, so callers may edit it without changing the
    ''' node.
    ''' </summary>
    Public Function GetAllInputs(ByVal id As Guid) As List(Of Guid)
      Dim inp As List(Of Guid) = New List(Of Guid)
      Dim index As Integer = Me.m_top.IndexOfKey(id)
      If (index >= 0) Then
        inp.AddRange(Me.m_top.Values(index).m_in)
      End If
      Return inp
    End Function
    Public Function GetAllOutputs(ByVal id As Guid) As List(Of Guid)
      Dim outp As List(Of Guid) = New List(Of Guid)
      Dim index As Integer = Me.m_top.IndexOfKey(id)
      If (index >= 0) Then
        outp.AddRange(Me.m_top.Values(index).m_out)
      End If
      Return outp
    End Function
  End Class

  ''' <summary>
  ''' Describes the difference between a topset and a subset of components.
  ''' </summary>
  Public Class GH_ConnectivityDisparity

    Private m_top As GH_ConnectivityDiagram
    Private m_sub As GH_ConnectivityDiagram

    ''' <summary>
    ''' Both diagrams are kept by reference; neither is copied.
    ''' </summary>
    Public Sub New(ByVal topset As GH_ConnectivityDiagram, ByVal subset As GH_ConnectivityDiagram)
      Me.m_top = topset
      Me.m_sub = subset
    End Sub

    Public ReadOnly Property [TopSet] As GH_ConnectivityDiagram
      Get
        Return Me.m_top
      End Get
    End Property
    Public ReadOnly Property [SubSet] As GH_ConnectivityDiagram
      Get
        Return Me.m_sub
      End Get
    End Property
    Public ReadOnly Property TopNodes As ObjectModel.ReadOnlyCollection(Of Guid)
      Get
        Return Me.m_top.Nodes
      End Get
    End Property
    Public ReadOnly Property SubNodes As ObjectModel.ReadOnlyCollection(Of Guid)
      Get
        ' Returns Nothing when no subset diagram was given.
        If Me.m_sub Is Nothing Then Return Nothing
        Return Me.m_sub.Nodes
      End Get
    End Property

    ''' <summary>
    ''' Starts from every input of the node in the full diagram and drops the ones in the subset;
    ''' with inputs [A, B] and only A in the subset, the result is [B].
    ''' </summary>
    Public Function [ExternalInputs](ByVal id As Guid) As List(Of Guid)
      Dim inp As List(Of Guid) = Me.m_top.GetAllInputs(id)
      ' Walking backwards lets RemoveAt run without shifting the entries that are still to be
      ' checked.
      For i As Integer = inp.Count - 1 To 0 Step -1
        If (Me.m_sub.ContainsID(inp(i))) Then
          inp.RemoveAt(i)
        End If
      Next
      Return inp
    End Function
    ''' <summary>
    ''' Keeps only the inputs that are also in the subset; in the same example the result is [A].
    ''' </summary>
    Public Function [InternalInputs](ByVal id As Guid) As List(Of Guid)
      Dim inp As List(Of Guid) = Me.m_top.GetAllInputs(id)
      For i As Integer = inp.Count - 1 To 0 Step -1
        If (Not Me.m_sub.ContainsID(inp(i))) Then
          inp.RemoveAt(i)
        End If
      Next
      Return inp
    End Function
    ''' <summary>
    ''' Outputs of the node that lead outside the subset.
    ''' </summary>
    Public Function [ExternalOutputs](ByVal id As Guid) As List(Of Guid)
      Dim outp As List(Of Guid) = Me.m_top.GetAllOutputs(id)
      For i As Integer = outp.Count - 1 To 0 Step -1
        If (Me.m_sub.ContainsID(outp(i))) Then
          outp.RemoveAt(i)
        End If
      Next
      Return outp
    End Function
    ''' <summary>
    ''' Outputs of the node that stay within the subset.
    ''' </summary>
    Public Function [InternalOutputs](ByVal id As Guid) As List(Of Guid)
      Dim outp As List(Of Guid) = Me.m_top.GetAllOutputs(id)
      For i As Integer = outp.Count - 1 To 0 Step -1
        If (Not Me.m_sub.ContainsID(outp(i))) Then
          outp.RemoveAt(i)
        End If
      Next
      Return outp
    End Function

  End Class

End Namespace
