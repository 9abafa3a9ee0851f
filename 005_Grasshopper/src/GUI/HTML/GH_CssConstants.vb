Namespace Grasshopper.GUI.HTML
  ''' <summary>
  ''' Every style property builds a new GH_CssStyle on each read. Colour changes apply to styles
  ''' fetched afterwards, and edits to a returned style affect no other.
  ''' </summary>
  Public NotInheritable Class GH_CssConstants
    ''' <summary>
    ''' Alpha is dropped, e.g. FromArgb(230, 240, 220) becomes "rgb(230, 240, 220)".
    ''' </summary>
    Private Function rgb(ByVal col As Drawing.Color) As String
      Return String.Format("rgb({0}, {1}, {2})", col.R, col.G, col.B)
    End Function

#Region "colours"
    ''' <summary>
    ''' The default background and foreground are a light green and a dark green; the two greens
    ''' used as chapter and section backgrounds fall between them.
    ''' </summary>
    Private m_background As Drawing.Color = Drawing.Color.FromArgb(230, 240, 220)
    Private m_foreground As Drawing.Color = Drawing.Color.FromArgb(30, 70, 10)
    ''' <summary>
    ''' Only TextFaintCheat reads this colour.
    ''' </summary>
    Private m_fakefaint As Drawing.Color = Drawing.Color.FromArgb(160, 180, 150)

    Private m_chapterback As Drawing.Color = Drawing.Color.FromArgb(200, 220, 185)
    Private m_sectionback As Drawing.Color = Drawing.Color.FromArgb(220, 230, 195)

    ''' <summary>
    ''' Setters store any Color without checks. This colour feeds only Default's background-color.
    ''' ColourForeground feeds Default's text colour and the border-color of BlockChapter and
    ''' BlockSection.
    ''' </summary>
    Public Property ColourBackground As Drawing.Color
      Set(ByVal value As Drawing.Color)
        m_background = value
      End Set
      Get
        Return m_background
      End Get
    End Property
    Public Property ColourForeground As Drawing.Color
      Set(ByVal value As Drawing.Color)
        m_foreground = value
      End Set
      Get
        Return m_foreground
      End Get
    End Property
    Public Property ColourFakeFaint As Drawing.Color
      Set(ByVal value As Drawing.Color)
        m_fakefaint = value
      End Set
      Get
        Return m_fakefaint
      End Get
    End Property

    ''' <summary>
    ''' Read only by BlockChapter.
    ''' </summary>
    Public Property ColourChapterBackground As Drawing.Color
      Set(ByVal value As Drawing.Color)
        m_chapterback = value
      End Set
      Get
        Return m_chapterback
      End Get
    End Property

    ''' <summary>
    ''' Read only by BlockSection.
    ''' </summary>
    Public Property ColourSectionBackground As Drawing.Color
      Set(ByVal value As Drawing.Color)
        m_sectionback = value
      End Set
      Get
        Return m_sectionback
      End Get
    End Property
#End Region

#Region "default style"
    Public ReadOnly Property [Default] As GH_CssStyle
      Get
        ' The constructor receives a class selector with its leading dot. Elements in the markup
        ' carry the same name without the dot, here gh_default.
        Dim rc As New GH_CssStyle(".gh_default")
        rc.AddProperty("color", rgb(Me.ColourForeground))
        rc.AddProperty("background-color", rgb(Me.ColourBackground))
        rc.AddProperty("font-family", """Georgia"", ""Times New Roman"", ""serif""")
        ' Zeroing padding, margin and border removes spacing around the outermost element, so the
        ' block styles below decide all spacing.
        rc.AddProperty("padding", "0")
        rc.AddProperty("margin", "0")
        rc.AddProperty("border", "0")
        Return rc
      End Get
    End Property
#End Region

#Region "text styles"
    ''' <summary>
    ''' This style sets no colour, so text colour comes from other rules that match the same
    ''' element, such as Default.
    ''' </summary>
    Public ReadOnly Property Text As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_text")
        rc.AddProperty("font-family", """Georgia"", ""serif""")
        ' Pixel sizes pass through UiAdjust so text follows the screen scaling, as do the other
        ' font sizes below.
        rc.AddProperty("font-size", UiAdjust(12).ToString + "px")
        Return rc
      End Get
    End Property
    Public ReadOnly Property TextMonospace As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textms")
        rc.AddProperty("font-family", """Lucida Console"", ""Courier New"", ""monospace""")
        rc.AddProperty("font-size", UiAdjust(12).ToString + "px")
        Return rc
      End Get
    End Property
    Public ReadOnly Property TextFaint As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textfaint")
        ' CSS opacity fades the element's whole rendering, including any background and child
        ' elements, not only the glyphs. TextFaintCheat avoids this by using a solid colour.
        rc.AddProperty("opacity", "0.3")
        Return rc
      End Get
    End Property
    Public ReadOnly Property TextFaintCheat As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textfaintcheat")
        ' A solid colour instead of opacity. Mixing 30% of the default foreground into the default
        ' background gives rgb(170, 189, 157), close to ColourFakeFaint.
        rc.AddProperty("color", rgb(Me.ColourFakeFaint))
        Return rc
      End Get
    End Property

    Public ReadOnly Property TextChapter As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textchapter")
        ' The four margin values run top, right, bottom, left, giving 10px above and 20px below a
        ' chapter title.
        rc.AddProperty("margin", "10px 0 20px 0px")
        ' Base sizes fall from 30 for chapters through 20 for sections and 15 for paragraphs to 12
        ' for plain text, before UiAdjust scales them.
        rc.AddProperty("font-size", UiAdjust(30).ToString + "px")
        rc.AddProperty("font-style", "oblique")
        ' Chapter titles are the only text style set in bold.
        rc.AddProperty("font-weight", "bold")
        Return rc
      End Get
    End Property
    Public ReadOnly Property TextSection As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textsection")
        rc.AddProperty("margin", "5px 0 10px 0")
        rc.AddProperty("font-size", UiAdjust(20).ToString + "px")
        rc.AddProperty("font-style", "oblique")
        Return rc
      End Get
    End Property
    Public ReadOnly Property TextParagraph As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_textparagraph")
        rc.AddProperty("margin", "5px 0 10px 0")
        rc.AddProperty("font-size", UiAdjust(15).ToString + "px")
        Return rc
      End Get
    End Property
#End Region

#Region "block styles"
    Public ReadOnly Property BlockContent As GH_CssStyle
      Get
        ' The emitted class is .gh_blocktext, so markup must use that name.
        Dim rc As New GH_CssStyle(".gh_blocktext")
        rc.AddProperty("margin", "0")
        ' Side padding is 10px here, half of the 20px used by the chapter, section and paragraph
        ' blocks.
        rc.AddProperty("padding", "0 10px 0 10px")
        Return rc
      End Get
    End Property

    Public ReadOnly Property BlockChapter As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_blockchapter")
        ' The chapter band uses the darker of the two heading backgrounds.
        rc.AddProperty("background-color", rgb(Me.ColourChapterBackground))
        rc.AddProperty("margin", "0")
        ' The padding is 5px above and below and 20px at the sides. Sections and paragraphs use
        ' 2px above and below instead.
        rc.AddProperty("padding", "5px 20px 5px 20px")
        rc.AddProperty("border-style", "solid")
        ' Rules on top and bottom only (widths are in top, right, bottom, left order).
        rc.AddProperty("border-width", "1px 0 1px 0")
        ' Using the foreground colour for the rule keeps it matched to the text colour whenever
        ' ColourForeground is changed.
        rc.AddProperty("border-color", rgb(Me.ColourForeground))
        Return rc
      End Get
    End Property
    Public ReadOnly Property BlockSection As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_blocksection")
        rc.AddProperty("margin", "0")
        rc.AddProperty("padding", "2px 20px 2px 20px")
        rc.AddProperty("background-color", rgb(Me.ColourSectionBackground))
        ' As a CSS shorthand, border with only a style resets width and colour to their initial
        ' values. The border-width and border-color entries below therefore take effect only where
        ' they follow it in the written rule.
        rc.AddProperty("border", "dotted")
        ' Dotted rule along the top edge only.
        rc.AddProperty("border-width", "1px 0 0 0")
        rc.AddProperty("border-color", rgb(Me.ColourForeground))
        Return rc
      End Get
    End Property
    Public ReadOnly Property BlockParagraph As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_blockparagraph")
        rc.AddProperty("margin", "0")
        ' This block has the same padding as BlockSection but no background or border, so
        ' paragraphs sit on the surrounding colour.
        rc.AddProperty("padding", "2px 20px 2px 20px")
        Return rc
      End Get
    End Property

    Public ReadOnly Property BlockSeparator As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_blockseparator")
        rc.AddProperty("margin", "0")
        rc.AddProperty("padding", "0")
        rc.AddProperty("border", "none")
        ' The height is a fixed 10px and is not passed through UiAdjust, unlike the font sizes.
        rc.AddProperty("height", "10px")
        ' Zero font-size and line-height keep text metrics from growing the box, so the height
        ' alone sets the 10px gap.
        rc.AddProperty("font-size", "0")
        rc.AddProperty("line-height", "0")
        Return rc
      End Get
    End Property

    Public ReadOnly Property BlockTight As GH_CssStyle
      Get
        ' Every box spacing is zeroed, so content inside sits flush against its neighbours.
        Dim rc As New GH_CssStyle(".gh_blocktight")
        rc.AddProperty("margin", "0")
        rc.AddProperty("padding", "0")
        rc.AddProperty("border", "none")
        Return rc
      End Get
    End Property
    Public ReadOnly Property BlockListTight As GH_CssStyle
      Get
        Dim rc As New GH_CssStyle(".gh_blocklisttight")
        ' Left margin only, to indent a list while padding and border stay zero.
        rc.AddProperty("margin", "0 0 0 35px")
        rc.AddProperty("padding", "0")
        rc.AddProperty("border", "none")
        Return rc
      End Get
    End Property
#End Region

  End Class

End Namespace
