' A font-picker control keeps its font list as the one holder of the chosen font, and the size
' scroller and bold and italic checks write their values into it. Setting SelectedFont pushes
' family, size and style into the list, then syncs the controls while m_ignoreEvents makes their
' change handlers skip writing back. The filter box rebuilds the list and the preview text box
' only repaints it. The shared helpers build a dialog that hosts a picker with OK and Cancel
' buttons; OKClicked stores the picker's font in the form's Tag, and ShowFontPickerWindow returns
' it only for an OK result, otherwise Nothing.
Namespace Grasshopper.GUI

  Public Class GH_FontPicker

    ''' <summary>
    ''' True only inside the SelectedFont setter, so the handlers do not rebuild the list's size or
    ''' style from controls that are only half updated.
    ''' </summary>
    Private m_ignoreEvents As Boolean = False

#Region " Contruction "

    Public Sub New()
      InitializeComponent()

      Me.SelectedFont = SystemFonts.CaptionFont

      Dim i As Integer = 0
      ' Rows 0 to 3 get a DPI-scaled height of 24 and row 5 gets 100; row 4 keeps its designer
      ' height.
      Do While (i <= 3)
        Me.LayoutTable.RowStyles.Item(i).Height = Global_Proc.UiAdjust(24)
        i += 1
      Loop

      Me.LayoutTable.RowStyles.Item(5).Height = Global_Proc.UiAdjust(100)
    End Sub

    Private Sub GH_FontPicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

#End Region

#Region " Get/Set font "

    Public Property SelectedFont() As Drawing.Font
      Get
        ' Each read builds a new font from the list's current family, size and style.
        Return Me.FontList.CreateFont
      End Get
      Set(value As Drawing.Font)
        ' A Nothing value falls back to the caption font, so the lines below always have a font to
        ' read.
        If value Is Nothing Then
          value = SystemFonts.CaptionFont
        End If

        Me.FontList.FontFamily = value.FontFamily
        Me.FontList.FontSize = value.SizeInPoints
        Me.FontList.FontStyle = value.Style

        ' Without this flag, checking Bold first would run LocalStyle while Italic still shows its
        ' old state, overwriting the style set just above.
        m_ignoreEvents = True

        Me.SizeScroller.Value = CDec(value.SizeInPoints)
        ' LocalStyle later rebuilds the style from these two checks alone, so other style flags
        ' are not kept once a check is toggled.
        Me.BoldCheck.Checked = (value.Style And FontStyle.Bold) = FontStyle.Bold
        Me.ItalicCheck.Checked = (value.Style And FontStyle.Italic) = FontStyle.Italic

        m_ignoreEvents = False
      End Set
    End Property

#End Region

#Region " UI handlers "

    Private Sub FontList_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FontList.FontChanged
      Me.FontScroller.Font = Me.FontList.Font
    End Sub

    Private ReadOnly Property LocalSize() As Single
      Get
        Return CType(Me.SizeScroller.Value, Single)
      End Get
    End Property

    Private ReadOnly Property LocalStyle() As FontStyle
      Get
        Dim fs As FontStyle = FontStyle.Regular
        ' For example, both checked gives Bold Or Italic, and neither checked gives Regular.
        If Me.BoldCheck.Checked Then fs = fs Or FontStyle.Bold
        If Me.ItalicCheck.Checked Then fs = fs Or FontStyle.Italic
        Return fs
      End Get
    End Property

    Private Sub FontSize_ValueChanged(sender As Object, e As Base.GH_DigitScrollerEventArgs) Handles SizeScroller.ValueChanged
      If (m_ignoreEvents = False) Then
        Me.FontList.FontSize = Me.LocalSize
      End If
    End Sub

    Private Sub BoldCheck_CheckedChanged(sender As Object, e As EventArgs) Handles BoldCheck.CheckedChanged
      If (m_ignoreEvents = False) Then
        Me.FontList.FontStyle = Me.LocalStyle
      End If
    End Sub

    Private Sub ItalicCheck_CheckedChanged(sender As Object, e As EventArgs) Handles ItalicCheck.CheckedChanged
      If (m_ignoreEvents = False) Then
        Me.FontList.FontStyle = Me.LocalStyle
      End If
    End Sub

    Private Sub DisplayText_TextChanged(sender As Object, e As EventArgs) Handles DisplayText.TextChanged
      Me.FontList.DisplayText = Me.DisplayText.Text
      Me.FontList.Invalidate()
    End Sub

    Private Sub FilterText_TextChanged(sender As Object, e As EventArgs) Handles FilterText.TextChanged
      Me.FontList.Filter = Me.FilterText.Text
      ' The filter changes which fonts are listed, so the list is rebuilt; the display text only
      ' needs a repaint.
      Me.FontList.RecreateFontList()
    End Sub

#End Region

#Region " Utility functions "

    Public Shared Function ShowFontPickerWindow(font As Drawing.Font) As Drawing.Font
      Return ShowFontPickerWindow(font, Nothing)
    End Function
    Public Shared Function ShowFontPickerWindow(font As Drawing.Font, parent As Form) As Drawing.Font
      Using wnd As Form = CreateFontPickerWindow(font)
      If parent Is Nothing Then
        GH_WindowsFormUtil.CenterFormOnCursor(wnd, True)
      Else
        GH_WindowsFormUtil.CenterFormOnWindow(wnd, parent, True)
      End If
      ' With parent Nothing, the dialog has no owner and was centred on the cursor above.
      Dim rc As DialogResult = wnd.ShowDialog(parent)
      If rc = DialogResult.OK Then
        ' Tag holds the font copied by OKClicked before the OK button closed the dialog.
        Return TryCast(wnd.Tag, Drawing.Font)
      Else
        Return Nothing
      End If
      End Using
    End Function
    Public Shared Function CreateFontPickerWindow(defaultFont As Drawing.Font) As Form
      Dim frm = New Form With {
          .Width = Global_Proc.UiAdjust(250), .Height = Global_Proc.UiAdjust(500),
          .StartPosition = FormStartPosition.Manual,
          .FormBorderStyle = FormBorderStyle.SizableToolWindow,
          .ShowInTaskbar = False
          }
      Dim picker As New Grasshopper.GUI.GH_FontPicker
      picker.Dock = DockStyle.Fill
      picker.SelectedFont = defaultFont

      Dim buttons As New Panel
      buttons.Dock = DockStyle.Bottom
      buttons.Height = Global_Proc.UiAdjust(32)
      buttons.Padding = New Padding(0, Global_Proc.UiAdjust(8), 0, 0)

      ' Tag gives the shared OKClicked handler its picker, and DialogResult closes the dialog when
      ' the button is clicked.
      Dim okButton As New Button With {
          .Text = "OK", .Width = Global_Proc.UiAdjust(80),
          .Dock = DockStyle.Right, .DialogResult = DialogResult.OK, .Tag = picker
          }
      AddHandler okButton.Click, AddressOf OKClicked
      Dim ccButton As New Button With {
          .Text = "Cancel", .Width = Global_Proc.UiAdjust(80),
           .Dock = DockStyle.Right, .DialogResult = DialogResult.Cancel
          }
      buttons.Controls.Add(okButton)
      buttons.Controls.Add(ccButton)

      frm.Controls.Add(picker)
      frm.Controls.Add(buttons)

      GH_WindowsControlUtil.FixTextRenderingDefault(frm.Controls)

      Return frm
    End Function

    Private Shared Sub OKClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim btn As Button = TryCast(sender, Button)
      ' Only the OK button carries a picker in its Tag and has this handler attached.
      If btn.Tag IsNot Nothing Then
        Dim picker As GH_FontPicker = TryCast(btn.Tag, Grasshopper.GUI.GH_FontPicker)
        If picker IsNot Nothing Then
          btn.FindForm().Tag = picker.SelectedFont
        End If
      End If
    End Sub

#End Region

  End Class

End Namespace
