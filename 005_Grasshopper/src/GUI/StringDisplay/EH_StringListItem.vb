' Two list item types that hold display text together with a rectangle assigned from outside. The
' second type also carries an integer index. Neither type computes its own size.
Namespace Grasshopper.GUI.StringDisplay
Public Class EH_StringListItem
    Implements IEH_StringListItem

    Protected m_text As String 
    ''' <summary>
    ''' The constructor does not set this field, so it stays the default empty Rectangle until the
    ''' Size setter assigns it.
    ''' </summary>
    Protected m_size As System.Drawing.Rectangle

    Public Sub New(ByVal content As String)
        m_text = content
    End Sub

    Public Overridable Property Text() As String Implements Grasshopper.GUI.StringDisplay.IEH_StringListItem.Text
        Get
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
        End Set
    End Property

    Public Overridable Property Size() As System.Drawing.Rectangle Implements Grasshopper.GUI.StringDisplay.IEH_StringListItem.Size
        Get
            Return m_size
        End Get
        Set(ByVal value As Rectangle)
            m_size = value
        End Set
    End Property
End Class
''' <summary>
''' Adds an index next to the text. The constructor sets it and the property can change it later.
''' Nothing here checks its range or keeps it in step with a list position.
''' </summary>
Public Class EH_StringListItemAndIndex
    Inherits EH_StringListItem

    Protected m_index As Integer

    Public Sub New(ByVal content As String, ByVal new_index As Integer)
        MyBase.New(content)
        m_index = new_index
    End Sub

    Public Property Index() As Integer
        Get
            Return m_index
        End Get
        Set(ByVal value As Integer)
            m_index = value
        End Set
    End Property
End Class
End Namespace
