' Defines integer predicates that share the IGH_Rule shape: Apply tests one number, Notation gives
' a text form, and Kind tags the rule type. Each rule keeps its settings in fields set by its
' constructor. The Number, Group, Range and Sequence rules take a negate flag, which inverts Apply
' and prefixes "!" to the notation. GH_RuleComplex holds other rules, evaluating each fragment's
' Apply in order and joining their notations with its and/or operators.
Imports System.Text

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Accepts every number; it differs from GH_RuleAnyNumber only in its "*" notation and its kind.
  ''' </summary>
  Public Class GH_RuleAnyNumbers
    Implements IGH_Rule

    Public Sub New()
    End Sub

    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      Return True
    End Function
    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Return "*"
      End Get
    End Property
    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.AnyNumbers
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Also accepts every number, with notation "?".
  ''' </summary>
  Public Class GH_RuleAnyNumber
    Implements IGH_Rule

    Public Sub New()
    End Sub

    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      Return True
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Return "?"
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.AnyNumber
      End Get
    End Property

  End Class

  Public Class GH_RuleNumber
    Implements IGH_Rule

    Private ReadOnly m_number As Integer
    Private ReadOnly m_negate As Boolean
    Public Sub New(ByVal number As Integer, ByVal negate As Boolean)
      m_number = number
      m_negate = negate
    End Sub

    ''' <summary>
    ''' Tests exact equality, or inequality when negated; the notation then reads, for example,
    ''' "!4".
    ''' </summary>
    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      If m_negate Then
        Return (number <> m_number)
      Else
        Return (number = m_number)
      End If
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Dim neg As String = String.Empty
        If m_negate Then neg = "!"
        Return String.Format("{0}{1}", neg, m_number)
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.Number
      End Get
    End Property
  End Class

  Public Class GH_RuleGroup
    Implements IGH_Rule

    Private ReadOnly m_numbers As New List(Of Integer)
    Private ReadOnly m_negate As Boolean

    ''' <summary>
    ''' Builds a sorted list without duplicates. BinarySearch returns the bitwise complement of the
    ''' insertion point when a value is absent, and Xor -1 turns that back into the insertion point.
    ''' Input {5,2,5,9} is stored as 2,5,9.
    ''' </summary>
    Public Sub New(ByVal numbers As IEnumerable(Of Integer), ByVal negate As Boolean)

      If numbers Is Nothing Then Throw New ArgumentNullException("numbers")
      m_negate = negate
      For Each N As Integer In numbers
        If m_numbers.Count = 0 Then
          m_numbers.Add(N)
        Else
          Dim idx As Integer = m_numbers.BinarySearch(N)
          If idx < 0 Then
            idx = idx Xor -1
            m_numbers.Insert(idx, N)
          End If
        End If
      Next

    End Sub

    ''' <summary>
    ''' Relies on the sorted order kept by the constructor. An empty group matches no number, or
    ''' every number when negated.
    ''' </summary>
    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      Dim rc As Boolean = (m_numbers.BinarySearch(number) >= 0)
      If m_negate Then rc = Not rc
      Return rc
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Dim neg As String = String.Empty
        If m_negate Then neg = "!"

        ' Writes an optional "!" followed by the numbers in parentheses, for example "!(2,5,9)".
        Return String.Format("{0}{1}{3}{2}", neg, "("c, ")"c, String.Join(",", m_numbers))
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.Group
      End Get
    End Property
  End Class

  Public Class GH_RuleRange
    Implements IGH_Rule

    Private ReadOnly m_min As Integer
    Private ReadOnly m_max As Integer
    Private ReadOnly m_negate As Boolean

    ''' <summary>
    ''' Orders the bounds here, so New(7, 3, False) covers 3 to 7.
    ''' </summary>
    Public Sub New(ByVal min As Integer, ByVal max As Integer, ByVal negate As Boolean)
      m_negate = negate
      m_min = System.Math.Min(min, max)
      m_max = System.Math.Max(min, max)
    End Sub

    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      ' Both ends are inclusive: for the range 3 to 7, 3 and 7 match and 8 does not.
      Dim rc As Boolean = (number >= m_min) AndAlso (Not (number > m_max))
      If m_negate Then rc = Not rc
      Return rc
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Dim neg As String = String.Empty
        Dim rng As String
        If m_negate Then neg = "!"
        ' m_min equals Integer.MaxValue only when both bounds are MaxValue; an upper bound of
        ' MaxValue is written as infinity.
        If m_min = Integer.MaxValue Then
          rng = String.Format("{0}{1}infinity to infinity{2}", neg, "("c, ")"c)
        ElseIf m_max = Integer.MaxValue Then
          rng = String.Format("{0}{1}{3} to infinity{2}", neg, "("c, ")"c, m_min)
        Else
          rng = String.Format("{0}{1}{3} to {4}{2}", neg, "("c, ")"c, m_min, m_max)
        End If

        Return rng
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.Range
      End Get
    End Property
  End Class

  Public Class GH_RuleSequence
    Implements IGH_Rule

    Private ReadOnly m_sequence As New List(Of Integer)
    Private ReadOnly m_limit As Integer
    Private ReadOnly m_negate As Boolean

    Private Const CacheSize As Integer = 100
    Private ReadOnly m_cache As Boolean()
    Private ReadOnly m_cacheSum As Integer
    Private ReadOnly m_cacheIdx As Integer

    ''' <summary>
    ''' The members must be non-negative, strictly increasing, free of Integer.MaxValue and at least
    ''' two in number. Every gap between consecutive members is therefore at least 1, so the walks
    ''' below always move upward.
    ''' </summary>
    Public Sub New(ByVal sequence As IEnumerable(Of Integer), ByVal limit As Integer, ByVal negate As Boolean)
      If sequence Is Nothing Then Throw New ArgumentNullException("sequence")
      m_negate = negate
      m_limit = limit

      For Each N As Integer In sequence
        If N = Integer.MaxValue Then Throw New InvalidOperationException("Sequence may not contain infinities")
        If N < 0 Then Throw New InvalidOperationException("Sequence may not contain negative numbers")
        If m_sequence.Count = 0 Then
          m_sequence.Add(N)
        Else
          If N <= m_sequence(m_sequence.Count - 1) Then Throw New InvalidOperationException("Sequence must contain strictly increasing numbers")
          m_sequence.Add(N)
        End If
      Next

      If m_sequence.Count < 2 Then
        Throw New InvalidOperationException("Sequence must contain at least two numbers")
      End If

      ' Entry n records whether n is a generated value, for n from 0 to 99.
      Array.Resize(m_cache, CacheSize)
      For i As Integer = 0 To 99
        m_cache(i) = False
      Next

      ' Generates values starting at the first member by adding the gaps between consecutive
      ' members. After the last member it repeats the gaps from the first one, so {1,3,4} gives
      ' 1,3,4,6,7,9,10 and so on. Generation stops at 100 or beyond m_limit. m_cacheIdx and
      ' m_cacheSum are left at the last stored value, or at the first member if none was stored,
      ' so Apply can resume from there.
      Dim idx As Integer = 0
      Dim sum As Integer = m_sequence(0)
      m_cacheIdx = idx
      m_cacheSum = sum
      While sum < CacheSize AndAlso sum <= m_limit
        m_cacheIdx = idx
        m_cacheSum = sum
        If sum >= 0 Then
          m_cache(sum) = True
        End If
        idx += 1
        If idx >= m_sequence.Count Then
          idx = 1
        End If
        sum += (m_sequence(idx) - m_sequence(idx - 1))
      End While
    End Sub

    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      ' Numbers above the limit never belong to the sequence, so they return True only when
      ' negated.
      If number > m_limit Then
        If m_negate Then
          Return True
        Else
          Return False
        End If
      End If

      ' Numbers below 100 are answered directly from the table.
      If number < CacheSize Then
        If m_negate Then
          Return Not (m_cache(number))
        Else
          Return m_cache(number)
        End If
      End If

      ' Larger numbers continue generation from the last cached value until it reaches or passes
      ' the number. With {1,3,4} and a large limit, testing 101 resumes at 99, steps to 100 and
      ' then 102, and finds no match.
      Dim idx As Integer = m_cacheIdx
      Dim sum As Integer = m_cacheSum
      Dim rc As Boolean = False
      While True
        If sum = number Then
          rc = True
          Exit While
        ElseIf sum > number Then
          rc = False
          Exit While
        End If
        idx += 1
        If idx > (m_sequence.Count - 1) Then
          idx = 1
        End If
        sum += (m_sequence(idx) - m_sequence(idx - 1))
      End While
      If m_negate Then rc = Not rc
      Return rc
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        Dim neg As String = String.Empty
        If m_negate Then neg = "!"
        Dim limitStr As String = String.Empty
        If m_limit < Integer.MaxValue Then
          limitStr = String.Format("{0}{1}", ","c, m_limit)
        End If


        Dim seq_str As String = String.Join(",", m_sequence)

        ' Writes an optional "!" and then, in parentheses, the members, ",..." and the limit when
        ' it is below Integer.MaxValue, for example "(1,3,4,...,50)".
        Return String.Format("{0}{1}{5}{3}{4}{6}{2}", neg, "("c, ")"c, ","c, "...", seq_str, limitStr)
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.Sequence
      End Get
    End Property
  End Class

  Public Class GH_RuleComplex
    Implements IGH_Rule

    Private ReadOnly m_fragments As New List(Of IGH_Rule)
    Private ReadOnly m_operators As New List(Of GH_RuleOperator)

    ''' <summary>
    ''' Rejects wildcard fragments and fragments of kind None. The operators must number exactly one
    ''' less than the fragments; operator i joins fragment i with fragment i+1.
    ''' </summary>
    Public Sub New(ByVal fragments As IEnumerable(Of IGH_Rule), ByVal [operators] As IEnumerable(Of GH_RuleOperator))
      If fragments Is Nothing Then Throw New ArgumentNullException("fragments")
      If [operators] Is Nothing Then Throw New ArgumentNullException("operators")

      For Each R As IGH_Rule In fragments
        If R Is Nothing Then
          Throw New ArgumentNullException("fragment in fragments")
        End If

        Select Case R.Kind
          Case GH_RuleKind.AnyNumber
            Throw New InvalidOperationException("A complex pattern element may not contain wildcard elements such as [?]")
          Case GH_RuleKind.AnyNumbers
            Throw New InvalidOperationException("A complex pattern element may not contain wildcard elements such as [*]")
          Case GH_RuleKind.None
            Throw New InvalidOperationException("A complex pattern element may not contain null elements")
        End Select

        m_fragments.Add(R)
      Next
      For Each o As GH_RuleOperator In [operators]
        m_operators.Add(o)
      Next

      If m_fragments.Count = 0 Then Throw New ArgumentNullException("fragments is empty")
      If m_fragments.Count - 1 <> m_operators.Count Then Throw New InvalidOperationException("Operator count must be one less than fragment count.")
    End Sub

    Public Function Apply(ByVal number As Integer) As Boolean Implements IGH_Rule.Apply
      ' Evaluates strictly left to right with no precedence, so "a or b and c" computes (a or b)
      ' and c. Every fragment's Apply runs, and an operator other than the two handled cases
      ' leaves the running result unchanged.
      Dim rc As Boolean = m_fragments(0).Apply(number)

      For i As Integer = 1 To m_fragments.Count - 1
        Dim rhs As Boolean = m_fragments(i).Apply(number)
        Select Case m_operators(i - 1)
          Case GH_RuleOperator.Conjunction
            rc = rc And rhs
          Case GH_RuleOperator.Disjunction
            rc = rc Or rhs
        End Select
      Next

      Return rc
    End Function

    Public ReadOnly Property Notation() As String Implements IGH_Rule.Notation
      Get
        ' Builds the same left-to-right form that Apply uses, with " and " or " or " between the
        ' fragment notations.
        Dim sb As New StringBuilder()
        For i As Integer = 0 To m_fragments.Count - 1
          If i > 0 Then
            Select Case m_operators(i - 1)
              Case GH_RuleOperator.Conjunction
                sb.Append(" and ")
              Case GH_RuleOperator.Disjunction
                sb.Append(" or ")
            End Select
          End If
          Dim str As String = m_fragments(i).Notation
          sb.Append(str)
        Next
        Return sb.ToString()
      End Get
    End Property

    Public ReadOnly Property Kind() As GH_RuleKind Implements IGH_Rule.Kind
      Get
        Return GH_RuleKind.Complex
      End Get
    End Property
  End Class

End Namespace
