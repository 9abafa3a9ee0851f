Namespace Grasshopper.GUI
  ''' <summary>
  ''' Grasshopper tooltip display event args
  ''' </summary>
Public NotInheritable Class GH_TooltipDisplayEventArgs
  Inherits EventArgs
  Implements IGH_Tooltip

#Region " Members "
  Private m_icon As Bitmap
  Private m_diagram As Bitmap
  Private m_title As String
  Private m_text As String
  Private m_description As String
  Private m_control As Control
  Private m_point As Point
  ''' <summary>
  ''' Starts as Rectangle.Empty (zero size at 0,0) and stays so unless a handler sets Region.
  ''' </summary>
  Private m_region As Rectangle = Rectangle.Empty
#End Region

#Region " Constructors "
  ''' <summary>
  ''' Friend, so only code in this assembly creates these. Control and Point are fixed here and have
  ''' no setters; every other field is left for handlers to fill.
  ''' </summary>
  Friend Sub New(ByVal control As Control, ByVal point As Point)
    m_control = control
    m_point = point
  End Sub
#End Region

#Region " Properties "

  ''' <summary>
  ''' Gets the control the tooltip belongs to.
  ''' </summary>
  Public ReadOnly Property Control() As Control
    Get
      Return m_control
    End Get
  End Property

  ''' <summary>
  ''' Gets the point in which the tooltip will be placed.
  ''' </summary>
  Public ReadOnly Property Point() As Point
    Get
      Return m_point
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the small icon to be placed in the upper left corner of the tooltip.
  ''' The recommended size is 24x24 pixels.
  ''' </summary>
  Public Property Icon() As Bitmap Implements IGH_Tooltip.Icon
    Get
      Return m_icon
    End Get
    Set(ByVal value As Bitmap)
      m_icon = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the diagram image to be displayed below the texts. It's up to the owner of the tooltip 
  ''' to keep aspect ratios and keep the 150 pixel width guide line in mind. The current maximum dimensions 
  ''' for the diagram is 600x400 pixels.
  ''' </summary>
  Public Property Diagram() As Bitmap
    Get
      Return m_diagram
    End Get
    Set(ByVal value As Bitmap)
      m_diagram = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the title to display. Title text is displayed in bold letters.
  ''' </summary>
  Public Property Title() As String Implements IGH_Tooltip.Title
    Get
      Return m_title
    End Get
    Set(ByVal value As String)
      m_title = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the text to display.  Text is displayed in regular font.
  ''' </summary>
  Public Property Text() As String Implements IGH_Tooltip.Text
    Get
      Return m_text
    End Get
    Set(ByVal value As String)
      m_text = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the description to display.
  ''' </summary>
  Public Property Description() As String Implements IGH_Tooltip.Description
    Get
      Return m_description
    End Get
    Set(ByVal value As String)
      m_description = value
    End Set
  End Property
#End Region

#Region " Methods "
  ''' <summary>
  ''' True when there is enough text to show. Only Title and Text count: a tooltip with just a
  ''' Description, Icon or Diagram reports False.
  ''' </summary>
  Public ReadOnly Property Valid() As Boolean
    Get
      ' Null and "" are treated alike, so Title = "" with Text = "x" is still valid.
      Return Not String.IsNullOrEmpty(Title) OrElse Not String.IsNullOrEmpty(Text)
    End Get
  End Property
#End Region

#Region " Additions in SDK v9.2 "
  ''' <summary>Gets or sets a bounding rectangle (in Viewport coordinates) that will be used to gather mouse hovers.</summary>
  Public Property Region As Rectangle
    Get
      Return m_region
    End Get
    Set(value As Rectangle)
      ' Stored as given, with no check that the rectangle is non-empty or inside the control.
      m_region = value
    End Set
  End Property
#End Region

End Class
End Namespace
