Namespace Grasshopper.Kernel.Expressions


  Public Class EH_ParserSymbol
    Implements IComparable(Of EH_ParserSymbol)


    Public m_Token As String
    Public m_Class As EH_ParserTokenClass
    Public m_Level As EH_ParserPrecedence


    ''' <summary>
    ''' All fields keep their defaults here, so m_Token is Nothing until assigned.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal nToken As String, ByVal nClass As EH_ParserTokenClass, ByVal nLevel As EH_ParserPrecedence)
      m_Token = nToken
      m_Class = nClass
      m_Level = nLevel
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("Symbol: {0}  -> {1}", m_Class, m_Token)
    End Function

#Region " IComparable interface "

    Public Function CompareTo(ByVal other As EH_ParserSymbol) As Integer Implements System.IComparable(Of EH_ParserSymbol).CompareTo
      ' This orders by token, then by level. Invalid on either side matches any level, so a probe
      ' with Invalid finds a symbol by token alone. other must not be Nothing.
      If m_Token > other.m_Token Then Return 1
      If m_Token < other.m_Token Then Return -1

      If m_Level = EH_ParserPrecedence.Invalid Or other.m_Level = EH_ParserPrecedence.Invalid Then Return 0
      If m_Level > other.m_Level Then Return 1
      If m_Level < other.m_Level Then Return -1
      Return 0
    End Function

    ''' <summary>
    ''' Class is compared here but not in CompareTo, so CompareTo returning 0 does not imply Equals.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then Return False
      If Not TypeOf obj Is EH_ParserSymbol Then Return False

      Dim other As EH_ParserSymbol = DirectCast(obj, EH_ParserSymbol)
      If Not m_Token = other.m_Token Then Return False
      If Not m_Level = other.m_Level Then Return False
      If Not m_Class = other.m_Class Then Return False

      Return True
    End Function
#End Region

  End Class

End Namespace
