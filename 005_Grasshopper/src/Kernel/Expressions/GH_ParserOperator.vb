' Holds one parser operator: its one-character symbol, precedence, operator type, name and
' description. Its ordering and equality both rest on the symbol and the precedence only; name,
' type and description never take part.
Namespace Grasshopper.Kernel.Expressions
  Public Class GH_ParserOperator
    Implements IComparable(Of GH_ParserOperator)

#Region " Data Members "
    Public m_Name As String
    Public m_Symbol As Char
    Public m_Description As String
    Public m_Type As GH_OperatorType
    Public m_Precedence As GH_ParserPrecedence
#End Region

#Region " Constructors "
    Public Sub New(ByVal nName As String, ByVal nSymbol As Char, ByVal nPrecedence As GH_ParserPrecedence, ByVal nType As GH_OperatorType, ByVal nDescription As String)
      m_Name = nName
      m_Symbol = nSymbol
      m_Precedence = nPrecedence
      m_Type = nType
      m_Description = nDescription
    End Sub
#End Region

#Region " IComparable interface "

    ''' <summary>
    ''' Orders by symbol first, so all operators sharing a symbol sort next to each other, ranked by
    ''' precedence.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_ParserOperator) As Integer Implements System.IComparable(Of GH_ParserOperator).CompareTo
      If m_Symbol > other.m_Symbol Then Return 1
      If m_Symbol < other.m_Symbol Then Return -1

      ' An Invalid precedence on either side makes any two operators with the same symbol compare
      ' as equal, so Invalid acts as a wildcard when searching a sorted list.
      If m_Precedence = GH_ParserPrecedence.Invalid Or other.m_Precedence = GH_ParserPrecedence.Invalid Then Return 0
      If m_Precedence > other.m_Precedence Then Return 1
      If m_Precedence < other.m_Precedence Then Return -1
      Return 0
    End Function

    ''' <summary>
    ''' Unlike CompareTo, an Invalid precedence matches here only another Invalid precedence.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then Return False
      If Not TypeOf obj Is GH_ParserOperator Then Return False

      Dim other As GH_ParserOperator = DirectCast(obj, GH_ParserOperator)
      If Not m_Symbol = other.m_Symbol Then Return False
      If Not m_Precedence = other.m_Precedence Then Return False

      Return True
    End Function
#End Region

  End Class
End Namespace
