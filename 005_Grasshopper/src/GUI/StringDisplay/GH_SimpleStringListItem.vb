' Implements a single text entry in a string list. The item keeps its text, font, colour and
' alignment. It measures itself with GH_FontServer for a given layout width and draws the text
' vertically centred in a destination rectangle. BoundingBox is plain storage for callers to set.
Imports System.Drawing

Namespace Grasshopper.GUI.StringDisplay
  Public Class GH_SimpleStringListItem
    Implements IGH_StringListItem

    Private m_font As Font
    Private m_text As String
    Private m_type As Integer
    ''' <summary>
    ''' Black unless a colour constructor or the Colour setter supplies another.
    ''' </summary>
    Private m_colour As Color = Color.Black
    Private m_boundingBox As Rectangle
    ''' <summary>
    ''' This initializer reads the Alignment property before any constructor body runs, so the field
    ''' starts at the enum default, Near. The text constructors then set it explicitly.
    ''' </summary>
    Private m_textAlignment As StringAlignment = Me.Alignment

    Public Sub New()

    End Sub
    Public Sub New(ByVal text As String, ByVal font As Font)
      m_text = text
      m_font = font
      m_textAlignment = StringAlignment.Near
    End Sub
    Public Sub New(ByVal text As String, ByVal font As Font, ByVal colour As Color)
      m_text = text
      m_font = font
      m_colour = colour
      m_textAlignment = StringAlignment.Near
    End Sub
    Public Sub New(ByVal text As String, ByVal font As Font, ByVal alignment As StringAlignment)
      m_text = text
      m_font = font
      m_textAlignment = alignment
    End Sub
    Public Sub New(ByVal text As String, ByVal font As Font, ByVal colour As Color, ByVal alignment As StringAlignment)
      m_text = text
      m_font = font
      m_colour = colour
      m_textAlignment = alignment
    End Sub

    Public Property BoundingBox As Rectangle Implements IGH_StringListItem.BoundingBox
      Get
        Return m_boundingBox
      End Get
      Set(ByVal value As Rectangle)
        m_boundingBox = value
      End Set
    End Property
    Public Property Text As String
      Get
        Return m_text
      End Get
      Set(ByVal value As String)
        m_text = value
      End Set
    End Property
    Public Property Font As Font
      Get
        Return m_font
      End Get
      Set(ByVal value As Font)
        m_font = value
      End Set
    End Property
    Public Property Type As Integer
      Get
        Return m_type
      End Get
      Set(ByVal value As Integer)
        m_type = value
      End Set
    End Property
    Public Property Colour As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        m_colour = value
      End Set
    End Property
    Public Property Alignment As StringAlignment
      Get
        Return m_textAlignment
      End Get
      Set(ByVal value As StringAlignment)
        m_textAlignment = value
      End Set
    End Property

    ''' <summary>
    ''' Measures the text with the item's own font at the given width, then converts the result to a
    ''' Size with GH_Convert.ToSize.
    ''' </summary>
    Public Overridable Function ComputeSize(ByVal layoutWidth As Integer) As Size Implements IGH_StringListItem.ComputeSize
      Return Kernel.GH_Convert.ToSize(Kernel.GH_FontServer.MeasureString(m_text, m_font, layoutWidth))
    End Function
    ''' <summary>
    ''' Draws nothing when the text is null or empty or no font is set. Otherwise the horizontal
    ''' placement follows Alignment, and the text is always centred vertically.
    ''' </summary>
    Public Overridable Sub RenderItem(ByVal G As Graphics, ByVal destination As System.Drawing.Rectangle) Implements IGH_StringListItem.RenderItem
      If (m_text Is Nothing) Then Return
      If (m_text.Length = 0) Then Return
      If (m_font Is Nothing) Then Return

      Dim b As New SolidBrush(m_colour)
      Dim f As New StringFormat()
      f.Alignment = Me.Alignment
      f.LineAlignment = StringAlignment.Center
      G.DrawString(m_text, m_font, b, destination, f)
      f.Dispose()
      b.Dispose()
    End Sub


  End Class
End Namespace
