Imports System.Collections.Generic
Imports System.Linq

Namespace Grasshopper.GUI.Script


  ''' <summary>
  ''' Represents a block of code used for consecutive readonly blocks or mutable blocks.
  ''' </summary>
  Public Class GH_CodeBlock

    ''' <summary>
    ''' Creates a new (valid) code block instance.
    ''' </summary>
    Public Sub New()
      Me.m_lines = New List(Of String)
    End Sub

    ''' <summary>
    ''' Creates a new (valid) code block instance.
    ''' </summary>
    ''' <param name="line">Single line of code.</param>
    ''' <param name="readonly">True for a read-only block.</param>
    Public Sub New(ByVal line As String, ByVal [readonly] As Boolean)
      Me.m_lines = New List(Of String)
      Me.m_lines.Add(line)
      Me.ReadOnly = [readonly]
    End Sub

    ''' <summary>
    ''' Creates a new (valid) code block instance.
    ''' </summary>
    ''' <param name="lines">Multiple lines of code.</param>
    ''' <param name="readonly">True for a read-only block.</param>
    Public Sub New(ByVal lines As IEnumerable(Of String), ByVal [readonly] As Boolean)
      Me.m_lines = New List(Of String)
      Me.m_lines.AddRange(lines)
      ' Only shrinks capacity. AddLine and AddLines can still grow the list afterwards.
      Me.m_lines.TrimExcess()
      Me.ReadOnly = [readonly]
    End Sub

#Region " Private Members "

    Private m_lines As List(Of String)

#End Region

#Region " Public Members "

    ''' <summary>
    ''' Collection of all lines that exist inside this block.
    ''' </summary>
    Public ReadOnly Property Lines() As IEnumerable(Of String)
      Get
        ' Returns the internal list itself, so callers see later additions.
        Return m_lines
      End Get
    End Property

    ''' <summary>
    ''' Adds a new line of code at the end of this block.
    ''' </summary>
    ''' <param name="line">Line of code to add.</param>
    Public Sub AddLine(ByVal line As String)
      m_lines.Add(line)
    End Sub

    ''' <summary>
    ''' Adds a series of code lines at the end of this block.
    ''' </summary>
    ''' <param name="lines">Lines of code to add.</param>
    Public Sub AddLines(ByVal lines As IEnumerable(Of String))
      m_lines.AddRange(lines)
    End Sub

    ''' <summary>
    ''' Flatten this code block down to a single string.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' An empty block gives an empty string. No line ending is added after the last line.
      Return String.Join(Environment.NewLine, Me.Lines)
    End Function

    ''' <summary>
    ''' Defaults to False, so the parameterless constructor makes an empty, mutable block.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean

#End Region

  End Class

  ''' <summary>
  ''' Represents a list of code blocks.
  ''' </summary>
  Public Class GH_CodeBlocks
    Inherits List(Of GH_CodeBlock)

#Region " Parsing Methods "

    ''' <summary>
    ''' Adds a set of code (or single line of code) to this list of code blocks. The code
    ''' will be split and there will be one line of code per block.
    ''' </summary>
    ''' <param name="line">Code to split into blocks.</param>
    ''' <param name="readonly">True if initializing a block of code which shouldn't be editable</param>
    Public Overloads Sub Add(ByVal line As String, ByVal [readonly] As Boolean)
      ' Splits on Environment.NewLine only, so a lone line feed stays inside a line.
      Dim parts As List(Of String) = GH_CodeBlocks.StringSplit(Environment.NewLine, line)
      If parts Is Nothing Then
        MyBase.Add(New GH_CodeBlock(String.Empty, [readonly]))
        Return
      End If

      ' When there is one piece, the original string is kept whole, including any trailing line
      ' break that the split dropped.
      If parts.Count < 2 Then
        MyBase.Add(New GH_CodeBlock(line, [readonly]))
      Else
        For Each s As String In parts
          MyBase.Add(New GH_CodeBlock(s, [readonly]))
        Next s
      End If
    End Sub

    ''' <summary>
    ''' Adds a series of code lines into this command list.
    ''' </summary>
    ''' <param name="lines">Code lines to add.</param>
    ''' <param name="readonly">True for a read-only block.</param>
    Public Overloads Sub Add(ByVal lines As IEnumerable(Of String), ByVal [readonly] As Boolean)
      MyBase.Add(New GH_CodeBlock(lines, [readonly]))
    End Sub

    ''' <summary>
    ''' Fills the supplied array of lines with all code lines
    ''' in the command list and the readonly area.
    ''' </summary>
    ''' <param name="lines">Array of code lines.</param>
    ''' <param name="readonly">Array of boolean tags.</param>
    Public Sub GetAllLines(ByRef lines As String(), ByRef [readonly] As Boolean())
      ' Both arrays come out the same length, with one read-only flag per line. Blocks without
      ' lines add nothing to either.
      Dim l_lines As New List(Of String)
      Dim l_readonly As New List(Of Boolean)

      For i As Integer = 0 To Me.Count - 1
        For Each s As String In Me.Item(i).Lines
          l_lines.Add(s)
          l_readonly.Add(Me.Item(i).ReadOnly)
        Next s
      Next i

      lines = l_lines.ToArray()
      [readonly] = l_readonly.ToArray()
    End Sub

    ''' <summary>
    ''' The index counts only mutable blocks and is zero-based. A negative or too-large index
    ''' returns Nothing.
    ''' </summary>
    Public Function GetMutableCodeBlock(ByVal index As Integer) As GH_CodeBlock
      Dim count As Integer = -1
      For i As Integer = 0 To Me.Count - 1
        If Me.Item(i).ReadOnly = False Then
          count += 1
          If count = index Then
            Return Me.Item(i)
          ElseIf count > index Then
            Return Nothing
          End If
        End If
      Next i
      Return Nothing
    End Function

    ''' <summary>
    ''' Fragments a string stream based on the supplied delimiter.
    ''' </summary>
    ''' <param name="delim">Delimiter to be used.</param>
    ''' <param name="stream">String to be split.</param>
    ''' <returns></returns>
    Public Shared Function StringSplit(ByVal delim As String, ByVal stream As String) As List(Of String)

      ' A delimiter at the very end produces no trailing empty entry. For example, "a" & NewLine &
      ' "b" & NewLine splits into "a" and "b", and an empty stream gives one empty entry.
      Dim index0 As Integer = 0
      Dim index1 As Integer = -1

      Dim result As New List(Of String)

      Do
        ' Ordinal comparison is not requested here. A Nothing stream throws.
        index1 = stream.IndexOf(delim, index0)
        If index1 < 0 Then
          result.Add(stream.Substring(index0))
          Exit Do
        End If

        result.Add(stream.Substring(index0, index1 - index0))
        ' The loop stops once index0 reaches the end, which is why a final delimiter adds no empty
        ' piece.
        index0 = index1 + delim.Length
      Loop While index0 < stream.Length

      Return result

    End Function

    ''' <summary>
    ''' Merge consecutive code blocks based on whether they are marked as ReadOnly.  
    ''' </summary>
    ''' <returns>Number of merged code block</returns>
    Public Function MergeConsecutiveBlocks() As Integer
      Dim count_before As Integer = Me.Count
      ' The list is copied before Clear, because the loop reads the old blocks while refilling Me.
      Dim blocks As New List(Of GH_CodeBlock)(Me)
      Me.Clear()

      Dim mergedBlock As GH_CodeBlock = Nothing
      For i As Integer = 0 To blocks.Count - 1
        ' Starts a new block whenever the read-only flag changes. For example, RO, RO, M, RO
        ' becomes RO, M, RO and returns 1.
        If mergedBlock Is Nothing OrElse mergedBlock.ReadOnly <> blocks.Item(i).ReadOnly Then
          ' Merged blocks are new instances. References held to the old blocks are no longer in
          ' this list.
          mergedBlock = New GH_CodeBlock()
          mergedBlock.ReadOnly = blocks.Item(i).ReadOnly
          MyBase.Add(mergedBlock)
        End If
        mergedBlock.AddLines(blocks.Item(i).Lines)
      Next

      ' Returns 0 for an empty list or when no neighbours share a flag.
      Return count_before - Me.Count
    End Function

#End Region

  End Class

End Namespace
