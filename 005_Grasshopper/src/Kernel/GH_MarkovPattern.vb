' A GH_MarkovPattern holds a fixed Guid sequence and a list of GH_MarkovOutcome entries, each an
' Id with a valence that AppendOutcome raises when the same Id is appended again.
' RemoveInsignificantOutcomes and Simplify prune that list, with valence below 2 counting as
' insignificant.
Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents a Markov chain outcome
  ''' </summary>
  Public Class GH_MarkovOutcome
    Private _Id As Guid
    Private _Valence As Long

    Public Sub New(ByVal newId As System.Guid)
      _Id = newId
    End Sub
    Public Sub New(ByVal newId As Guid, ByVal newValence As Long)
      _Id = newId
      Me.Valence = newValence
    End Sub
    Public Sub New(ByVal other As GH_MarkovOutcome)
      Me.New(other.Id, other.Valence)
    End Sub

    Public ReadOnly Property Id() As Guid
      Get
        Return _Id
      End Get
    End Property

    Public Property Valence() As Long
      Get
        Return _Valence
      End Get
      Set(ByVal value As Long)
        _Valence = value
      End Set
    End Property

    Public ReadOnly Property IsInsignificant() As Boolean
      Get
        ' Valence 0 or 1 is insignificant, so an outcome appended only once is pruned by
        ' RemoveInsignificantOutcomes.
        Return Me.Valence < 2
      End Get
    End Property

    Public Sub IncreaseValence()
      Me.Valence += 1
    End Sub

    Public Sub DecreaseValence()
      ' Decrement stops at zero; the Valence setter itself accepts negative values.
      If Me.Valence > 0 Then
        Me.Valence -= 1
      End If
    End Sub
  End Class


  ''' <summary>
  ''' Represents a temporal pattern
  ''' </summary>
  Public Class GH_MarkovPattern
    Implements IComparable(Of GH_MarkovPattern)
    Private ReadOnly _pattern As Guid()
    Private ReadOnly _outcomes As New List(Of GH_MarkovOutcome)()


    Public Sub New()
    End Sub
    Public Sub New(ByVal ParamArray pat As Guid())
      ' Cloned so later edits to the caller's array do not change this pattern; Nothing leaves
      ' _pattern Nothing and Depth 0.
      If pat IsNot Nothing Then _pattern = DirectCast(pat.Clone(), Guid())
    End Sub
    Public Sub New(ByVal other As GH_MarkovPattern)
      ' The pattern array is cloned again and each outcome is copied, so the two patterns share no
      ' mutable state.
      MyClass.New(other._pattern)
      For Each o As GH_MarkovOutcome In other._outcomes
        _outcomes.Add(New GH_MarkovOutcome(o))
      Next
    End Sub

    Public Function CompareTo(ByVal other As GH_MarkovPattern) As Integer Implements IComparable(Of GH_MarkovPattern).CompareTo
      ' Compares Guids position by position over this pattern's length; both patterns must be
      ' non-null and other at least as long, and a pattern matching the start of other's compares
      ' as 0.
      For i As Integer = 0 To _pattern.Length - 1
        Dim rc As Integer = _pattern(i).CompareTo(other._pattern(i))
        If rc <> 0 Then Return rc
      Next
      Return 0
    End Function


    Public ReadOnly Property Depth() As Integer
      Get
        If Me._pattern Is Nothing Then
          Return 0
        Else
          Return Me._pattern.Length
        End If
      End Get
    End Property

    Public ReadOnly Property MaximumValence() As Long
      Get
        Dim rc As Long = 0
        For Each o As GH_MarkovOutcome In Me.Outcomes
          rc = Math.Max(rc, o.Valence)
        Next
        Return rc
      End Get
    End Property

    Public ReadOnly Property Pattern() As Guid()
      Get
        Return _pattern
      End Get
    End Property

    Public ReadOnly Property Outcomes() As List(Of GH_MarkovOutcome)
      Get
        Return _outcomes
      End Get
    End Property

    Public ReadOnly Property IsInsignificant() As Boolean
      Get
        If _outcomes Is Nothing Then Return True
        If _outcomes.Count = 0 Then Return True
        For i As Integer = 0 To _outcomes.Count - 1
          If Not _outcomes(i).IsInsignificant Then Return False
        Next
        Return True
      End Get
    End Property

    Public Sub RemoveInsignificantOutcomes()
      If _outcomes.Count = 0 Then Return
      For i As Integer = Me._outcomes.Count - 1 To 0 Step -1
        If Me._outcomes(i).IsInsignificant Then
          Me._outcomes.RemoveAt(i)
        End If
      Next
    End Sub

    ''' <summary>
    ''' A known Id gets its valence raised by 1; an unknown Id is added with valence 1.
    ''' </summary>
    Public Sub AppendOutcome(ByVal id As Guid)
      For i As Integer = 0 To _outcomes.Count - 1
        If _outcomes(i).Id = id Then
          _outcomes(i).IncreaseValence()
          Return
        End If
      Next
      _outcomes.Add(New GH_MarkovOutcome(id, 1))
    End Sub
    Public Sub AppendOutcome(ByVal outcome As GH_MarkovOutcome)
      For i As Integer = 0 To _outcomes.Count - 1
        If _outcomes(i).Id = outcome.Id Then
          _outcomes(i).Valence += outcome.Valence
          Return
        End If
      Next
      ' Stores a copy, so later changes to the caller's outcome do not affect this list.
      _outcomes.Add(New GH_MarkovOutcome(outcome))
    End Sub

    ''' <summary>
    ''' E.g. valences 7, 2, 10, 1, 3 sort to 10, 7, 3, 2, 1; maxAge = 10 \ 4 = 2 and maxCnt = 5 \ 2
    ''' = 2, so indices 4 to 2 go and 10 and 7 stay, both being at least 2. Fewer than 4 outcomes
    ''' are left untouched.
    ''' </summary>
    Public Sub Simplify()
      If Me.Outcomes.Count < 4 Then Return
      Me.Outcomes.Sort(AddressOf Me.ValenceComparison)

      Dim maxAge As Long = Me.MaximumValence \ 4
      Dim maxCnt As Integer = Me.Outcomes.Count \ 2

      ' Walks backward so RemoveAt never shifts an index still to be visited.
      For i As Integer = Me.Outcomes.Count - 1 To 0 Step -1
        If i >= maxCnt Then
          Me.Outcomes.RemoveAt(i)
        Else
          If Me.Outcomes(i).Valence < maxAge Then
            Me.Outcomes.RemoveAt(i)
          End If
        End If
      Next
    End Sub

    Private Function ValenceComparison(ByVal a As GH_MarkovOutcome, ByVal b As GH_MarkovOutcome) As Integer
      ' Negated to sort by descending valence.
      Return -a.Valence.CompareTo(b.Valence)
    End Function
  End Class
End Namespace
