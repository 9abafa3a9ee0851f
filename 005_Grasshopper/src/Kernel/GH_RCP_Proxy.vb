' Keeps a named list of GH_RCP_Group objects, each holding Guid items, and lets callers copy,
' query and prune them and save them in the GH_IO chunk format. The deletion methods walk each
' group's items from the last index down, so a removal never shifts an entry that has not yet been
' checked. Each deletion method returns how many entries it removed. Groups emptied by a deletion
' stay in place until DeleteEmptyGroups drops them. Write stores the name, a count and one indexed
' "Group" chunk per group, and Read expects that same layout back.
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel

    Public Class GH_RCP_Proxy
        Implements GH_ISerializable

        Private m_name As String

        Private m_groups As List(Of GH_RCP_Group)


        Sub New()
            Me.m_groups = New List(Of Grasshopper.Kernel.GH_RCP_Group)()
        End Sub

        Sub New(ByVal proxy_name As String)
            Me.m_groups = New List(Of Grasshopper.Kernel.GH_RCP_Group)()
            Me.m_name = proxy_name
        End Sub

        ''' <summary>
        ''' Builds a new group from each of the other proxy's groups, so the new proxy holds its own
        ''' group objects rather than sharing them.
        ''' </summary>
        Sub New(ByVal other As GH_RCP_Proxy)
            Me.m_groups = New List(Of Grasshopper.Kernel.GH_RCP_Group)()
            Me.m_name = other.m_name

            For Each group As GH_RCP_Group In other.m_groups
                m_groups.Add(New Grasshopper.Kernel.GH_RCP_Group(group))
            Next
        End Sub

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

        ''' <summary>
        ''' Returns the stored list itself, so a caller adding or removing groups through it changes
        ''' this proxy.
        ''' </summary>
        Public ReadOnly Property Groups() As List(Of GH_RCP_Group)
            Get
                Return Me.m_groups
            End Get
        End Property

        ''' <summary>
        ''' Sums the per-group counts, so a Guid held in two groups is counted twice; groups of 3
        ''' and 2 items give 5.
        ''' </summary>
        Public ReadOnly Property ItemCount() As Integer
            Get
                Dim num As Integer = 0

                For Each g As GH_RCP_Group In m_groups
                    num += g.ItemCount
                Next

                Return num
            End Get
        End Property

        ''' <summary>
        ''' Gathers every Guid in the other proxy into a sorted dictionary used as a set, then
        ''' removes each matching item here. For example, if the other proxy holds A and B and a
        ''' group here holds [A, C, A], the result is 2 and the group becomes [C].
        ''' </summary>
        Public Function DeleteOverlap(ByVal other As GH_RCP_Proxy) As Integer
            Dim dictionary As SortedDictionary(Of Guid, Boolean) = New SortedDictionary(Of Guid, Boolean)()

            For Each group As GH_RCP_Group In other.m_groups
                For Each guid As Guid In group.Items
                    If Not dictionary.ContainsKey(guid) Then
                        dictionary.Add(guid, True)
                    Else
                    End If
                Next
            Next

            Dim num As Integer = 0
            Dim num2 As Integer

            For Each group2 As GH_RCP_Group In Me.m_groups
                ' Counting down from the last index means RemoveAt only shifts items that have
                ' already been checked.
                num2 = group2.ItemCount - 1

                While num2 >= 0

                    If dictionary.ContainsKey(group2.Items(num2)) Then
                        group2.Items.RemoveAt(num2)
                        num += 1
                    End If

                    num2 -= 1
                End While
            Next

            Return num
        End Function

        ''' <summary>
        ''' Stops at the first group that contains the id.
        ''' </summary>
        Public Function ContainsItem(ByVal id As Guid) As Boolean
            For Each group As GH_RCP_Group In m_groups

                If group.Items.Contains(id) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Removes every occurrence of the id in every group, not just the first one found.
        ''' </summary>
        Public Overloads Function DeleteItem(ByVal id As System.Guid) As Integer
            Dim num As Integer = 0
            Dim num2 As Integer

            For Each group As GH_RCP_Group In m_groups
                num2 = group.ItemCount - 1

                While num2 >= 0

                    If group.Items(num2) = id Then
                        group.Items.RemoveAt(num2)
                        num += 1
                    End If

                    num2 -= 1
                End While
            Next

            Return num
        End Function

        Public Function DeleteEmptyGroups() As Integer
            Dim num As Integer = 0
            Dim num2 As Integer = Me.m_groups.Count - 1

            ' Walks backwards for the same reason as the item loops, so RemoveAt never skips the
            ' next group.
            While num2 >= 0

                If m_groups(num2).ItemCount = 0 Then
                    m_groups.RemoveAt(num2)
                    num += 1
                End If

                num2 -= 1
            End While

            Return num
        End Function

        Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            Dim chunk As GH_IWriter
            writer.SetString("Name", m_name)
            writer.SetInt32("GroupCount", m_groups.Count)
            Dim num As Integer = m_groups.Count - 1

            For i As Integer = 0 To num
                ' The chunk index i matches the index Read later passes to FindChunk.
                chunk = writer.CreateChunk("Group", i)
                m_groups(i).Write(chunk)
            Next

            Return True
        End Function

        Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            m_name = reader.GetString("Name")
            ' Replaces the list rather than appending, so earlier groups are discarded.
            m_groups = New List(Of Grasshopper.Kernel.GH_RCP_Group)()
            Dim count As Integer = reader.GetInt32("GroupCount")
            Dim chunk As GH_IReader
            Dim group As Grasshopper.Kernel.GH_RCP_Group
            Dim num As Integer = count - 1

            For i As Integer = 0 To num
                chunk = reader.FindChunk("Group", i)

                ' A missing chunk is skipped, so after reading there can be fewer groups than
                ' GroupCount states, and the method still returns True.
                If chunk Is Nothing Then
                Else
                    group = New Grasshopper.Kernel.GH_RCP_Group()
                    group.Read(chunk)
                    m_groups.Add(group)
                End If
            Next

            Return True
        End Function
    End Class
End Namespace
