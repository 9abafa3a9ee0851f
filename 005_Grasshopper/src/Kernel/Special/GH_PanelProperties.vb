Imports GH_IO.Serialization
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Stores a collection of settings for <see cref="GH_Panel"/> objects.
  ''' </summary>
  Public Class GH_PanelProperties
    Implements GH_IO.GH_ISerializable

#Region " Members "

    Private m_alignment As GH_Panel.Alignment
    Private m_wrap As Boolean
    Private m_multiline As Boolean
    Private m_specialCodes As Boolean
    Private m_drawPaths As Boolean
    Private m_drawIndices As Boolean
    Private m_streamContents As Boolean
    Private m_streamPath As String

    ''' <summary>
    ''' The Colour setter keeps these four colours in step. Only the back colour is written to
    ''' files; the others are derived again on load.
    ''' </summary>
    Private m_backColour As Color
    Private m_foreColour As Color
    Private m_backColourSelected As Color
    Private m_foreColourSelected As Color

    ''' <summary>
    ''' m_fontAssigned is the user's choice and the only font that is saved. m_fontResolved caches
    ''' what Font returns and may be a default built from settings.
    ''' </summary>
    Private m_fontAssigned As Font
    Private m_fontResolved As Font
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new collection of GH_Panel properties with the following values:
    ''' Multiline: True
    ''' Wrap: True
    ''' SpecialCodes: False
    ''' DrawPaths: True
    ''' DrawIndices: True
    ''' BackColour: <see cref="GH_Skin.panel_back"/>
    ''' ForeColour: <see cref="GH_Skin.panel_fore"/>
    ''' Font: <see cref="Font"/> returns <see cref="GH_FontServer.Console"/>
    ''' Alignment: <see cref="GH_Panel.Alignment.Default"/>
    ''' </summary>
    Public Sub New()
      ResetToDefault()
    End Sub
    ''' <summary>
    ''' Initializes a new collection of GH_Panel properties by copying another instance.
    ''' </summary>
    ''' <param name="other">Other instance to copy values from.</param>
    Public Sub New(ByVal other As GH_PanelProperties)
      ' Defaults are applied first, so a Nothing argument yields a default instance.
      ResetToDefault()

      If (Not other Is Nothing) Then
        m_alignment = other.m_alignment
        m_multiline = other.m_multiline
        m_wrap = other.m_wrap
        m_drawIndices = other.m_drawIndices
        m_drawPaths = other.m_drawPaths
        m_specialCodes = other.m_specialCodes

        m_streamContents = other.m_streamContents
        m_streamPath = other.m_streamPath

        m_backColour = other.m_backColour
        m_backColourSelected = other.m_backColourSelected
        m_foreColour = other.m_foreColour
        m_foreColourSelected = other.m_foreColourSelected

        If (Not other.m_fontAssigned Is Nothing) Then
          ' Cloned so the two instances never share one Font object. The resolved cache is not
          ' copied and is rebuilt on first access.
          m_fontAssigned = DirectCast(other.m_fontAssigned.Clone, Font)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Resets this collection to the default GH_Panel settings.
    ''' Please refer to the GH_PanelProperties() constructor for more details.
    ''' </summary>
    Public Sub ResetToDefault()
      Alignment = GH_Panel.Alignment.Default
      Wrap = True
      Multiline = True
      SpecialCodes = False
      DrawPaths = True
      DrawIndices = True
      ' Goes through the Colour setter, which also sets both foreground colours and the selected
      ' back colour.
      Colour = GH_Skin.panel_back

      ' Both are cleared, so Font falls back to the settings default until a font is assigned.
      m_fontAssigned = Nothing
      m_fontResolved = Nothing

      StreamContents = False
      StreamPath = Nothing
    End Sub



#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the text alignment in the <see cref="GH_Panel"/> element.
    ''' </summary>
    Public Property Alignment As GH_Panel.Alignment
      Get
        Return m_alignment
      End Get
      Set(value As GH_Panel.Alignment)
        m_alignment = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Wrap component for all data in the <see cref="GH_Panel"/> element.
    ''' Long strings may wrap around if and only if this property is set to True.
    ''' </summary>
    Public Property Wrap As Boolean
      Get
        Return m_wrap
      End Get
      Set(value As Boolean)
        m_wrap = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the component that determines whether all items are listed on one
    ''' line or each data item is listed on a separate line.
    ''' </summary>
    Public Property Multiline As Boolean
      Get
        Return m_multiline
      End Get
      Set(value As Boolean)
        m_multiline = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the component that determines whether data is parsed for special 
    ''' RTF codes.
    ''' </summary>
    Public Property SpecialCodes As Boolean
      Get
        Return m_specialCodes
      End Get
      Set(value As Boolean)
        m_specialCodes = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the component that determines whether data tree paths are
    ''' displayed as internal labels.
    ''' </summary>
    Public Property DrawPaths As Boolean
      Get
        Return m_drawPaths
      End Get
      Set(value As Boolean)
        m_drawPaths = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the component that determines whether each data item is
    ''' prefixed by its index. This property does not apply to branches in the
    ''' Data Tree.
    ''' </summary>
    Public Property DrawIndices As Boolean
      Get
        Return m_drawIndices
      End Get
      Set(value As Boolean)
        m_drawIndices = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether GH_Panel should stream data from the specified location
    ''' into the Grasshopper internal threading model. This feature is needed when
    ''' large text files are added to GH_Panel, as the component would block Rhino for
    ''' the time it takes reading and passing the file contents.
    ''' </summary>
    Public Property StreamContents As Boolean
      Get
        Return m_streamContents
      End Get
      Set(value As Boolean)
        m_streamContents = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the location from which GH_Panel should stream data.
    ''' This property is ignored unless the <see cref="StreamContents"/> property is
    ''' set to True.
    ''' </summary>
    Public Property StreamPath As String
      Get
        Return m_streamPath
      End Get
      Set(value As String)
        m_streamPath = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the fill colour for this GH_Panel.
    ''' ForeColour and SelectedColours are automatically inferred from this value.
    ''' </summary>
    Public Property Colour As Color
      Get
        Return m_backColour
      End Get
      Set(value As Color)
        m_backColour = value

        ' Every assignment overwrites all three derived colours, so they cannot be set on their
        ' own.
        m_backColourSelected = GH_GraphicsUtil.BlendColour(value, Color.FromArgb(0, 255, 0), 0.4R)
        ' GetBrightness is in 0 to 1. A white back colour (1.0) gets black text; a back colour of
        ' 40, 40, 40 (about 0.16) gets white text.
        If (m_backColour.GetBrightness > 0.3) Then
          m_foreColour = Color.FromArgb(0, 0, 0)
          m_foreColourSelected = Color.FromArgb(0, 50, 0)
        Else
          m_foreColour = Color.FromArgb(255, 255, 255)
          m_foreColourSelected = Color.FromArgb(140, 250, 120)
        End If
      End Set
    End Property

    ''' <summary>
    ''' BackColour is taken from the <see cref="Colour"/> value.
    ''' </summary>
    Public ReadOnly Property InferredBackColour As Color
      Get
        Return m_backColour
      End Get
    End Property
    ''' <summary>
    ''' ForeColour is automatically inferred from the <see cref="Colour"/> value.
    ''' </summary>
    Public ReadOnly Property InferredForeColour As Color
      Get
        Return m_foreColour
      End Get
    End Property
    ''' <summary>
    ''' Selected BackColour is automatically inferred from the <see cref="Colour"/> value.
    ''' </summary>
    Public ReadOnly Property InferredBackColourSelected As Color
      Get
        Return m_backColourSelected
      End Get
    End Property
    ''' <summary>
    ''' Selected ForeColour is automatically inferred from the <see cref="Colour"/> value.
    ''' </summary>
    Public ReadOnly Property InferredForeColourSelected As Color
      Get
        Return m_foreColourSelected
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets the font uses by the GH_Panel.
    ''' If a font hasn't yet been assigned, <see cref="GH_FontServer.Console"/>
    ''' is used instead. The value reported is never null.
    ''' </summary>
    Public Property Font() As Font
      Get
        ' Lookup order is the cached value, then the assigned font, then a default built from
        ' CentralSettings. The result stays cached until the setter or ReevaluateDefaultFont
        ' clears it.
        Dim resolved As Font = m_fontResolved
        If (Not resolved Is Nothing) Then Return resolved

        Dim assigned As Font = m_fontAssigned
        If (Not assigned Is Nothing) Then
          m_fontResolved = assigned
          Return assigned
        End If

        Dim fontName As String = CentralSettings.PanelDefaultFontFamily
        Dim fontSize As Single = CentralSettings.PanelDefaultFontSize
        ' A size of zero or less in settings falls back to 8 divided by the UI scale, e.g. 4 at a
        ' scale of 2.
        If (fontSize <= 0) Then fontSize = 8 / GH_GraphicsUtil.UiScale

        If String.IsNullOrWhiteSpace(fontName) Then
          resolved = GH_FontServer.NewFont(GH_FontServer.Console.FontFamily, fontSize)
        Else
          resolved = GH_FontServer.NewFont(fontName, fontSize, FontStyle.Regular)
        End If

        m_fontResolved = resolved
        Return resolved
      End Get
      Set(value As Font)
        ' Clearing the cache makes the next get resolve again. Assigning Nothing returns the panel
        ' to the settings default.
        m_fontAssigned = value
        m_fontResolved = Nothing
      End Set
    End Property
    Friend Function HasAssignedFont() As Boolean
      Return Not (m_fontAssigned Is Nothing)
    End Function
    ''' <summary>
    ''' Drops only a cached default, so new CentralSettings values take effect. Returns False and
    ''' changes nothing when a font is assigned.
    ''' </summary>
    Friend Function ReevaluateDefaultFont() As Boolean
      If (m_fontAssigned Is Nothing) Then
        m_fontResolved = Nothing
        Return True
      End If
      Return False
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Increases the assigned font size on the <see cref="GH_Panel"/>.
    ''' This method is defensive and will catch all potential errors.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function IncreaseFont() As Boolean
      Dim oldFont = Me.Font
      Dim oldSize = oldFont.SizeInPoints
      ' Reads through Font, so a panel on the default font gets an assigned font here. From then
      ' on it saves that font and no longer follows the default settings.
      Dim newSize = Convert.ToSingle(Math.Round(oldSize * 1.25F, 1))
      ' Rounding can leave tiny sizes unchanged, e.g. 0.1 gives 0.125, which rounds back to 0.1.
      ' One point is added instead, so each call still grows the font.
      If (oldSize = newSize) Then newSize = oldSize + 1
      Dim newFont = GH_FontServer.NewFont(oldFont, newSize)
      If (newFont Is Nothing) Then Return False

      Me.Font = newFont
      Return True
    End Function
    ''' <summary>
    ''' Decreases the assigned font size on the <see cref="GH_Panel"/>.
    ''' This method is defensive and will catch all potential errors.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function DecreaseFont() As Boolean
      Dim oldFont = Me.Font
      ' The guard only checks the size before shrinking, so a size just above 1 can still drop
      ' below it, e.g. 1.1 to 0.9.
      If (oldFont.SizeInPoints <= 1) Then Return False

      Dim oldSize = oldFont.SizeInPoints
      ' Shrinks by 20% rounded to one decimal, e.g. 10 to 8 and 12.5 back to 10.
      Dim newSize = Convert.ToSingle(Math.Round(oldSize * 0.8F, 1))
      If (oldSize = newSize) Then newSize = oldSize - 1

      Dim newFont = GH_FontServer.NewFont(oldFont, newSize)
      If (newFont Is Nothing) Then Return False

      Me.Font = newFont
      Return True
    End Function

#End Region

#Region " I/O "

    ''' <summary>
    ''' Writes the contents of this GH_PanelProperties instance to a writer object.
    ''' </summary>
    ''' <param name="writer">Writer to serialize to.</param>
    ''' <returns>True if successfull.</returns>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' All items live in a PanelProperties chunk. Read uses the absence of this chunk to detect
      ' the legacy layout.
      Dim cnk = writer.CreateChunk("PanelProperties")
      cnk.SetBoolean("Multiline", Me.Multiline)
      cnk.SetBoolean("Wrap", Me.Wrap)
      cnk.SetBoolean("SpecialCodes", Me.SpecialCodes)
      cnk.SetBoolean("DrawIndices", Me.DrawIndices)
      cnk.SetBoolean("DrawPaths", Me.DrawPaths)
      ' Only the back colour is stored. Read passes it through the Colour setter to rebuild the
      ' derived colours.
      cnk.SetDrawingColor("Colour", Me.Colour)
      ' Default alignment is omitted. Read keeps the default from ResetToDefault when the item is
      ' missing.
      If (Me.Alignment <> GH_Panel.Alignment.Default) Then cnk.SetInt32("Alignment", CInt(Me.Alignment))

      cnk.SetBoolean("Stream", Me.StreamContents)
      If (Not String.IsNullOrEmpty(Me.StreamPath)) Then
        cnk.SetString("StreamPath", Me.StreamPath)
      End If

      ' Only an assigned font is saved, so panels on the default font pick up the reader's own
      ' settings on load.
      If (Not m_fontAssigned Is Nothing) Then
        Dim sub_cnk = cnk.CreateChunk("Font")
        sub_cnk.SetString("Family", m_fontAssigned.FontFamily.Name)
        sub_cnk.SetSingle("Size", m_fontAssigned.SizeInPoints)
        ' Bold and Italic are written only when true. Read treats a missing item as False.
        If (m_fontAssigned.Bold) Then sub_cnk.SetBoolean("Bold", m_fontAssigned.Bold)
        If (m_fontAssigned.Italic) Then sub_cnk.SetBoolean("Italic", m_fontAssigned.Italic)
      End If

      ' Always reports success.
      Return True
    End Function

    ''' <summary>
    ''' Reads the contents of this GH_PanelProperties instance from a reader object.
    ''' </summary>
    ''' <param name="reader">Reader to serialize from.</param>
    ''' <returns>True if successfull.</returns>
    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Reset first, so items missing from the file keep their defaults rather than values from
      ' before the read. This also covers the legacy path.
      ResetToDefault()

      Dim cnk = reader.FindChunk("PanelProperties")
      If cnk Is Nothing Then
        Return ReadLegacy(reader)
      End If

      ' These go straight to the fields. Only Alignment and Colour use the setters, Colour because
      ' it must derive the other colours.
      cnk.TryGetBoolean("Multiline", Me.m_multiline)
      cnk.TryGetBoolean("Wrap", Me.m_wrap)
      cnk.TryGetBoolean("SpecialCodes", Me.m_specialCodes)
      cnk.TryGetBoolean("DrawIndices", Me.m_drawIndices)
      cnk.TryGetBoolean("DrawPaths", Me.m_drawPaths)

      If (cnk.ItemExists("Alignment")) Then
        Me.Alignment = CType(cnk.GetInt32("Alignment"), GH_Panel.Alignment)
      End If
      If (cnk.ItemExists("Colour")) Then
        Me.Colour = cnk.GetDrawingColor("Colour")
      End If

      ' Stream Content
      cnk.TryGetBoolean("Stream", m_streamContents)
      If (cnk.ItemExists("StreamPath")) Then
        m_streamPath = cnk.GetString("StreamPath")
      End If


      Dim cnk_font = cnk.FindChunk("Font")
      ' Write puts the font inside the chunk, but a font chunk beside it is also accepted.
      If (cnk_font Is Nothing) Then cnk_font = reader.FindChunk("Font") 'Deprecated path.
      If Not cnk_font Is Nothing Then
        Dim family As String = cnk_font.GetString("Family")
        Dim size As Single = cnk_font.GetSingle("Size")
        Dim bold As Boolean = False
        Dim italic As Boolean = False
        cnk_font.TryGetBoolean("Bold", bold)
        cnk_font.TryGetBoolean("Italic", italic)

        Dim style As FontStyle = FontStyle.Regular
        If bold Then style = style Or FontStyle.Bold
        If italic Then style = style Or FontStyle.Italic

        Me.Font = GH_FontServer.NewFont(family, size, style)
      End If

      Return True
    End Function

    Private Function ReadLegacy(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Legacy files use other item names and carry no stream settings, so those stay at their
      ' defaults.
      reader.TryGetBoolean("EntryNumbers", Me.m_drawIndices)
      reader.TryGetBoolean("DrawPaths", Me.m_drawPaths)
      reader.TryGetBoolean("MultilineData", Me.m_multiline)
      reader.TryGetBoolean("WrapItems", Me.m_wrap)
      If (reader.ItemExists("Alignment")) Then
        ' Legacy codes 0, 1 and 2 map to Left, Default and Right. Any other code keeps Default.
        Dim align As Integer = 1
        reader.TryGetInt32("Alignment", align)
        Select Case (align)
          Case 0
            Me.Alignment = GH_Panel.Alignment.Left
          Case 1
            Me.Alignment = GH_Panel.Alignment.Default
          Case 2
            Me.Alignment = GH_Panel.Alignment.Right
          Case Else
        End Select
      ElseIf (reader.ItemExists("ContentAlign")) Then
        ' ContentAlign is only consulted when Alignment is absent, and it is cast without mapping.
        Me.Alignment = CType(reader.GetInt32("ContentAlign"), GH_Panel.Alignment)
      End If

      Dim cnk_font = reader.FindChunk("Font")
      If Not cnk_font Is Nothing Then
        Dim family As String = cnk_font.GetString("Family")
        Dim size As Single = cnk_font.GetSingle("Size")
        Dim bold As Boolean = cnk_font.GetBoolean("Bold")
        Dim italic As Boolean = cnk_font.GetBoolean("Italic")
        Dim style As FontStyle = FontStyle.Regular
        If bold Then style = style Or FontStyle.Bold
        If italic Then style = style Or FontStyle.Italic

        Me.Font = GH_FontServer.NewFont(family, size, style)
      End If

      ' The legacy back colour sits in the Attributes chunk. Without CustomBackColour, the skin
      ' default from ResetToDefault stays.
      Dim cnk_att = reader.FindChunk("Attributes")
      If cnk_att IsNot Nothing Then
        If (cnk_att.ItemExists("CustomBackColour")) Then
          Me.Colour = cnk_att.GetDrawingColor("CustomBackColour")
        End If
      End If

      Return True
    End Function

#End Region

  End Class
End Namespace
