' Defines the small index records used by the Delaunay code. Face holds the three vertex indices
' of a triangle, and Edge holds a sorted pair of vertex indices with a count. Face offers copying,
' a validity test and membership tests. Edge stores its pair so that the smaller index is A, which
' lets CompareTo sort edges by A then B and places equal undirected edges next to each other.
Imports System.Diagnostics

Namespace Grasshopper.Kernel.Geometry.Delaunay
  <DebuggerDisplay("{DebuggerDisplay()}")>
  Public Class Face
    Public A, B, C As Integer

    Public Sub New()
      ' -1 marks an unassigned corner, so a Face built this way fails IsValid.
      A = -1 : B = -1 : C = -1
    End Sub

    Public Sub New(nA As Integer, nB As Integer, nC As Integer)
      A = nA : B = nB : C = nC
    End Sub

    Public Sub New(other As Face)
      A = other.A : B = other.B : C = other.C
    End Sub

    Public Function Duplicate() As Face
      Return New Face(Me)
    End Function

    Public Sub [Set](nA As Integer, nB As Integer, nC As Integer)
      A = nA : B = nB : C = nC
    End Sub

    Public Sub [Set](other As Face)
      A = other.A : B = other.B : C = other.C
    End Sub

    Public ReadOnly Property IsValid() As Boolean
      Get
        ' A face is valid only when all three indices are non-negative and pairwise distinct; for
        ' example (3, 5, 3) passes the sign checks but fails at A = C.
        If A < 0 Then Return False
        If B < 0 Then Return False
        If C < 0 Then Return False

        If A = B Then Return False
        If A = C Then Return False
        If B = C Then Return False

        Return True
      End Get
    End Property
    ''' <summary>
    ''' Detect whether or not this face contains a vertex index.
    ''' </summary>
    Public Function ContainsVertex(index As Integer) As Boolean
      If index = A Then Return True
      If index = B Then Return True
      If index = C Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Detect whether or not this face contains an edge defined by two vertex indices.
    ''' </summary>
    Public Function ContainsEdge(E0 As Integer, E1 As Integer) As Boolean
      ' A degenerate edge is never contained. Otherwise each endpoint must match some corner, and
      ' order is ignored, so (2, 7) and (7, 2) both match face (7, 4, 2).
      If E0 = E1 Then Return False
      If A <> E0 AndAlso B <> E0 AndAlso C <> E0 Then Return False
      If A <> E1 AndAlso B <> E1 AndAlso C <> E1 Then Return False
      Return True
    End Function

    Public ReadOnly Property DebuggerDisplay() As String
      Get
        Return [String].Format("{0}, {1}, {2}", A, B, C)
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Implements integer data on which the sorting and comparison can 
  ''' be performed using the values of A followed by B.
  ''' </summary>
  <DebuggerDisplay("{DebuggerDisplay()}")>
  Public Structure Edge
    Implements IComparable(Of Edge)

    Public A, B, N As Integer

    Public Sub New(nA As Integer, nB As Integer, Optional nN As Integer = 1)
      ' Stores the pair sorted so that A <= B; New Edge(9, 4) gives A = 4 and B = 9, which makes
      ' the edge independent of direction.
      If nA < nB Then
        A = nA
        B = nB
      Else
        A = nB
        B = nA
      End If
      ' N defaults to 1 and takes no part in CompareTo.
      N = nN
    End Sub

    Public Function CompareTo(other As Edge) As Integer Implements IComparable(Of Edge).CompareTo
      ' Orders by A, then by B, so (1, 3) sorts before (1, 5), which sorts before (2, 0).
      If A = other.A Then
        Return B.CompareTo(other.B)
      Else
        Return A.CompareTo(other.A)
      End If
    End Function

    Public ReadOnly Property DebuggerDisplay() As String
      Get
        Return [String].Format("{0}, {1} ({2})", A, B, N)
      End Get
    End Property
  End Structure
End Namespace
