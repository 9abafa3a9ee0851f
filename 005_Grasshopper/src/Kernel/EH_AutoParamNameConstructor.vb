' Generates names like an odometer running over a pool of symbols. Each entry of m_seq is one
' digit that indexes m_charpool: index 0 is the fastest-changing digit, and -1 marks a digit not
' yet in use. Next advances the counter and Current spells it out, so names grow from one symbol
' up to StackDepth symbols. Both return Nothing until the pool is non-empty and the depth is
' positive.
Namespace Grasshopper.Kernel

  Public Class EH_AutoParamNameConstructor

#Region " Instance Fields / Properties "
    Protected m_charpool As List(Of String)
    Protected m_seq As List(Of Integer)
#End Region

#Region "constructors"

    Public Sub New()
      Me.StackDepth = 4
    End Sub
    Public Sub New(ByVal char_pool As String)
      Me.StackDepth = 4
      Me.SetCharPool(char_pool)
    End Sub
    Public Sub New(ByVal char_pool As String, ByVal depth As Integer)
      depth = Math.Max(depth, 1)
      Me.StackDepth = depth
      Me.SetCharPool(char_pool)
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' Setting the depth rebuilds m_seq with every digit at -1, discarding progress. Zero or a
    ''' negative value leaves it empty, which IsValid rejects.
    ''' </summary>
    Public Property StackDepth() As Integer
      Get
        If (m_seq Is Nothing) Then
          Return 0
        End If
        Return m_seq.Count
      End Get
      Set(ByVal value As Integer)
        m_seq = New List(Of Integer)
        For i As Integer = 0 To value - 1
          m_seq.Add(-1)
        Next
      End Set
    End Property
    Public Sub ResetStack()
      If (m_seq Is Nothing) Then
        Return
      End If
      For i As Integer = 0 To m_seq.Count - 1
        m_seq(i) = -1
      Next
    End Sub

    ''' <summary>
    ''' Each character becomes its own entry; a null or empty string leaves no pool.
    ''' </summary>
    Public Sub SetCharPool(ByVal char_pool As String)
      m_charpool = Nothing
      If String.IsNullOrEmpty(char_pool) Then
        Return
      End If

      m_charpool = New List(Of String)
      For Each c As Char In char_pool
        m_charpool.Add(c)
      Next
    End Sub
    ''' <summary>
    ''' Entries may be longer than one character. An empty sequence gives an empty pool, which
    ''' IsValid rejects.
    ''' </summary>
    Public Sub SetCharPool(ByVal char_pool As IEnumerable(Of String))
      m_charpool = Nothing
      If (char_pool Is Nothing) Then
        Return
      End If

      m_charpool = New List(Of String)
      m_charpool.AddRange(char_pool)
    End Sub

    Private Function IsValid() As Boolean
      If (m_charpool Is Nothing) Then
        Return False
      End If
      If (m_seq Is Nothing) Then
        Return False
      End If
      If (m_charpool.Count = 0) Then
        Return False
      End If
      If (m_seq.Count = 0) Then
        Return False
      End If
      Return True
    End Function
    Public Function [Next]() As String
      If (Not IsValid()) Then
        Return Nothing
      End If
      If (Not Me.IncrementStack()) Then
        Return Nothing
      End If
      Return Me.Current()
    End Function
    Public Function Current() As String
      If (Not IsValid()) Then
        Return Nothing
      End If

      Dim rc As String = String.Empty
      ' Reads from the highest digit down and skips -1 digits, so before any Next it returns an
      ' empty string.
      For i As Integer = m_seq.Count - 1 To 0 Step -1
        Dim c As Integer = m_seq(i)
        If (c < 0) Then
          Continue For
        End If
        rc &= m_charpool(c)
      Next
      Return rc
    End Function

    Private Function IncrementStack() As Boolean
      Return IncrementStack(0)
    End Function
    ''' <summary>
    ''' Example with pool AB and depth 2: successive Next calls give A, B, AA, AB, BA, BB. The
    ''' following call carries past the last digit, returns False and leaves every digit at 0.
    ''' </summary>
    Private Function IncrementStack(ByVal index As Integer) As Boolean
      If (index = m_seq.Count) Then
        Return False
      End If
      Dim maxdex As Integer = m_charpool.Count - 1
      If m_seq(index) < maxdex Then
        m_seq(index) += 1
        Return True
      End If
      m_seq(index) = 0
      Return IncrementStack(index + 1)
    End Function

#End Region

  End Class

End Namespace
