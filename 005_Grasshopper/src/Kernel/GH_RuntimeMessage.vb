' GH_RuntimeMessage holds a runtime message: its text, severity level, optional source name and
' the local time it was created. All values are fixed by the constructor and exposed read-only.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  Public Class GH_RuntimeMessage
    Private m_event As DateTime
    Private m_type As GH_RuntimeMessageLevel
    Private m_message As String
    Private m_source As String

    ''' <summary>
    ''' The time is stamped with DateTime.Now. The level defaults to Remark and the source defaults
    ''' to Nothing.
    ''' </summary>
    Public Sub New(ByVal nMessage As String, Optional ByVal nType As GH_RuntimeMessageLevel = GH_RuntimeMessageLevel.Remark, Optional ByVal nSource As String = Nothing)
      m_event = DateTime.Now

      m_message = nMessage
      m_source = nSource
      m_type = nType
    End Sub

    Public ReadOnly Property [Event]() As DateTime
      Get
        Return m_event
      End Get
    End Property

    Public ReadOnly Property Type() As GH_RuntimeMessageLevel
      Get
        Return m_type
      End Get
    End Property

    Public ReadOnly Property Message() As String
      Get
        Return m_message
      End Get
    End Property

    Public ReadOnly Property Source() As String
      Get
        Return m_source
      End Get
    End Property

    ''' <summary>
    ''' Tests only for Nothing, so an empty source string still counts as having a source.
    ''' </summary>
    Public ReadOnly Property HasSource() As Boolean
      Get
        Return m_source IsNot Nothing
      End Get
    End Property
  End Class
End Namespace
