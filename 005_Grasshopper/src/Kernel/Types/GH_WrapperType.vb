Imports System.ComponentModel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Base class for wrapper classes
''' </summary>
<EditorBrowsableAttribute(EditorBrowsableState.Never)> _
Public MustInherit Class GH_WrapperType(Of T)
  ''' <summary>
  ''' Protected so that derived wrappers can set the value directly. The Value property applies no
  ''' checks.
  ''' </summary>
  Protected m_value As T

  ''' <summary>
  ''' Not all IGhWrapperTypes have a default constructor.
  ''' </summary>
  Protected Sub New()
  End Sub

  Protected Sub New(ByVal data As T)
    m_value = data
  End Sub

  Public Property Value As T
    Get
      Return m_value
    End Get
    Set(ByVal value As T)
      m_value = value
    End Set
  End Property

End Class
End Namespace
