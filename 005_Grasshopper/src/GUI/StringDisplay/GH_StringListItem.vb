' Two list entries for string display. The base item holds text and a layout rectangle through
' IGH_StringListItem, and the subclass also carries an integer index. Both are plain mutable
' holders that never validate the text, the rectangle or the index.
Namespace Grasshopper.GUI.StringDisplay

  ''' <summary>
  ''' Represents a simplistic string list item.
  ''' </summary>
  Public Class GH_StringListItem
    Implements IGH_StringListItem

#Region " Members "

    Protected m_text As String
    ''' <summary>
    ''' Layout rectangle set from outside; it stays an empty Rectangle until something assigns it.
    ''' </summary>
    Protected m_size As Rectangle

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Content is stored as given, including Nothing.
    ''' </summary>
    Public Sub New(ByVal content As String)
      m_text = content
    End Sub

#End Region

#Region " Properties "

    Public Overridable Property Text() As String Implements IGH_StringListItem.Text
      Get
        Return m_text
      End Get
      Set(ByVal value As String)
        m_text = value
      End Set
    End Property
    ''' <summary>
    ''' Overridable, so subclasses can compute or react to the layout instead of only storing it.
    ''' </summary>
    Public Overridable Property Size() As System.Drawing.Rectangle Implements IGH_StringListItem.Size
      Get
        Return m_size
      End Get
      Set(ByVal value As Rectangle)
        m_size = value
      End Set
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Represents a string list item with an associated index. 
  ''' </summary>
  Public Class GH_StringListItemAndIndex
    Inherits GH_StringListItem

#Region " Members "

    ''' <summary>
    ''' Supplied at construction and freely reassigned; this class neither checks nor uses it.
    ''' </summary>
    Protected m_index As Integer

#End Region

#Region " Constructor "

    Public Sub New(ByVal content As String, ByVal new_index As Integer)
      MyBase.New(content)
      m_index = new_index
    End Sub

#End Region

#Region " Properties "

    Public Property Index() As Integer
      Get
        Return m_index
      End Get
      Set(ByVal value As Integer)
        m_index = value
      End Set
    End Property

#End Region

  End Class

End Namespace
