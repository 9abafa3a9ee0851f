' Holds one parsed token together with its token class and precedence level. Sorting goes by token
' text, then by level. Equality also requires the class to match.
Namespace Grasshopper.Kernel.Expressions


  Public Class GH_ParserSymbol
    Implements IComparable(Of GH_ParserSymbol)


    Public m_Token As String
    Public m_Class As GH_ParserTokenClass
    Public m_Level As GH_ParserPrecedence


    Public Sub New()
    End Sub
    Public Sub New(ByVal nToken As String, ByVal nClass As GH_ParserTokenClass, ByVal nLevel As GH_ParserPrecedence)
      m_Token = nToken
      m_Class = nClass
      m_Level = nLevel
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("Symbol: {0}  -> {1}", m_Class, m_Token)
    End Function

#Region " IComparable interface "

    ''' <summary>
    ''' Token text decides first, so symbols with the same text stay grouped whatever their class or
    ''' level.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_ParserSymbol) As Integer Implements System.IComparable(Of GH_ParserSymbol).CompareTo
      If m_Token > other.m_Token Then Return 1
      If m_Token < other.m_Token Then Return -1

      ' An Invalid level on either side ends the comparison as equal once the tokens match. The
      ' class is never compared here.
      If m_Level = GH_ParserPrecedence.Invalid Or other.m_Level = GH_ParserPrecedence.Invalid Then Return 0
      If m_Level > other.m_Level Then Return 1
      If m_Level < other.m_Level Then Return -1
      Return 0
    End Function

    ''' <summary>
    ''' Every field must match, so two symbols that CompareTo ranks as 0 can still be unequal when
    ''' their classes differ.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then Return False
      If Not TypeOf obj Is GH_ParserSymbol Then Return False

      Dim other As GH_ParserSymbol = DirectCast(obj, GH_ParserSymbol)
      If Not m_Token = other.m_Token Then Return False
      If Not m_Level = other.m_Level Then Return False
      If Not m_Class = other.m_Class Then Return False

      Return True
    End Function
#End Region

  End Class

End Namespace
