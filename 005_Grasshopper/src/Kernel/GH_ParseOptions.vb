' Carries a single Include flag for a parse call, true unless a caller sets it to false.
Namespace Grasshopper.Kernel
  Public NotInheritable Class GH_ParseOptions
    Public Sub New()
    End Sub

    Public Property Include() As Boolean
      Get
        Return m_include
      End Get
      Set(ByVal value As Boolean)
        m_include = value
      End Set
    End Property

    Private m_include As Boolean = True
  End Class
End Namespace
