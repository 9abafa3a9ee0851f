Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
''' <summary>
''' A rounded box with optional jagged edges, a highlight bar, text or an icon, and connection
''' grips. It caches GraphicsPath objects, so it must be disposed.
''' </summary>
Public Class GH_Capsule
  Implements IDisposable

#Region " Members "
  ''' <summary>
  ''' The factory overloads pass these constants.
  ''' </summary>
  Public Const DefaultHighlight As Integer = 8
  Public Const DefaultRadius As Integer = 3

  ''' <summary>
  ''' Corner radii in clockwise order from the top left, index 0 to 3. CreateCapsule clamps them to
  ''' zero or more.
  ''' </summary>
  Friend m_radius0 As Integer = DefaultRadius
  Friend m_radius1 As Integer = DefaultRadius
  Friend m_radius2 As Integer = DefaultRadius
  Friend m_radius3 As Integer = DefaultRadius
  Friend m_box As Rectangle
  ''' <summary>
  ''' Equals m_box unless a text factory supplies a separate text box.
  ''' </summary>
  Friend m_boxText As Rectangle
  Friend m_jaggedLeft As Boolean = False
  Friend m_jaggedRight As Boolean = False
  Friend m_highlight As Integer = DefaultHighlight
  Friend m_palette As GH_Palette = GH_Palette.White
  Friend m_font As Font
  Friend m_text As String
  Friend m_orientation As GH_Orientation = GH_Orientation.horizontal_center

  ''' <summary>
  ''' Built lazily. When a shape input changes, each path must be disposed and set to Nothing so the
  ''' getter rebuilds it.
  ''' </summary>
  Friend cache_outline As GraphicsPath
  Friend cache_highlight As GraphicsPath

  Public ReadOnly Property OutlineShape As GraphicsPath
    Get
      If (cache_outline Is Nothing) Then
        ' An empty box gives Nothing and nothing is cached, so callers must handle Nothing, as
        ' Contains does.
        If (m_box.IsEmpty) Then Return Nothing
        cache_outline = GH_CapsuleRenderEngine.CreateJaggedRectangle(m_box, m_radius0, m_radius1, m_radius2, m_radius3, JaggedLeft, JaggedRight)
      End If

      Return cache_outline
    End Get
  End Property
  Public ReadOnly Property HighlightShape As GraphicsPath
    Get
      ' A highlight of 0 gives Nothing. Only the radii at index 0 and 1 shape the bar.
      If (cache_highlight Is Nothing AndAlso m_highlight > 0) Then
        cache_highlight = GH_CapsuleRenderEngine.CreateHighlightBar(m_box, m_radius0, m_radius1, m_highlight, JaggedLeft, JaggedRight)
      End If

      Return cache_highlight
    End Get
  End Property
#End Region

#Region " Construction/Destruction "
  ''' <summary>
  ''' Instances come only from the factory methods, which apply the size and radius clamping.
  ''' </summary>
  Private Sub New()
    '' This function does absolutely nothing.
    '' It just prevents random people from instantiating Grasshopper Capsules.
  End Sub

  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As Rectangle, ByVal palette As GH_Palette) As GH_Capsule
    Return CreateCapsule(box, palette, DefaultRadius, DefaultHighlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As Rectangle, ByVal palette As GH_Palette, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateCapsule(box, palette, {radius, radius, radius, radius}, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As Rectangle, ByVal palette As GH_Palette, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    If (radii Is Nothing) Then Throw New ArgumentNullException("radii")
    ' Fewer than four radii throws IndexOutOfRangeException, not an ArgumentException. Elements
    ' past the fourth are ignored.
    If (radii.Length < 4) Then Throw New System.IndexOutOfRangeException("radii must contain at least 4 integers")

    Dim rc As New GH_Capsule()
    ' Each side under 2 is grown by 1 on both sides, once. Width 0 becomes 2 and width 1 becomes
    ' 3, and X moves left by 1 so the box stays centred.
    If (box.Width < 2) Then box.Inflate(1, 0)
    If (box.Height < 2) Then box.Inflate(0, 1)
    rc.m_box = box
    ' The text area defaults to the whole box, after any inflation.
    rc.m_boxText = box
    rc.m_palette = palette
    ' Negative highlight and radii clamp to 0. A highlight of 0 means no highlight bar is built.
    rc.m_highlight = Math.Max(highlight, 0)
    rc.m_radius0 = Math.Max(radii(0), 0)
    rc.m_radius1 = Math.Max(radii(1), 0)
    rc.m_radius2 = Math.Max(radii(2), 0)
    rc.m_radius3 = Math.Max(radii(3), 0)

    Return rc
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As RectangleF, ByVal palette As GH_Palette) As GH_Capsule
    ' Converted with GH_Convert.ToRectangle, then subject to the same size checks as the integer
    ' overloads.
    Return CreateCapsule(GH_Convert.ToRectangle(box), palette)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As RectangleF, ByVal palette As GH_Palette, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateCapsule(GH_Convert.ToRectangle(box), palette, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is set to Nothing.</returns>
  Public Shared Function CreateCapsule(ByVal box As RectangleF, ByVal palette As GH_Palette, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateCapsule(GH_Convert.ToRectangle(box), palette, radii, highlight)
  End Function

  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String) As GH_Capsule
    ' These overloads supply GH_FontServer.StandardAdjusted, so the font is never Nothing here.
    Return CreateTextCapsule(box, textbox, palette, text, GH_FontServer.StandardAdjusted)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, GH_FontServer.StandardAdjusted, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, GH_FontServer.StandardAdjusted, radii, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font) As GH_Capsule
    ' Horizontal centre, radius 3 and highlight 8, the same as the defaults.
    Return CreateTextCapsule(box, textbox, palette, text, font, GH_Orientation.horizontal_center, DefaultRadius, DefaultHighlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, font, GH_Orientation.horizontal_center, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, font, GH_Orientation.horizontal_center, radii, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, font, orientation, DefaultRadius, DefaultHighlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(box, textbox, palette, text, font, orientation, {radius, radius, radius, radius}, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As Rectangle, ByVal textbox As Rectangle, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    ' Box and radii are validated first, so a bad radii array is reported before a missing font.
    ' The text box is stored as given, with no inflation and no check against the box.
    Dim rc As GH_Capsule = CreateCapsule(box, palette, radii, highlight)
    ' Nothing becomes an empty string, so text capsules never hold Nothing text.
    If (text Is Nothing) Then text = String.Empty
    If (font Is Nothing) Then Throw New ArgumentNullException("font")

    rc.m_orientation = orientation
    rc.m_boxText = textbox
    rc.m_text = text
    rc.m_font = font
    Return rc
  End Function

  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule. The font property is the standard adjusted font.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, radii, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font, radii, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font, orientation)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <param name="radius">Corner radius in pixels.</param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation, ByVal radius As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font, orientation, radius, highlight)
  End Function
  ''' <summary>
  ''' Creates a capsule for fully customized rendering of text items.
  ''' </summary>
  ''' <param name="box">Rectangular area for the entire capsule.</param>
  ''' <param name="textbox">Rectangular area for the text capsule.</param>
  ''' <param name="palette">GDI+ style palette.</param>
  ''' <param name="text">Text to render.</param>
  ''' <param name="font">Font to use. Cannot be Nothing.</param>
  ''' <param name="orientation">Test orientation.</param>
  ''' <param name="radii">
  ''' Corner radii in pixels.
  ''' Must be an array of four integers, one for each corner, defined in clockwise order starting
  ''' from the top left corner.
  ''' </param>
  ''' <param name="highlight">Depth of surface highlight in pixels.</param>
  ''' <returns>A rendering capsule.</returns>
  Public Shared Function CreateTextCapsule(ByVal box As RectangleF, ByVal textbox As RectangleF, ByVal palette As GH_Palette, ByVal text As String, ByVal font As Font, ByVal orientation As GH_Orientation, ByVal radii() As Integer, ByVal highlight As Integer) As GH_Capsule
    Return CreateTextCapsule(GH_Convert.ToRectangle(box), GH_Convert.ToRectangle(textbox), palette, text, font, orientation, radii, highlight)
  End Function

  ''' <summary>
  ''' Releases only the cached paths. The font is not disposed by the capsule. m_disposed is set
  ''' even when disposing is False.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If (Not m_disposed) Then
      If (disposing) Then
        If (cache_outline IsNot Nothing) Then
          cache_outline.Dispose()
          cache_outline = Nothing
        End If

        If (cache_highlight IsNot Nothing) Then
          cache_highlight.Dispose()
          cache_highlight = Nothing
        End If
      End If
    End If

    m_disposed = True
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  Protected m_disposed As Boolean = False
#End Region

#Region " Grips "
  ''' <summary>
  ''' These lists are returned directly by InputGrips and OutputGrips, so callers can edit them
  ''' without the Add methods.
  ''' </summary>
  Friend m_grips_in As New List(Of Point)(1)
  Friend m_grips_out As New List(Of Point)(1)

  Public ReadOnly Property InputGrips As List(Of Point)
    Get
      Return m_grips_in
    End Get
  End Property
  Public ReadOnly Property OutputGrips As List(Of Point)
    Get
      Return m_grips_out
    End Get
  End Property
  Public Sub AddInputGrip(ByVal Y As Single)
    ' Places the grip on the left edge of the box. Convert.ToInt32 rounds half to even, so 2.5
    ' becomes 2 and 3.5 becomes 4.
    AddInputGrip(New Point(m_box.Left, Convert.ToInt32(Y)))
  End Sub
  Public Sub AddInputGrip(ByVal X As Single, ByVal Y As Single)
    AddInputGrip(New Point(Convert.ToInt32(X), Convert.ToInt32(Y)))
  End Sub
  Public Sub AddInputGrip(ByVal P As Point)
    m_grips_in.Add(P)
  End Sub
  Public Sub AddInputGrip(ByVal P As PointF)
    m_grips_in.Add(GH_Convert.ToPoint(P))
  End Sub
  Public Sub AddOutputGrip(ByVal Y As Single)
    ' Rectangle.Right is X + Width. A box at X = 10 with Width = 50 puts the grip at x = 60.
    AddOutputGrip(New Point(m_box.Right, Convert.ToInt32(Y)))
  End Sub
  Public Sub AddOutputGrip(ByVal X As Single, ByVal Y As Single)
    AddOutputGrip(New Point(Convert.ToInt32(X), Convert.ToInt32(Y)))
  End Sub
  Public Sub AddOutputGrip(ByVal P As Point)
    m_grips_out.Add(P)
  End Sub
  Public Sub AddOutputGrip(ByVal P As PointF)
    m_grips_out.Add(GH_Convert.ToPoint(P))
  End Sub
#End Region

#Region " Properties "
  Public ReadOnly Property Box As Rectangle
    Get
      Return m_box
    End Get
  End Property
  Public ReadOnly Property Box_Content As Rectangle
    Get
      Return m_boxText
    End Get
  End Property

  Public ReadOnly Property Highlight As Integer
    Get
      Return m_highlight
    End Get
  End Property

  ''' <summary>
  ''' Gets a value indicating whether the left edge of the Capsule should be jagged.
  ''' </summary>
  Public ReadOnly Property JaggedLeft As Boolean
    Get
      Return m_jaggedLeft
    End Get
  End Property
  ''' <summary>
  ''' Gets a value indicating whether the right edge of the Capsule should be jagged.
  ''' </summary>
  Public ReadOnly Property JaggedRight As Boolean
    Get
      Return m_jaggedRight
    End Get
  End Property
  ''' <summary>
  ''' Defines if capsule edges should be jagged.
  ''' </summary>
  ''' <param name="left">Make left edge jagged if set to True.</param>
  ''' <param name="right">Make right edge jagged if set to True.</param>
  Public Sub SetJaggedEdges(ByVal left As Boolean, ByVal right As Boolean)
    ' With unchanged flags this returns early, so the cached paths survive.
    If (m_jaggedLeft = left AndAlso m_jaggedRight = right) Then Return

    m_jaggedLeft = left
    m_jaggedRight = right

    ' Both cached shapes depend on the jagged flags. Discarding them makes the next OutlineShape
    ' or HighlightShape read rebuild them.
    If (cache_outline IsNot Nothing) Then
      cache_outline.Dispose()
      cache_outline = Nothing
    End If

    If (cache_highlight IsNot Nothing) Then
      cache_highlight.Dispose()
      cache_highlight = Nothing
    End If
  End Sub

#Region " Radii and indexing "
  ''' <summary>
  ''' Default property, so capsule(i) returns corner radius i. Indices outside 0 to 3 throw.
  ''' </summary>
  Default Public ReadOnly Property Radius(ByVal index As Integer) As Integer
    Get
      Select Case (index)
        Case 0
          Return m_radius0
        Case 1
          Return m_radius1
        Case 2
          Return m_radius2
        Case 3
          Return m_radius3
        Case Else
          Throw New System.ArgumentOutOfRangeException("index must be larger than or equal to zero and smaller than four")
      End Select
    End Get
  End Property
  Public ReadOnly Property MaxRadius As Integer
    Get
      Return Math.Max(m_radius0, Math.Max(m_radius1, Math.Max(m_radius2, m_radius3)))
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Setters here leave the cached paths alone, since the outline does not depend on text. A
  ''' Nothing font disables text rendering.
  ''' </summary>
  Public Property Font As Font
    Get
      Return m_font
    End Get
    Set(ByVal value As Font)
      m_font = value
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
  Public Property TextOrientation As GH_Orientation
    Get
      Return m_orientation
    End Get
    Set(ByVal value As GH_Orientation)
      m_orientation = value
    End Set
  End Property
  Public Property Palette As GH_Palette
    Get
      Return m_palette
    End Get
    Set(ByVal value As GH_Palette)
      m_palette = value
    End Set
  End Property

#End Region

#Region " Functionality "
  ''' <summary>
  ''' First rejects points outside the box grown by 1 on each side. For a box at 0,0 of size 10 by
  ''' 10, that means anything outside -1 to 11. Then it tests the exact rounded or jagged outline.
  ''' </summary>
  Public Function Contains(ByVal pt As PointF) As Boolean
    Dim r As RectangleF = m_box
    r.Inflate(1.0!, 1.0!)
    If Not r.Contains(pt) Then Return False

    ' Reading OutlineShape builds and caches the path on the first hit test.
    If (OutlineShape Is Nothing) Then
      Return m_box.Contains(GH_Convert.ToPoint(pt))
    Else
      Return OutlineShape.IsVisible(pt)
    End If
  End Function
  Public ReadOnly Property RenderEngine As GH_CapsuleRenderEngine
    Get
      Return m_engine
    End Get
  End Property

#Region " Render "
  ''' <summary>
  ''' The engine is created with this capsule and reads its state when rendering.
  ''' </summary>
  Private m_engine As New GH_CapsuleRenderEngine(Me)
  Public Sub Render(ByVal G As Graphics, ByVal selected As Boolean, ByVal locked As Boolean, ByVal hidden As Boolean)
    Render(G, Nothing, selected, locked, hidden)
  End Sub
  Public Sub Render(ByVal G As Graphics, ByVal colour As Color)
    Render(G, Nothing, colour)
  End Sub
  Public Sub Render(ByVal G As Graphics, ByVal style As GH_PaletteStyle)
    Render(G, Nothing, style)
  End Sub
  Public Sub Render(ByVal G As Graphics, ByVal icon As Image, ByVal selected As Boolean, ByVal locked As Boolean, ByVal hidden As Boolean)
    ' Derives the style from the palette and the selected, locked and hidden flags.
    Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(m_palette, selected, locked, hidden)
    Render(G, icon, style)
  End Sub
  Public Sub Render(ByVal G As Graphics, ByVal icon As Image, ByVal colour As Color)
    Dim style As New GH_PaletteStyle(colour)
    Render(G, icon, style)
  End Sub
  Public Sub Render(ByVal G As Graphics, ByVal icon As Image, ByVal style As GH_PaletteStyle)
    ' Elements(0) is M11 of the current transform, which equals the horizontal zoom when there is
    ' no rotation or shear. A zoom of 2 gives 2.
    Dim scaleX As Single
    Using xform As Matrix = G.Transform
      scaleX = xform.Elements(0)
    End Using

    ' A translucent fill, alpha below 255, uses the alternative grips. Layers are painted in
    ' order: grips, background, highlight, outline, then content, each over the previous.
    If (style.Fill.A < 255) Then
      m_engine.RenderGrips_Alternative(G)
    Else
      m_engine.RenderGrips(G)
    End If

    m_engine.RenderBackground(G, scaleX, style)
    m_engine.RenderHighlight(G)
    m_engine.RenderOutlines(G, scaleX, style)

    ' An icon takes precedence, and text is not drawn even if text and font are set.
    If (icon IsNot Nothing) Then
      m_engine.RenderIcon(G, icon, 0, 0)
      Return
    Else

      ' Both are needed. Plain CreateCapsule leaves the font as Nothing, so those capsules draw no
      ' text unless Font is set.
      If (m_text IsNot Nothing AndAlso m_font IsNot Nothing) Then
        m_engine.RenderText(G, style.Text)
      End If
    End If
  End Sub
#End Region
#End Region

End Class
End Namespace
