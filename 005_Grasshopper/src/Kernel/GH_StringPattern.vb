Imports System.Windows.Forms

Imports GH_Kernel = Grasshopper.Kernel

Namespace Grasshopper.Kernel
    ''' <summary>
    ''' Base class that implements IGH_ParamNameConstructor
    ''' </summary>
    Public Class GH_StringPattern
        Implements GH_Kernel.IGH_ParamNameConstructor

        ''' <summary> Character pool used to create variations </summary>
        Protected m_charpool As List(Of String)

        ''' <summary> Current sequence </summary>
        Protected m_seq As List(Of Int32)

        'Format buffer
        Protected m_format As String = "{0}"

        ''' <summary>
        ''' Initialize a new empty instance.
        ''' </summary>
        Public Sub New()
            ' The default depth is 4 and no character pool is set, so Next and Current return
            ' Nothing until a pool is given.
            StackDepth = 4
        End Sub

        ''' <summary>
        ''' Initialize a new instance with a custom character pool.
        ''' </summary>
        ''' <param name="char_pool">Character pool string to use.</param>
        Public Sub New(char_pool As String)
            StackDepth = 4
            SetCharPool(char_pool)
        End Sub

        ''' <summary>
        ''' Initialize a new instance with a custom character pool and depth.
        ''' </summary>
        ''' <param name="char_pool">Character pool string to use.</param>
        ''' <param name="depth">Sequence depth.</param>
        Public Sub New(char_pool As String, depth As Integer)
            ' The depth is clamped to at least 1; a zero or negative depth would leave no slots
            ' and make the pattern invalid.
            depth = Math.Max(depth, 1)
            StackDepth = depth
            SetCharPool(char_pool)
        End Sub

        ''' <summary>
        ''' Depth of the name generator. Most components rarely need more than 2 inputs.
        ''' </summary>
        Public Overridable Property StackDepth As Integer
            Get
                If (m_seq Is Nothing) Then Return 0
                Return m_seq.Count
            End Get
            Set(value As Integer)
                ' Setting the depth discards progress. Every slot starts at -1, which means empty
                ' and prints nothing.
                m_seq = New List(Of Integer)
                For i As Integer = 0 To value - 1
                    m_seq.Add(-1)
                Next i
            End Set
        End Property

        ''' <summary>
        ''' Resets the name generator to the first element in its sequence.
        ''' </summary>
        Public Overridable Sub Reset() Implements GH_Kernel.IGH_ParamNameConstructor.Reset
            If (m_seq IsNot Nothing) Then
                For i As Integer = 0 To m_seq.Count - 1
                    ' A slot at -1 becomes 0 on its first increment, which is why the first Next
                    ' yields the first pool entry.
                    m_seq(i) = -1
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Overwrites the internal character pool with the elements in the input string.
        ''' The string will be interpreted as an array of chars.
        ''' </summary>
        ''' <param name="char_pool">Characters to convert to the pool.</param>
        Public Overridable Sub SetCharPool(char_pool As String)
            m_charpool = Nothing
            ' A null or empty string leaves the pool as Nothing, which IsValid rejects.
            If (Not String.IsNullOrEmpty(char_pool)) Then
                m_charpool = New List(Of String)
                For Each c As Char In char_pool
                    ' Each Char becomes a one-character string.
                    m_charpool.Add(c)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Overwrites the internal character pool with the elements in the input list.
        ''' </summary>
        ''' <param name="char_pool">Characters to adopt as the pool.</param>
        Public Overridable Sub SetCharPool(char_pool As IEnumerable(Of String))
            m_charpool = Nothing
            If (char_pool IsNot Nothing) Then
                m_charpool = New List(Of String)
                ' With a list, entries may be longer than one character. An empty list passes this
                ' check but still fails IsValid.
                m_charpool.AddRange(char_pool)
            End If
        End Sub

        Protected Overridable Function IsValid() As Boolean
            If (m_charpool Is Nothing) Then Return False
            If (m_seq Is Nothing) Then Return False
            If (m_charpool.Count = 0) Then Return False
            If (m_seq.Count = 0) Then Return False

            Return True
        End Function

        Public Property FormatMask As String
            Get
                Return m_format
            End Get
            Set(value As String)
                m_format = value
            End Set
        End Property

        ''' <summary>
        ''' Produces the next element of the sequence.
        ''' </summary>
        ''' <returns>
        ''' Next sequence element or Nothing on error.
        ''' </returns>
        Public Overridable Function [Next]() As String Implements GH_Kernel.IGH_ParamNameConstructor.Next

            If (Not IsValid()) Then Return Nothing
            ' Once every combination has been used, Nothing is returned and every slot is left at
            ' 0.
            If (Not IncrementStack()) Then Return Nothing

            Return Current()
        End Function

        ''' <summary>
        ''' Gets the current sequence element.
        ''' </summary>
        ''' <returns>
        ''' Current sequence element or Nothing on error.
        ''' </returns>
        Public Overridable Function Current() As String Implements GH_Kernel.IGH_ParamNameConstructor.Current
            If (Not IsValid()) Then Return Nothing

            Dim buffer As String = String.Empty

            ' Slot 0 is the fastest-changing and is written last, on the right. With pool "AB" and
            ' depth 2 the sequence is A, B, AA, AB, BA, BB, then Nothing.
            For i As Integer = m_seq.Count - 1 To 0 Step -1
                Dim idx As Integer = m_seq(i)
                If (idx >= 0) Then buffer &= m_charpool(idx)
            Next

            ' The mask wraps the built string: with mask "x{0}", "AB" becomes "xAB".
            Return String.Format(m_format, buffer)
        End Function

        Protected Overridable Function IncrementStack() As Boolean
            Return IncrementStack(0)
        End Function

        Protected Overridable Function IncrementStack(index As Integer) As Boolean
            ' Carrying past the last slot means the sequence is used up.
            If (index = m_seq.Count) Then Return False

            Dim max As Integer = m_charpool.Count - 1

            ' An empty slot at -1 is below max, so it becomes the first pool entry rather than
            ' carrying on.
            If (m_seq(index) < max) Then
                m_seq(index) += 1
                Return True
            Else
                m_seq(index) = 0
                Return IncrementStack(index + 1)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Kept only for compatibility; it just forwards to the GH_StringPattern constructors.
    ''' </summary>
    <Obsolete("This class is obsolete, please use GH_StringPattern")>
    Public Class GH_CharPatternParamNameConstructor
        Inherits GH_StringPattern

        ''' <summary>
        ''' Initialize a new empty instance.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(char_pool As String)
            MyBase.New(char_pool)
        End Sub

        Public Sub New(char_pool As String, depth As Integer)
            MyBase.New(char_pool, depth)
        End Sub
    End Class

    ''' <summary>
    ''' Names built from a counter in a format mask, with no upper limit.
    ''' </summary>
    Public Class GH_IncrementalParamNameConstructor
        Implements IGH_ParamNameConstructor

        Protected m_start As Integer = 0
        Protected m_index As Integer = 0
        Protected m_format As String = "{0}"

        ''' <summary>
        ''' Initialize a new incremental instance with a custom format mask and numeric offset.
        ''' </summary>
        ''' <param name="format_mask">Initial format mask. Must contain {0}.</param>
        ''' <param name="start_index">Initial starting index</param>
        Public Sub New(Optional format_mask As String = "{0}", Optional start_index As Integer = 0)
            ' Next increments before formatting, so with start 0 the first Next returns "1". The
            ' start value itself only appears from Current before any Next.
            m_start = start_index
            m_index = start_index
            m_format = format_mask
        End Sub

        Public Sub Reset() Implements IGH_ParamNameConstructor.Reset
            ' After a reset, the next call to Next again returns start + 1.
            m_index = m_start
        End Sub

        ''' <summary>
        ''' Get/Set the format mask used when generating names.
        ''' </summary>
        Public Property FormatMask As String
            Get
                Return m_format
            End Get
            Set(value As String)
                m_format = value
            End Set
        End Property

        ''' <summary>
        ''' Produces the next element of the sequence.
        ''' </summary>
        ''' <returns>
        ''' Next sequence element or Nothing on error.
        ''' </returns>
        Public Function [Next]() As String Implements IGH_ParamNameConstructor.Next
            m_index += 1
            Return Current()
        End Function

        ''' <summary>
        ''' Gets the current sequence element.
        ''' </summary>
        ''' <returns>
        ''' Current sequence element or Nothing on error.
        ''' </returns>
        Public Function Current() As String Implements IGH_ParamNameConstructor.Current
            ' The mask is applied to an integer, so a mask of "P{0}" at index 3 gives "P3". A mask
            ' with malformed braces makes String.Format throw.
            Return String.Format(m_format, m_index)
        End Function

    End Class
End Namespace
