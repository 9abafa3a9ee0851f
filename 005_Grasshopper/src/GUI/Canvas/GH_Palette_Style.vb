' Holds the fill, edge and text colours for a canvas palette and turns the fill into a brush for a
' given rectangle and zoom. The shorter constructors derive the missing colours from the fill and
' chain to the three-colour constructor, which only stores them.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas
Public Class GH_PaletteStyle


  Public m_fill As Color
  Public m_edge As Color
  Public m_text As Color

  Public Property Fill As Color
    Get
      Return m_fill
    End Get
    Set(ByVal value As Color)
      m_fill = value
    End Set
  End Property
  Public Property Edge As Color
    Get
      Return m_edge
    End Get
    Set(ByVal value As Color)
      m_edge = value
    End Set
  End Property
  Public Property Text As Color
    Get
      Return m_text
    End Get
    Set(ByVal value As Color)
      m_text = value
    End Set
  End Property

  Public Sub New(ByVal fill As Color)
    Me.New(fill, GH_GraphicsUtil.ScaleColour(fill, 0.25))
  End Sub

  Public Sub New(ByVal fill As Color, ByVal edge As Color)
    Me.New(fill, edge, GH_GraphicsUtil.ForegroundColour(fill, 255))
  End Sub

  Public Sub New(ByVal fill As Color, ByVal edge As Color, ByVal text As Color)
    Me.m_fill = fill
    Me.m_edge = edge
    Me.m_text = text
  End Sub

  ''' <summary>
  ''' Returns a new brush on each call, so the caller disposes it. Below zoom 0.3 the fill is flat.
  ''' From 0.3 upward, a vertical gradient runs from an offset fill at the top of rec to the plain
  ''' fill at the bottom, with the offset taken from zoom by BlendInteger.
  ''' </summary>
  Public Overridable Function CreateBrush(ByVal rec As RectangleF, ByVal zoom As Single) As Brush

    If (zoom < 0.3) Then
      Return New SolidBrush(m_fill)
    End If

    Dim b As LinearGradientBrush
    Dim gf As Integer = GH_GraphicsUtil.BlendInteger(0.3, 0.5, 0, 30, zoom)
    b = New LinearGradientBrush(rec, GH_GraphicsUtil.OffsetColour(m_fill, gf), m_fill, LinearGradientMode.Vertical)
    b.WrapMode = WrapMode.TileFlipY
    Return b
  End Function

End Class

End Namespace
