' Mutable holder for a string code, an arbitrary tag and a Handled flag. Unlike the document event
' arguments, it does not inherit EventArgs.
Namespace Grasshopper.Kernel

  Public Class GH_ParamEventArgs
    Protected m_code As String
    Protected m_tag As Object
    ''' <summary>
    ''' Starts False whichever constructor is used.
    ''' </summary>
    Protected m_handled As Boolean = False

    ''' <summary>
    ''' Leaves Code and Tag as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal sCode As String)
      m_code = sCode
    End Sub
    Public Sub New(ByVal sCode As String, ByVal sTag As Object)
      m_code = sCode
      m_tag = sTag
    End Sub

    Public Property Code() As String
      Get
        Return m_code
      End Get
      Set(ByVal value As String)
        m_code = value
      End Set
    End Property
    Public Property Tag() As Object
      Get
        Return m_tag
      End Get
      Set(ByVal value As Object)
        m_tag = value
      End Set
    End Property
    Public Property Handled() As Boolean
      Get
        Return m_handled
      End Get
      Set(ByVal value As Boolean)
        m_handled = value
      End Set
    End Property
  End Class

End Namespace
