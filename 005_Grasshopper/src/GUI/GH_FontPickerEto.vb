' Edits a font through a size scroller, bold and italic checkboxes, a display text box and a
' filter box placed above a font list and a preview scroller. The font list holds the actual
' state: SelectedFont reads it back with CreateFont, each control's change handler writes into it,
' and its FontChanged event updates the preview. Setting SelectedFont pushes values into the list
' directly and mirrors them into the controls with m_ignoreEvents raised, so their handlers don't
' write back.
Imports System.Windows.Forms
Imports System.Drawing
Imports Eto.Forms


Namespace Grasshopper.GUI
  Public Class GH_FontPickerEto
    Inherits Eto.Forms.Panel

#Region "Winform layout (refactor to real Eto events and bindings)"

#Region "Windows Form Designer generated code "
    Friend WithEvents SizeScroller As GUI.GH_DigitScroller
    Friend WithEvents FontList As GH_FontList
    Friend WithEvents SizeLabel As Eto.Forms.Label
    Friend WithEvents DisplayLabel As Eto.Forms.Label
    Friend WithEvents FilterLabel As Eto.Forms.Label
    Friend WithEvents FilterText As Eto.Forms.TextBox
    Friend WithEvents DisplayText As Eto.Forms.TextBox
    Friend WithEvents StyleLabel As Eto.Forms.Label
    Friend WithEvents BoldCheck As Eto.Forms.CheckBox
    Friend WithEvents ItalicCheck As Eto.Forms.CheckBox
    Friend WithEvents FontScroller As GUI.GH_FontScroller
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

    ' Note: the following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        Private Sub InitializeComponent()

            Me.StyleLabel = New Eto.Forms.Label
            Me.FilterText = New Eto.Forms.TextBox
            Me.FilterLabel = New Eto.Forms.Label
            Me.DisplayLabel = New Eto.Forms.Label
            Me.SizeScroller = New GUI.GH_DigitScroller
            Me.FontList = New GH_FontList
            Me.SizeLabel = New Eto.Forms.Label
            Me.DisplayText = New Eto.Forms.TextBox
            Me.ItalicCheck = New Eto.Forms.CheckBox
            Me.BoldCheck = New Eto.Forms.CheckBox
            Me.FontScroller = New GUI.GH_FontScroller
            Me.ToolTip = New System.Windows.Forms.ToolTip
            '
            'StyleLabel
            '
            Me.StyleLabel.Text = "Style:"
            Me.StyleLabel.TextAlignment = TextAlignment.Right
            Me.StyleLabel.VerticalAlignment = VerticalAlignment.Center
            '
            'FilterText
            '
            Me.FilterText.ToolTip = "Use a search string (wildcards allowed) to filter all available fonts"
            '
            'FilterLabel
            '
            Me.FilterLabel.Text = "Filter:"
            Me.FilterLabel.TextAlignment = TextAlignment.Right
            Me.FilterLabel.VerticalAlignment = VerticalAlignment.Center
            '
            'DisplayLabel
            '
            Me.DisplayLabel.Text = "Display:"
            Me.DisplayLabel.TextAlignment = TextAlignment.Right
            Me.DisplayLabel.VerticalAlignment = VerticalAlignment.Center
            '
            'SizeScroller
            '
            Me.SizeScroller.AllowRadixDrag = False
            Me.SizeScroller.AllowTextInput = True
            Me.SizeScroller.DecimalPlaces = 1
            Me.SizeScroller.Digits = 5
            Me.SizeScroller.Dock = System.Windows.Forms.DockStyle.Fill
            Me.SizeScroller.Location = New System.Drawing.Point(76, 1)
            Me.SizeScroller.Margin = New System.Windows.Forms.Padding(1)
            Me.SizeScroller.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
            Me.SizeScroller.MinimumValue = New Decimal(New Integer() {1, 0, 0, 0})
            Me.SizeScroller.Name = "SizeScroller"
            Me.SizeScroller.Prefix = ""
            Me.SizeScroller.Radix = 4
            Me.SizeScroller.ShowTextInputOnDoubleClick = True
            Me.SizeScroller.ShowTextInputOnKeyDown = True
            Me.SizeScroller.Size = New System.Drawing.Size(171, 20)
            Me.SizeScroller.Suffix = "pt"
            Me.SizeScroller.TabIndex = 1
            Me.ToolTip.SetToolTip(Me.SizeScroller, "Specify the size of the font in points")
            Me.SizeScroller.Value = New Decimal(New Integer() {100, 0, 0, 65536})
            '
            'FontList
            '
            Me.FontList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.FontList.DisplayText = ""
            Me.FontList.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FontList.Filter = ""
            Me.FontList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.2!)
            Me.FontList.FontSize = 8.2!
            Me.FontList.FontStyle = System.Drawing.FontStyle.Regular
            Me.FontList.Location = New System.Drawing.Point(1, 89)
            Me.FontList.Margin = New System.Windows.Forms.Padding(1)
            Me.FontList.Name = "FontList"
            Me.FontList.Size = New System.Drawing.Size(246, 193)
            Me.FontList.TabIndex = 5
            '
            'SizeLabel
            '
            Me.SizeLabel.Text = "Size:"
            Me.SizeLabel.TextAlignment = TextAlignment.Right
            Me.SizeLabel.VerticalAlignment = VerticalAlignment.Center
            '
            'DisplayText
            '
            Me.DisplayText.ToolTip = "Set the display text in stead of the font name"
            '
            'ItalicCheck
            '
            Me.ItalicCheck.Text = "Italic"
            Me.ItalicCheck.ID = "italic"
            '
            'BoldCheck
            '
            Me.BoldCheck.Text = "Bold"
            Me.BoldCheck.ID = "bold"
            '
            'FontScroller
            '
            Me.FontScroller.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.FontScroller.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FontScroller.Location = New System.Drawing.Point(1, 284)
            Me.FontScroller.Margin = New System.Windows.Forms.Padding(1)
            Me.FontScroller.Name = "FontScroller"
            Me.FontScroller.PostPaintDelegate = Nothing
            Me.FontScroller.Size = New System.Drawing.Size(246, 98)
            Me.FontScroller.TabIndex = 13
            '
            'Tooltip
            '
            Me.ToolTip.AutoPopDelay = 32000
            Me.ToolTip.InitialDelay = 500
            Me.ToolTip.ReshowDelay = 100
            '
            'GH_FontPickerEto
            '
            Me.Size = New Eto.Drawing.Size(248, 383)

            SizeScroller.ToEto().ID = "sizeScroller"
            FontList.ToEto().ID = "fontList"
            FontScroller.ToEto().ID = "fontScroller"

            Content = New StackLayout(
                    New TableLayout(
                          New TableRow(New TableCell(SizeLabel), SizeScroller.ToEto()),
                          New TableRow(New TableCell(StyleLabel), New TableCell(TableLayout.HorizontalScaled(BoldCheck, ItalicCheck))),
                          New TableRow(New TableCell(DisplayLabel), New TableCell(DisplayText)),
                          New TableRow(New TableCell(FilterLabel), New TableCell(FilterText))
                        ) With
                    {
                        .Spacing = New Eto.Drawing.Size(2, 2)
                      },
                    New StackLayoutItem(FontList.ToEto(), True),
                    FontScroller.ToEto()) With {
              .HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch,
              .Padding = New Eto.Drawing.Padding(2),
              .Spacing = 2
            }
        End Sub
#End Region

#End Region

    Private m_ignoreEvents As Boolean = False

    Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()
      ' Add any initialization after the InitializeComponent() call.
      Me.SelectedFont = SystemFonts.CaptionFont
    End Sub

    Public Property SelectedFont As Font
      Get
        Return FontList.CreateFont()
      End Get
      Set(value As Font)
        ' Nothing falls back to the system caption font, the same font the constructor uses.
        If value Is Nothing Then value = SystemFonts.CaptionFont
        FontList.FontFamily = value.FontFamily : FontList.FontSize = value.SizeInPoints : FontList.FontStyle = value.Style
        m_ignoreEvents = True
        SizeScroller.Value = Convert.ToDecimal(value.SizeInPoints)
        ' Masks the style bits, so a Bold Italic font checks both boxes.
        BoldCheck.Checked = ((value.Style And FontStyle.Bold) = FontStyle.Bold)
        ItalicCheck.Checked = ((value.Style And FontStyle.Italic) = FontStyle.Italic)
        m_ignoreEvents = False
      End Set
    End Property

    Private Sub FontList_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FontList.FontChanged
      FontScroller.Font = FontList.Font
    End Sub
    Private ReadOnly Property LocalSize As Single
      Get
        ' The scroller is limited to 1 through 1000 with one decimal place; its decimal value is
        ' converted to single for the list.
        Return Convert.ToSingle(SizeScroller.Value)
      End Get
    End Property

    ''' <summary>
    ''' Rebuilds the style from the two checkboxes alone, so other style flags from a font set
    ''' through SelectedFont are dropped once either box changes. With both boxes checked the result
    ''' is Bold Or Italic.
    ''' </summary>
    Private ReadOnly Property LocalStyle As FontStyle
      Get
        Dim style As FontStyle = FontStyle.Regular
        If BoldCheck.Checked Then style = (style Or FontStyle.Bold)
        If ItalicCheck.Checked Then style = (style Or FontStyle.Italic)
        Return style
      End Get
    End Property

    Private Sub FontSize_ValueChanged(ByVal sender As Object, ByVal e As GUI.Base.GH_DigitScrollerEventArgs) Handles SizeScroller.ValueChanged
      If m_ignoreEvents Then Return
      FontList.FontSize = LocalSize
    End Sub

    Private Sub BoldCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoldCheck.CheckedChanged
      If m_ignoreEvents Then Return
      FontList.FontStyle = LocalStyle
    End Sub

    Private Sub ItalicCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ItalicCheck.CheckedChanged
      If m_ignoreEvents Then Return
      FontList.FontStyle = LocalStyle
    End Sub

    Private Sub DisplayText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayText.TextChanged
      FontList.DisplayText = DisplayText.Text
      FontList.Invalidate()

    End Sub

    Private Sub FilterText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterText.TextChanged
      FontList.Filter = FilterText.Text
      ' Sets the filter first, then rebuilds the list so the rebuild uses it.
      FontList.RecreateFontList()
    End Sub
  End Class

End Namespace
