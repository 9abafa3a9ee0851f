Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Holds the best results of one search around Start: fixed-length parallel lists of squared
  ''' distances and indices, sorted ascending, with empty slots (Double.MaxValue, -1) only at the
  ''' tail.
  ''' </summary>
  Public Class Node3Proximity

    ''' <summary>
    ''' Initializes a new <see cref="Node3Proximity">proximity</see> instance.
    ''' </summary>
    ''' <param name="search_start">The node that will be at the center of the search.</param>
    ''' <param name="search_start_index">The index of the node that will be at the center of the search.</param>
    Public Sub New(search_start As Node3, search_start_index As Integer)
      Me.New(search_start, search_start_index, 1)
    End Sub

    ''' <summary>
    ''' Initializes a new <see cref="Node3Proximity">proximity</see> instance.
    ''' </summary>
    ''' <param name="search_start">The node that will be at the center of the search.</param>
    ''' <param name="search_start_index">The index of the node that will be at the center of the search.</param>
    ''' <param name="max_results">The maximum number of results.</param>
    Public Sub New(search_start As Node3, search_start_index As Integer, max_results As Integer)
      m_base = search_start
      m_base_index = search_start_index
      ' Raised to at least one, since RegisterNode always reads slot MaximumCount - 1.
      m_max_count = Math.Max(max_results, 1)
      ResetLists()
    End Sub

    ''' <summary>
    ''' Initializes a new <see cref="Node3Proximity">proximity</see> instance.
    ''' </summary>
    ''' <param name="search_start">The node that will be at the center of the search.</param>
    ''' <param name="search_start_index">The index of the node that will be at the center of the search.</param>
    ''' <param name="max_results">The maximum number of results.</param>
    ''' <param name="min_distance">The minimum acceptable distance.</param>
    ''' <param name="max_distance">The maximum acceptable distance.</param>
    Public Sub New(search_start As Node3, search_start_index As Integer, max_results As Integer, min_distance As Double, max_distance As Double)
      Me.New(search_start, search_start_index, max_results)
      m_min_distance = min_distance
      m_max_distance = max_distance

      ' Radii of 1e150 or more are taken as unbounded, so the squared limit never overflows to
      ' infinity.
      If m_max_distance >= Math.Sqrt(1.0E+300) Then
        m_max_2 = Double.MaxValue
      Else
        m_max_2 = m_max_distance ^ 2.0
      End If

      ' A negative minimum turns the lower limit off; squaring it would instead turn, for example,
      ' -2 into a limit of 4.
      If m_min_distance < 0.0 Then
        m_min_2 = Double.MinValue
      Else
        m_min_2 = m_min_distance ^ 2.0
      End If
    End Sub


#Region "members"
    Protected m_max_count As Integer = 1
    Protected m_cur_count As Integer = 0
    Protected m_min_distance As Double = Double.MinValue
    Protected m_max_distance As Double = Double.MaxValue
    Protected m_min_2 As Double = Double.MinValue
    Protected m_max_2 As Double = Double.MaxValue
    Protected m_base As Node3
    Protected m_base_index As Integer = -1
    Protected m_D As New List(Of Double)()
    Protected m_I As New List(Of Integer)()
#End Region


    ''' <summary>
    ''' Fills every slot with the empty marker so both lists always hold MaximumCount entries and
    ''' stay sorted for the BinarySearch in RegisterNode. Needed before reusing the instance for
    ''' another search.
    ''' </summary>
    Public Sub ResetLists()
      m_cur_count = 0
      m_D.Clear()
      m_I.Clear()
      m_D.Capacity = m_max_count
      m_I.Capacity = m_max_count
      For i As Integer = 1 To m_max_count
        m_D.Add(Double.MaxValue)
        m_I.Add(-1)
      Next
    End Sub


    ''' <summary>
    ''' Gets the node that is at the center of the proximity search.
    ''' </summary>
    Public ReadOnly Property Start() As Node3
      Get
        Return m_base
      End Get
    End Property

    ''' <summary>
    ''' Gets the index of the node that is at the center of the proximity search.
    ''' </summary>
    Public ReadOnly Property StartIndex() As Integer
      Get
        Return m_base_index
      End Get
    End Property

    ''' <summary>
    ''' Gets the maximum amount of node stored in the proximity collections.
    ''' </summary>
    Public ReadOnly Property MaximumCount() As Integer
      Get
        Return m_max_count
      End Get
    End Property
    ''' <summary>
    ''' Gets the amount of nodes currently stored in the proximity collections. 
    ''' This is also the amount of valid indices in the proximity index list.
    ''' </summary>
    Public ReadOnly Property CurrentCount() As Integer
      Get
        Return m_cur_count
      End Get
    End Property

    Public ReadOnly Property MinSearchRadius() As Double
      Get
        Return m_min_distance
      End Get
    End Property
    Public ReadOnly Property MaxSearchRadius() As Double
      Get
        Return m_max_distance
      End Get
    End Property

    Public ReadOnly Property MinSearchRadiusSquared() As Double
      Get
        Return m_min_2
      End Get
    End Property
    Public ReadOnly Property MaxSearchRadiusSquared() As Double
      Get
        Return m_max_2
      End Get
    End Property

    Public ReadOnly Property NearestPoint() As Integer
      Get
        If m_cur_count = 0 Then Return -1
        Return m_I(0)
      End Get
    End Property
    Public ReadOnly Property FurthestPoint() As Integer
      Get
        If m_cur_count = 0 Then Return -1
        Return m_I(m_cur_count - 1)
      End Get
    End Property
    ''' <summary>
    ''' With no results the nearest and furthest properties return sentinels, not distances:
    ''' Double.MinValue for nearest, Double.MaxValue for furthest.
    ''' </summary>
    Public ReadOnly Property NearestDistance() As Double
      Get
        If m_cur_count = 0 Then Return Double.MinValue
        Return Math.Sqrt(m_D(0))
      End Get
    End Property
    Public ReadOnly Property NearestDistanceSquared() As Double
      Get
        If m_cur_count = 0 Then Return Double.MinValue
        Return m_D(0)
      End Get
    End Property
    Public ReadOnly Property FurthestDistance() As Double
      Get
        If m_cur_count = 0 Then Return Double.MaxValue
        Return Math.Sqrt(m_D(m_cur_count - 1))
      End Get
    End Property
    Public ReadOnly Property FurthestDistanceSquared() As Double
      Get
        If m_cur_count = 0 Then Return Double.MaxValue
        Return m_D(m_cur_count - 1)
      End Get
    End Property

    ''' <summary>
    ''' Filled slots form a prefix, so stopping at the first -1 returns exactly CurrentCount
    ''' indices, nearest first.
    ''' </summary>
    Public ReadOnly Property IndexList() As List(Of Integer)
      Get
        Dim L As New List(Of Integer)(m_max_count)
        For i As Integer = 0 To m_I.Count - 1
          If m_I(i) < 0 Then Exit For
          L.Add(m_I(i))
        Next
        Return L
      End Get
    End Property
    ''' <summary>
    ''' Converts the stored squared distances back to distances.
    ''' </summary>
    Public ReadOnly Property DistanceList() As List(Of Double)
      Get
        Dim L As New List(Of Double)(m_max_count)
        For i As Integer = 0 To m_I.Count - 1
          If m_I(i) < 0 OrElse m_D(i) < 0.0 Then Exit For
          L.Add(Math.Sqrt(m_D(i)))
        Next
        Return L
      End Get
    End Property

    ''' <summary>
    ''' Both values are squared. d1 is the last slot rather than the last filled one, so it stays
    ''' Double.MaxValue until the list is full; with no results d0 is Double.MaxValue too, unlike
    ''' NearestDistanceSquared.
    ''' </summary>
    Public Sub DistanceRange(ByRef d0 As Double, ByRef d1 As Double)
      If m_cur_count = 0 Then
        d0 = Double.MaxValue
        d1 = Double.MaxValue
      Else
        d0 = m_D(0)
        d1 = m_D(m_D.Count - 1)
      End If
    End Sub

    ''' <summary>
    ''' Returns True only when the node was stored. The start index is never stored, and a distance
    ''' exactly on either limit is accepted.
    ''' </summary>
    Public Function RegisterNode(node As Node3, index As Integer) As Boolean
      If index = m_base_index Then Return False

      Dim d2 As Double = m_base.DistanceSquared(node)

      ' check to see if we've gone over the min or max distance
      If d2 < m_min_2 Then Return False
      If d2 > m_max_2 Then Return False

      ' List.BinarySearch returns the complement of the insertion point when no equal value
      ' exists; Xor -1 undoes it. Example: squared distances {1, 4, MaxValue} and d2 = 2 give -2,
      ' then 1.
      Dim i As Integer = m_D.BinarySearch(d2)
      If i < 0 Then
        i = i Xor -1
      End If

      ' points are worse than the ones we already have
      If i = m_max_count Then Return False

      ' if we're on the last item and the last item is clear, we're filling up
      ' implictly this only happens at the tail of D and I if they are only partially populated
      If Not (m_I(m_max_count - 1) >= 0) Then
        ' A free last slot means the list is not full, so the insertion only pushes out an empty
        ' slot and the count grows; when full, the shift drops the worst result and the count
        ' stays.
        m_cur_count += 1
      End If

      If i = m_max_count - 1 Then
        ' just replace the last item if we're replacing the last item
        m_I(i) = index
        m_D(i) = d2
      Else
        ' otherwise check if we're adding to the empty slot
        ' or if we need to shift everything over
        If m_I(i) < 0 Then
          ' shift empty slot
          m_I(i) = index
          m_D(i) = d2
        Else
          ' shift everything over
          For copy As Integer = m_max_count - 1 To i + 1 Step -1
            ' Copies from the back so each entry moves before it is overwritten; for example slots
            ' {1, 4, 9} with d2 = 2 at i = 1 become {1, 2, 4} and 9 falls off.
            m_I(copy) = m_I(copy - 1)
            m_D(copy) = m_D(copy - 1)
          Next
          m_I(i) = index
          m_D(i) = d2
        End If
      End If

      Return True
    End Function
  End Class
End Namespace
