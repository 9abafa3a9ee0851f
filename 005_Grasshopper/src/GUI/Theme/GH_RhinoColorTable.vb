' Maps every menu, button, grip, separator and toolbar color slot of the WinForms professional
' color table onto a Rhino theme setting. Each property reads the theme anew on every access, with
' nothing cached, so a theme change shows up the next time a strip is painted. Most slots copy a
' setting directly. The rest derive from one: Middle gradients blend their Begin and End, grips
' and separators offset a base color up and down, check and overflow fills lower its alpha, and
' the image margin scales the drop-down background by an amount that depends on whether the theme
' reads as dark.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Theme
  Friend Class GH_RhinoColorTable
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' With UseSystemColors off, any slot not overridden here comes from the base table's own
    ''' palette rather than plain system colors.
    ''' </summary>
    Public Sub New()
      Me.UseSystemColors = False
    End Sub

    ''' <summary>
    ''' Dark mode is inferred by comparing brightness: text brighter than its background counts as
    ''' dark. For example, white text (brightness 1.0) on dark grey (about 0.2) gives True; equal
    ''' brightness gives False.
    ''' </summary>
    Private Shared ReadOnly Property IsDarkMode As Boolean
      Get
        Dim background = Rhino.UI.ThemeSettings.Frame.Tab.Default.Background.ToSD()
        Dim foreground = Rhino.UI.ThemeSettings.Frame.Tab.Default.Text.ToSD()

        Return foreground.GetBrightness() > background.GetBrightness()
      End Get
    End Property
    ''' <summary>
    ''' Fixed 0.5 factor, used for every Middle slot; since each Begin and End pair here reads the
    ''' same setting, the blend is taken between a color and itself.
    ''' </summary>
    Private Shared Function BlendColor(a As Color, b As Color) As Color
      Return GH_GraphicsUtil.BlendColour(a, b, 0.5)
    End Function
    ''' <summary>
    ''' The integer offset is passed straight through; this table uses -10 and +10 for grips and
    ''' separators and +20 for the toolbar.
    ''' </summary>
    Private Shared Function OffsetColor(a As Color, offset As Integer) As Color
      Return GH_GraphicsUtil.OffsetColour(a, offset)
    End Function
    ''' <summary>
    ''' Used only for the image margin, with factor 1.2 in dark mode or 0.95 otherwise.
    ''' </summary>
    Private Shared Function ScaleColor(a As Color, scale As Double) As Color
      Return GH_GraphicsUtil.ScaleColour(a, scale)
    End Function

    ''' <summary>
    ''' The menu strip takes its border and both gradient ends from the checked frame tab, so the
    ''' strip is drawn as one flat color.
    ''' </summary>
    Public Overrides ReadOnly Property MenuBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Tab.Checked.Border.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Tab.Checked.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Tab.Checked.Background.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' Selected and pressed menu items all use the frame's hover highlight, so hovering and
    ''' pressing an item look the same.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Edge.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.HighlightHover.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.HighlightHover.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.HighlightHover.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.HighlightHover.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.HighlightHover.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
      Get
        Return BlendColor(MenuItemPressedGradientBegin, MenuItemPressedGradientEnd)
      End Get
    End Property

    ''' <summary>
    ''' Checked buttons use the theme's Checked state, selected (hovered) ones EnabledHover and
    ''' pressed ones EnabledPressed; each Begin and End pair reads the same setting, giving flat
    ''' fills.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.Checked.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.Checked.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle As Color
      Get
        Return BlendColor(ButtonCheckedGradientBegin, ButtonCheckedGradientEnd)
      End Get
    End Property

    ''' <summary>
    ''' ButtonCheckedHighlight and ButtonSelectedHighlight both draw from CheckedHover, so a checked
    ''' button under the mouse looks the same from either slot.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedHighlight As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedHover.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedHighlightBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedHover.Border.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledPressed.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledPressed.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientMiddle As Color
      Get
        Return BlendColor(ButtonPressedGradientBegin, ButtonPressedGradientEnd)
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledPressed.Border.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' The pressed highlight pair uses the CheckedPressed state, keeping pressed checked buttons
    ''' apart from ordinary pressed ones.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonPressedHighlight As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedPressed.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedHighlightBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedPressed.Border.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledHover.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledHover.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle As Color
      Get
        Return BlendColor(ButtonSelectedGradientBegin, ButtonSelectedGradientEnd)
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.EnabledHover.Border.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedHighlight As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedHover.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedHighlightBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Button.CheckedHover.Border.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' Color.FromArgb keeps the highlight's RGB but sets alpha to 100 of 255 (about 39% opaque);
    ''' the pressed check background below uses the highlight at its own alpha.
    ''' </summary>
    Public Overrides ReadOnly Property CheckBackground As Color
      Get
        Return Color.FromArgb(100, Rhino.UI.ThemeSettings.Frame.Highlight.ToSD())
      End Get
    End Property
    Public Overrides ReadOnly Property CheckPressedBackground As Color
      Get
        Return Rhino.UI.ThemeSettings.Frame.Highlight.ToSD()
      End Get
    End Property
    Public Overrides ReadOnly Property CheckSelectedBackground As Color
      Get
        Return Color.FromArgb(100, Rhino.UI.ThemeSettings.Frame.Highlight.ToSD())
      End Get
    End Property

    ''' <summary>
    ''' GripDark and GripLight offset the same gripper color by -10 and +10, giving two shades 20
    ''' steps apart around the theme color.
    ''' </summary>
    Public Overrides ReadOnly Property GripDark As Color
      Get
        Return OffsetColor(Rhino.UI.ThemeSettings.Frame.GripperDot.ToSD(), -10)
      End Get
    End Property
    Public Overrides ReadOnly Property GripLight As Color
      Get
        Return OffsetColor(Rhino.UI.ThemeSettings.Frame.GripperDot.ToSD(), 10)
      End Get
    End Property

    ''' <summary>
    ''' Starts from ToolStripDropDownBackground, so the margin follows the drop-down color: in dark
    ''' mode it is scaled by 1.2, otherwise by 0.95, setting the margin apart from the drop-down
    ''' body. IsDarkMode reads the frame tab, while the base color comes from the content tab.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
      Get
        Return ScaleColor(ToolStripDropDownBackground, If(IsDarkMode, 1.2, 0.95))
      End Get
    End Property

    ''' <summary>
    ''' Returns Begin, so any change to the Begin calculation carries over to End and Middle.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
      Get
        Return ImageMarginGradientBegin
      End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
      Get
        Return BlendColor(ImageMarginGradientBegin, ImageMarginGradientEnd)
      End Get
    End Property

    ''' <summary>
    ''' The revealed image margin uses the plain content background for every gradient point.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginRevealedGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginRevealedGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginRevealedGradientMiddle As Color
      Get
        Return BlendColor(ImageMarginRevealedGradientBegin, ImageMarginRevealedGradientEnd)
      End Get
    End Property

    ''' <summary>
    ''' Overflow button fill is the default frame tab border at alpha 100, the same alpha as the
    ''' check backgrounds.
    ''' </summary>
    Public Overrides ReadOnly Property OverflowButtonGradientBegin As Color
      Get
        Return Color.FromArgb(100, Rhino.UI.ThemeSettings.Frame.Tab.Default.Border.ToSD())
      End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientEnd As Color
      Get
        Return Color.FromArgb(100, Rhino.UI.ThemeSettings.Frame.Tab.Default.Border.ToSD())
      End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientMiddle As Color
      Get
        Return BlendColor(OverflowButtonGradientBegin, OverflowButtonGradientEnd)
      End Get
    End Property

    ''' <summary>
    ''' Rafting container, status strip, content panel and panel backgrounds all use the plain
    ''' content background, so these surfaces blend into the surrounding content.
    ''' </summary>
    Public Overrides ReadOnly Property RaftingContainerGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property RaftingContainerGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' Separators draw two lines from the content divider color offset by -10 and +10.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
      Get
        Return OffsetColor(Rhino.UI.ThemeSettings.Content.Divider.ToSD(), -10)
      End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
      Get
        Return OffsetColor(Rhino.UI.ThemeSettings.Content.Divider.ToSD(), 10)
      End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' The toolbar border comes from the checked content tab, while the drop-down background below
    ''' uses the default content tab.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripBorder As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Tab.Checked.Border.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientBegin As Color
      Get
        ' The toolbar is offset +20 from the content background in both light and dark mode;
        ' unlike the image margin it does not check IsDarkMode.
        Return OffsetColor(Rhino.UI.ThemeSettings.Content.Background.ToSD(), 20)
      End Get
    End Property

    ''' <summary>
    ''' Recomputes the same offset as ToolStripGradientBegin rather than reading it, so the two must
    ''' be changed together to keep the toolbar flat.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripGradientEnd As Color
      Get
        Return OffsetColor(Rhino.UI.ThemeSettings.Content.Background.ToSD(), 20)
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
      Get
        Return BlendColor(ToolStripGradientBegin, ToolStripGradientEnd)
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripContentPanelGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripContentPanelGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    ''' <summary>
    ''' This color is also the base of the image margin, so changing it shifts all the image margin
    ''' slots too.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Tab.Default.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripPanelGradientBegin As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property

    Public Overrides ReadOnly Property ToolStripPanelGradientEnd As Color
      Get
        Return Rhino.UI.ThemeSettings.Content.Background.ToSD()
      End Get
    End Property
  End Class

End Namespace
