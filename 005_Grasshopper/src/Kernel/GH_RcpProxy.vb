' Holds a named set of panel groups and keeps their id lists consistent. The copy constructor
' deep-copies every group, and the delete functions strip ids or empty groups in place, each
' returning how many entries it removed. Removing ids leaves their groups in place even when
' emptied; DeleteEmptyGroups is the separate step that drops them. Serialisation writes each group
' into its own indexed "Group" chunk that Read finds again by the same index.
Imports System.Linq
Imports System.Collections.Generic

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
Public Class GH_RcpProxy
    Implements GH_IO.GH_ISerializable

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal proxy_name As String)
        Me.m_name = proxy_name
    End Sub

    ''' <summary>
    ''' Each group is copied through GH_RcpGroup's copy constructor, so editing the copy's id lists
    ''' never touches the source.
    ''' </summary>
    Public Sub New(ByVal other As GH_RcpProxy)
        Me.m_name = other.m_name
        For Each gp As GH_RcpGroup In other.m_groups
            Me.m_groups.Add(New GH_RcpGroup(gp))
        Next
    End Sub
#End Region

#Region " Members "
    Private m_name As String
    Private m_groups As New List(Of GH_RcpGroup)
#End Region

#Region " Properties "
    Public Property Name() As String
        Get
            Return Me.m_name
        End Get
        Set(ByVal value As String)
            Me.m_name = value
        End Set
    End Property

    Public ReadOnly Property GroupCount() As Integer
        Get
            Return Me.m_groups.Count
        End Get
    End Property

    Public ReadOnly Property Groups() As List(Of GH_RcpGroup)
        Get
            Return Me.m_groups
        End Get
    End Property

    ''' <summary>
    ''' Sums across groups, counting an id once for each place it appears.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer
        Get
            Dim n As Integer = 0
            For Each gp As GH_RcpGroup In Me.m_groups
                n += gp.ItemCount
            Next
            Return n
        End Get
    End Property

#End Region

#Region " Additional functionality "
    ''' <summary>
    ''' Returns the number of entries removed, counting repeats: a group holding [A, B, A] against
    ''' another proxy holding A loses both A entries and adds 2.
    ''' </summary>
    Public Function DeleteOverlap(ByVal other As GH_RcpProxy) As Integer

        'Gather objects in the other group.
        Dim idUnion As New SortedDictionary(Of Guid, Boolean)
        For Each gp As GH_RcpGroup In other.m_groups
            For Each id As Guid In gp.Items
                ' Add throws on an existing key, so ids repeated across the other proxy's groups
                ' are skipped here.
                If (idUnion.ContainsKey(id)) Then Continue For
                idUnion.Add(id, True)
            Next
        Next

        Dim rc As Integer = 0

        'Remove those objects from our pack as well.
        For Each gp As GH_RcpGroup In Me.m_groups
            ' Walking backwards keeps RemoveAt from shifting items that haven't been checked yet.
            For i As Integer = gp.ItemCount - 1 To 0 Step -1
                If (idUnion.ContainsKey(gp.Items(i))) Then
                    gp.Items.RemoveAt(i)
                    rc += 1
                End If
            Next
        Next

        Return rc
    End Function

    ''' <summary>
    ''' Linear search through every group, stopping at the first match.
    ''' </summary>
    Public Function ContainsItem(ByVal id As Guid) As Boolean
        For Each gp As GH_RcpGroup In Me.m_groups
            If (gp.Items.Contains(id)) Then Return True
        Next
        Return False
    End Function

    Public Function DeleteItem(ByVal id As Guid) As Integer
        Dim rc As Integer = 0
        For Each gp As GH_RcpGroup In Me.m_groups
            ' Removes every occurrence in every group, not just the first.
            For i As Integer = gp.ItemCount - 1 To 0 Step -1
                If (gp.Items(i) = id) Then
                    gp.Items.RemoveAt(i)
                    rc += 1
                End If
            Next
        Next
        Return rc
    End Function

    Public Function DeleteEmptyGroups() As Integer
        Dim rc As Integer = 0
        ' Backwards for the same reason as the item loops: removals must not shift unvisited
        ' groups.
        For i As Integer = Me.m_groups.Count - 1 To 0 Step -1
            If (Me.m_groups(i).ItemCount = 0) Then
                Me.m_groups.RemoveAt(i)
                rc += 1
            End If
        Next
        Return rc
    End Function

#End Region

#Region " Serialization "
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        writer.SetString("Name", Me.m_name)
        writer.SetInt32("GroupCount", Me.m_groups.Count)
        Dim iG As Integer = 0
        For Each gp As GH_RcpGroup In Me.m_groups
            ' The chunk index matches the index Read passes to FindChunk, so groups come back in
            ' the same order.
            Dim c As GH_IWriter = writer.CreateChunk("Group", iG)
            gp.Write(c)
            iG += 1
        Next
        Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Me.m_name = reader.GetString("Name")
        ' Replaces the list, so groups loaded earlier are discarded rather than merged.
        Me.m_groups = New List(Of GH_RcpGroup)
        Dim num_groups As Integer = reader.GetInt32("GroupCount")
        For iG As Integer = 0 To num_groups - 1
            Dim c As GH_IReader = reader.FindChunk("Group", iG)
            ' A missing chunk is skipped, so after reading GroupCount can be lower than the stored
            ' count.
            If (c Is Nothing) Then Continue For

            Dim gp As New GH_RcpGroup
            gp.Read(c)
            Me.m_groups.Add(gp)
        Next
        Return True
    End Function
#End Region

End Class
End Namespace
