' Splits source text into lines that each carry a read-only flag, and groups consecutive lines
' with the same flag into blocks of inclusive line indices. Blocks is rebuilt from the lines on
' every access; FindNthBlock counts through it, and GetLines reads a block's text back out.
Imports System.Collections.Generic
Imports System.Linq

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Inclusive range of line indices from Start to End, so a block made as (i, i) already holds one
  ''' line.
  ''' </summary>
  Public Class GH_SourceCodeBlock
    Protected m_0 As Integer
    Protected m_1 As Integer
    Protected m_readonly As Boolean

    Public Sub New(ByVal i0 As Integer, ByVal i1 As Integer, ByVal b_readonly As Boolean)
      m_0 = i0
      m_1 = i1
      m_readonly = b_readonly
    End Sub

    ''' <summary>
    ''' Widens the range just enough to include line_index, whichever side it lies on.
    ''' </summary>
    Public Sub Grow(ByVal line_index As Integer)
      m_0 = Math.Min(m_0, line_index)
      m_1 = Math.Max(m_1, line_index)
    End Sub

    Public ReadOnly Property [Start]() As Integer
      Get
        Return m_0
      End Get
    End Property
    Public ReadOnly Property [End]() As Integer
      Get
        Return m_1
      End Get
    End Property
    Public ReadOnly Property LineCount() As Integer
      Get
        Return m_1 - m_0 + 1
      End Get
    End Property

    Public ReadOnly Property [Readonly]() As Boolean
      Get
        Return m_readonly
      End Get
    End Property
  End Class

  <System.Diagnostics.DebuggerDisplay("{ToString()}")> _
  Public Class GH_SourceCodeLine
    Public Text As String
    Public [Readonly] As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(ByVal n_text As String)
      Text = n_text
    End Sub

    Public Sub New(ByVal n_text As String, ByVal b_readonly As Boolean)
      Text = n_text
      [Readonly] = b_readonly
    End Sub

  End Class

  Public Class GH_SourceCodeLines
    Inherits List(Of GH_SourceCodeLine)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Text holding at least one Environment.NewLine becomes one entry per piece, each with the
    ''' same flag; otherwise the text is added whole as a single line.
    ''' </summary>
    Public Overloads Sub Add(ByVal text As String, ByVal [readonly] As Boolean)
      Dim split As List(Of String) = StringSplit(Environment.NewLine, text)
      If split Is Nothing Then GoTo no_split_needed
      If split.Count < 2 Then GoTo no_split_needed

      For Each str As String In split
        Add(New GH_SourceCodeLine(str, [readonly]))
      Next
      Return

no_split_needed:
      Add(New GH_SourceCodeLine(text, [readonly]))
    End Sub

    ''' <summary>
    ''' Lines flagged F,F,T,F give three blocks: 0-1 editable, 2-2 read-only and 3-3 editable.
    ''' </summary>
    Public ReadOnly Property Blocks() As List(Of GH_SourceCodeBlock)
      Get
        Dim block_list As New List(Of GH_SourceCodeBlock)
        If Count = 0 Then Return block_list

        Dim current_state As Boolean = Me(0).[Readonly]
        Dim current As New GH_SourceCodeBlock(0, 0, current_state)

        For i As Integer = 0 To Count - 1
          If Me(i).[Readonly] = current_state Then
            current.Grow(i)
          Else
            If current.LineCount > 0 Then block_list.Add(current)

            current_state = Not current_state
            current = New GH_SourceCodeBlock(i, i, current_state)
          End If
        Next

        If current.LineCount > 0 Then block_list.Add(current)
        Return block_list
      End Get
    End Property
    ''' <summary>
    ''' N is 1-based and counts only blocks of the included kinds. For blocks editable, read-only,
    ''' editable with only editable included, N = 2 returns the third block.
    ''' </summary>
    Public Function FindNthBlock(ByVal N As Integer, ByVal b_include_readonly As Boolean, ByVal b_include_editable As Boolean) As GH_SourceCodeBlock
      Dim blocks As List(Of GH_SourceCodeBlock) = Me.Blocks
      If blocks Is Nothing Then Return Nothing
      If blocks.Count = 0 Then Return Nothing
      If blocks.Count < N Then Return Nothing

      Dim counter As Integer = 0
      For i As Integer = 0 To blocks.Count - 1
        If blocks(i).[Readonly] = True Then
          If b_include_readonly Then counter += 1
        Else
          If b_include_editable Then counter += 1
        End If

        If counter = N Then Return blocks(i)
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' A trailing delimiter adds no empty piece: "a", newline, "b", newline gives "a" and "b". A
    ''' leading delimiter gives a leading empty string, and an empty stream gives one empty string.
    ''' </summary>
    Public Shared Function StringSplit(ByVal delim As String, ByVal stream As String) As List(Of String)
      Dim start As Integer = 0
      Dim [end] As Integer = -1
      Dim result As New List(Of String)

      Do
        [end] = stream.IndexOf(delim, start)
        If [end] < 0 Then
          result.Add(stream.Substring(start))
          Exit Do
        End If

        result.Add(stream.Substring(start, [end] - start))
        start = [end] + delim.Length
      Loop While start < stream.Length

      Return result
    End Function

    Public Function GetLines(ByVal block As GH_SourceCodeBlock) As List(Of String)
      Dim result As New List(Of String)

      For i As Integer = block.Start To block.End
        result.Add(Me(i).Text)
      Next

      Return result
    End Function

  End Class

End Namespace
