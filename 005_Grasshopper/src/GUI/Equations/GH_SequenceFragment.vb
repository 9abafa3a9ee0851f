Namespace Grasshopper.GUI.Equations

  Public Class GH_SequenceFragment : Inherits GH_EquationFragment

    ''' <summary>
    ''' List of all child fragments in this sequence.
    ''' </summary>
    Public ReadOnly Property Fragments As List(Of IGH_EquationFragment)
      Get
        Return m_fragments
      End Get
    End Property
    ''' <summary>
    ''' Starts as an empty list. Fragments hands out this same list, so callers add children through
    ''' it.
    ''' </summary>
    Private m_fragments As List(Of IGH_EquationFragment) = New List(Of IGH_EquationFragment)

    ''' <summary>
    ''' Unmodifiable name of this <see cref="IGH_EquationFragment"/>.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Sequence"
      End Get
    End Property

    ''' <summary>
    ''' Unmodifiable description of this <see cref="IGH_EquationFragment"/>.
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
      Get
        Return "A generic sequence of equation fragments"
      End Get
    End Property

    ''' <summary>
    ''' Performs layout for this fragment.
    ''' </summary>
    ''' <param name="font">Font to use for all text measuring calculations.</param>
    ''' <returns>True on success; False on error.</returns>
    Public Overrides Function Layout(font As Font) As Boolean

      ' Children are laid out first because their Size values are read below. Their return values
      ' are ignored, and this always returns True.
      For Each F In Fragments
        F.Layout(font)
      Next

      ' An empty sequence still gets a 10 by 10 size, so it never measures zero.
      If Fragments.Count = 0 Then
        m_size = New SizeF(10.0F, 10.0F)
      Else
        ' Children sit in one row: widths add up and the height is the tallest child. Children of
        ' 20x12 and 30x18 give 50x18.
        m_size = Fragments(0).Size
        For I As Integer = 1 To Fragments.Count - 1
          m_size.Width += Fragments(I).Size.Width
          m_size.Height = Math.Max(m_size.Height, Fragments(I).Size.Height)
        Next
      End If

      Return True
    End Function

    ''' <summary>
    ''' Performs positioning recursively.
    ''' </summary>
    ''' <returns>True on success; False on error.</returns>
    Public Overrides Function Position(location As PointF) As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Renders this fragment at the current location.
    ''' </summary>
    ''' <param name="graphics">Graphics to paint onto.</param>
    ''' <param name="font">Font to use for all text calculation.</param>
    Public Overrides Sub Render(graphics As Graphics, font As Font, colour As Color)

    End Sub

    ''' <summary>
    ''' Concatenates all fragments into a new <see cref="String"/> containing the expression.
    ''' </summary>
    ''' <returns>A new expression.</returns>
    Public Overrides Function ToExpression() As String
      Return Nothing
    End Function

  End Class

End Namespace
