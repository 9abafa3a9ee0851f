' Edits one number slider's settings in a dialog: name, expression, limits, rounding mode, decimal
' digits, grip style and value. Setup copies the slider's state into the controls, and every edit
' handler sets m_changed and usually calls FixUI. FixUI re-rounds the limits and value for the
' current rounding mode and keeps the range, value scroller and preview slider consistent with the
' limits. The OK handler writes the controls back to the owner only if something changed,
' recording an undo event first. The four rounding panels act as owner-drawn radio buttons,
' painted from m_rounding and the cursor position.
Imports System.Windows.Forms
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.GUI
Partial Public Class GH_NumberSliderPopup

  ''' <summary>
  ''' Dirty flag set by every edit handler and read by btnOK_Click to decide whether to write
  ''' anything back; Setup clears it last because filling the controls raises the same handlers.
  ''' </summary>
  Private m_changed As Boolean
  ''' <summary>
  ''' Slider being edited; stays Nothing until the end of Setup, so FixUI does nothing while Setup
  ''' is still filling the controls.
  ''' </summary>
  Private m_owner As GH_NumberSlider
  ''' <summary>
  ''' Limits and value copied from the slider when Setup runs.
  ''' </summary>
  Private cache_lower As Decimal
  Private cache_upper As Decimal
  Private cache_value As Decimal

  Private Sub GH_DoubleSliderPopup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  ''' <summary>
  ''' Cancelling the event stops WinForms from entering its context-help cursor mode; a formatted
  ''' help popup is shown at the cursor instead, owned by the document editor.
  ''' </summary>
  Private Sub GH_DoubleSliderPopup_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
    e.Cancel = True

    Dim html = New GH_HtmlFormatter() With
      {
        .Title = "Number slider popup",
        .Description = "This dialog provides access to all the number slider properties. Note that all of these properties are also available through the slider menu. <BR> <BR>" & Environment.NewLine & "<dl>" & Environment.NewLine & "  <dt><b> Name </b></dt>" & Environment.NewLine & "  <dd> The custom name of the slider object. </dd><BR>" & Environment.NewLine & "  <dt><b> Limits </b></dt>" & Environment.NewLine & "  <dd> The numeric limits (extremes) of the numeric domain. Note that the number of decimals in the limit scrollers depends on their magnitude. </dd><BR>" & Environment.NewLine & "  <dt><b> Accuracy </b></dt>" & Environment.NewLine & "  <dd> Sliders can either be floating point accurate or integer accurate. </dd><BR>" & Environment.NewLine & "  <dt><b> Value </b></dt>" & Environment.NewLine & "  <dd> The actual numeric value of the slider. This value is always contrained to the limits. </dd><BR> " & Environment.NewLine & "</dl>"
      }
    html.ContactURI = "https://forum.example/"
    html.AddRemark("This dialog can be opened through the slider menu or by double-clicking the slider object.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    Dim popup = New GH_HtmlHelpPopup
    popup.LoadHTML(html)
    popup.SetLocation(Cursor.Position)
    popup.Show(Instances.DocumentEditor)
  End Sub

  Private Sub GH_DoubleSliderPopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    ' Assigning DialogResult on a modal form closes it, so Escape behaves like Cancel and skips
    ' the write-back in the OK handler.
    If e.KeyCode = Keys.Escape Then Me.DialogResult = DialogResult.Cancel
  End Sub

  ''' <summary>
  ''' Must be called before the dialog is shown. The order matters: controls are filled first, the
  ''' owner is assigned afterwards so FixUI can run, and the dirty flag is cleared last.
  ''' </summary>
  Public Sub Setup(ByVal owner As GH_NumberSlider)

    Me.Text = "Slider: " & owner.NickName

    Me.txtName.Text = owner.NickName
    Me.txtExpression.Text = owner.Expression

    Me.cache_lower = owner.Slider.Minimum
    Me.cache_upper = owner.Slider.Maximum
    Me.cache_value = owner.Slider.Value

    ' Combo index 0, 1 and 2 map to Shape, ShapeAndText and Numeric; btnOK_Click uses the reverse
    ' mapping.
    Select Case owner.Slider.GripDisplay
      Case GH_SliderGripDisplay.Shape
        Me.cmbGripStyle.SelectedIndex = 0
      Case GH_SliderGripDisplay.ShapeAndText
        Me.cmbGripStyle.SelectedIndex = 1
      Case GH_SliderGripDisplay.Numeric
        Me.cmbGripStyle.SelectedIndex = 2
    End Select

    ' m_rounding encodes the accuracy as 0 Float, 1 Integer, 2 Even, 3 Odd; the panel painters,
    ' the mouse handlers, FixUI and the OK handler all use this encoding.
    Select Case owner.Slider.Type
      Case GH_SliderAccuracy.Float
        Me.m_rounding = 0
      Case GH_SliderAccuracy.Integer
        Me.m_rounding = 1
      Case GH_SliderAccuracy.Even
        Me.m_rounding = 2
      Case GH_SliderAccuracy.Odd
        Me.m_rounding = 3
    End Select

    InvalidateRoundingPanels()

    ' Only Float sliders show fractional digits; the Integer, Even and Odd modes display zero
    ' decimals in every scroller.
    Select Case owner.Slider.Type
      Case GH_SliderAccuracy.Float
        Me.numLower.DecimalPlaces = owner.Slider.DecimalPlaces
        Me.numUpper.DecimalPlaces = owner.Slider.DecimalPlaces
        Me.numRange.DecimalPlaces = owner.Slider.DecimalPlaces
        Me.numValue.DecimalPlaces = owner.Slider.DecimalPlaces
        Me.sldValue.DecimalPlaces = owner.Slider.DecimalPlaces
      Case Else
        Me.numLower.DecimalPlaces = 0
        Me.numUpper.DecimalPlaces = 0
        Me.numRange.DecimalPlaces = 0
        Me.numValue.DecimalPlaces = 0
        Me.sldValue.DecimalPlaces = 0
    End Select

    ' Lower is set before upper, so numLower_ValueChanged may already push upper up by one epsilon
    ' before the real maximum arrives.
    Me.numLower.Value = owner.Slider.Minimum
    Me.numUpper.Value = owner.Slider.Maximum
    Me.numValue.Value = owner.Slider.Value
    Me.sldDigits.Value = New Decimal(owner.Slider.DecimalPlaces)
    Me.sldValue.Minimum = owner.Slider.Minimum
    Me.sldValue.Maximum = owner.Slider.Maximum
    Me.sldValue.Value = owner.Slider.Value

    ' From here on FixUI is active; the call re-rounds everything once against the mode and digit
    ' count just loaded.
    Me.m_owner = owner
    Me.FixUI()
    Me.m_changed = False
  End Sub

  ''' <summary>
  ''' Keeps the controls consistent after any change: applies the decimal count, rounds lower, upper
  ''' and value through GH_SliderBase.ProcessNumber, recomputes the range, then clamps the value
  ''' scroller and preview slider to the new limits.
  ''' </summary>
  Private Sub FixUI()

    If Me.m_owner Is Nothing Then Return

    ' The non-float modes disable the digit slider and show zero decimals on the scrollers;
    ' sldValue keeps its decimal places and is switched through its Type instead.
    Select Case m_rounding
      Case 1, 2, 3
        sldDigits.Enabled = False
        Me.numLower.DecimalPlaces = 0
        Me.numUpper.DecimalPlaces = 0
        Me.numRange.DecimalPlaces = 0
        Me.numValue.DecimalPlaces = 0
      Case Else
        sldDigits.Enabled = True
        Me.numLower.DecimalPlaces = Convert.ToInt32(Me.sldDigits.Value)
        Me.numUpper.DecimalPlaces = Convert.ToInt32(Me.sldDigits.Value)
        Me.numRange.DecimalPlaces = Convert.ToInt32(Me.sldDigits.Value)
        Me.numValue.DecimalPlaces = Convert.ToInt32(Me.sldDigits.Value)
        Me.sldValue.DecimalPlaces = Convert.ToInt32(Me.sldDigits.Value)
    End Select

    ' Each branch rounds with zero digits except Float, which uses the digit slider's count. Range
    ' is then derived as upper minus lower, e.g. lower 2 and upper 9 give 7.
    Select Case Me.m_rounding
      Case 1
        Me.sldValue.Type = GH_SliderAccuracy.Integer
        Me.numLower.Value = GH_SliderBase.ProcessNumber(Me.numLower.Value, GH_SliderAccuracy.Integer, 0)
        Me.numUpper.Value = GH_SliderBase.ProcessNumber(Me.numUpper.Value, GH_SliderAccuracy.Integer, 0)
        Me.numValue.Value = GH_SliderBase.ProcessNumber(Me.numValue.Value, GH_SliderAccuracy.Integer, 0)
        Me.numRange.Value = Me.numUpper.Value - Me.numLower.Value
      Case 2
        Me.sldValue.Type = GH_SliderAccuracy.Even
        Me.numLower.Value = GH_SliderBase.ProcessNumber(Me.numLower.Value, GH_SliderAccuracy.Even, 0)
        Me.numUpper.Value = GH_SliderBase.ProcessNumber(Me.numUpper.Value, GH_SliderAccuracy.Even, 0)
        Me.numValue.Value = GH_SliderBase.ProcessNumber(Me.numValue.Value, GH_SliderAccuracy.Even, 0)
        Me.numRange.Value = Me.numUpper.Value - Me.numLower.Value
      Case 3
        Me.sldValue.Type = GH_SliderAccuracy.Odd
        Me.numLower.Value = GH_SliderBase.ProcessNumber(Me.numLower.Value, GH_SliderAccuracy.Odd, 0)
        Me.numUpper.Value = GH_SliderBase.ProcessNumber(Me.numUpper.Value, GH_SliderAccuracy.Odd, 0)
        Me.numValue.Value = GH_SliderBase.ProcessNumber(Me.numValue.Value, GH_SliderAccuracy.Odd, 0)
        Me.numRange.Value = Me.numUpper.Value - Me.numLower.Value
      Case Else
        Me.sldValue.Type = GH_SliderAccuracy.Float
        Me.numLower.Value = GH_SliderBase.ProcessNumber(Me.numLower.Value, GH_SliderAccuracy.Float, Convert.ToInt32(Me.sldDigits.Value))
        Me.numUpper.Value = GH_SliderBase.ProcessNumber(Me.numUpper.Value, GH_SliderAccuracy.Float, Convert.ToInt32(Me.sldDigits.Value))
        Me.numValue.Value = GH_SliderBase.ProcessNumber(Me.numValue.Value, GH_SliderAccuracy.Float, Convert.ToInt32(Me.sldDigits.Value))
        Me.numRange.Value = Me.numUpper.Value - Me.numLower.Value
    End Select

    ' The range can shrink to one lower-scroller epsilon and grow to the whole span the two limit
    ' scrollers allow.
    Me.numRange.MinimumValue = Me.numLower.Epsilon
    Me.numRange.MaximumValue = Math.Abs(Me.numUpper.MaximumValue - Me.numLower.MinimumValue)

    ' The value scroller and preview slider are bounded by the freshly rounded limits, so a value
    ' outside them is constrained there.
    Me.numValue.MinimumValue = Me.numLower.Value
    Me.numValue.MaximumValue = Me.numUpper.Value

    Me.sldValue.Minimum = Me.numLower.Value
    Me.sldValue.Maximum = Me.numUpper.Value

    ' The preview slider is only reassigned when it differs from the value scroller by at least
    ' one epsilon, so rounding noise does not rewrite it.
    If Math.Abs(Me.sldValue.Value - Me.numValue.Value) >= Me.numValue.Epsilon Then
      Me.sldValue.Value = Me.numValue.Value
    End If

    ' Repaints the rounding panels because the active mode may have just changed.
    InvalidateRoundingPanels()
  End Sub

  Private Sub sldDigits_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sldDigits.ValueChanged
    Me.m_changed = True
    FixUI()
  End Sub

  ''' <summary>
  ''' Raising lower never leaves upper below it: with lower moved to 10 while upper is 5, upper
  ''' becomes 10 plus one epsilon.
  ''' </summary>
  Private Sub numLower_ValueChanged(ByVal sender As System.Object, ByVal e As GH_DigitScrollerEventArgs) Handles numLower.ValueChanged
    Me.m_changed = True
    Me.numUpper.Value = Math.Max(Me.numUpper.Value, e.Value + Me.numLower.Epsilon)
    FixUI()
  End Sub

  ''' <summary>
  ''' Mirror of the lower handler: lower is pushed down to at least one epsilon under the new upper.
  ''' </summary>
  Private Sub numUpper_ValueChanged(ByVal sender As System.Object, ByVal e As GH_DigitScrollerEventArgs) Handles numUpper.ValueChanged
    Me.m_changed = True
    Me.numLower.Value = Math.Min(Me.numLower.Value, e.Value - Me.numLower.Epsilon)
    FixUI()
  End Sub

  ''' <summary>
  ''' Editing the range moves upper and keeps lower fixed: lower 2 with range 5 gives upper 7. Lower
  ''' is then recomputed as upper minus range, which keeps the pair exactly one range apart if the
  ''' upper scroller adjusted the value it was given.
  ''' </summary>
  Private Sub numRange_ValueChanged(ByVal sender As System.Object, ByVal e As GH_DigitScrollerEventArgs) Handles numRange.ValueChanged
    Me.numUpper.Value = Me.numLower.Value + Me.numRange.Value
    Me.numLower.Value = Me.numUpper.Value - Me.numRange.Value
    Me.m_changed = True
    FixUI()
  End Sub

  ''' <summary>
  ''' The value scroller and the preview slider mirror each other; neither of these two handlers
  ''' calls FixUI.
  ''' </summary>
  Private Sub numValue_ValueChanged(ByVal sender As Object, ByVal e As GH_DigitScrollerEventArgs) Handles numValue.ValueChanged
    Me.sldValue.Value = Me.numValue.Value
    Me.m_changed = True
  End Sub

  Private Sub sldValue_ValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs) Handles sldValue.ValueChanged
    Me.numValue.Value = Me.sldValue.Value
    Me.m_changed = True
  End Sub

  Private Sub txtName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
    Me.m_changed = True
    ' The dialog title follows the name as it is typed, matching the "Slider: " prefix set in
    ' Setup.
    Me.Text = "Slider: " & Me.txtName.Text
  End Sub

  Private Sub txtExpression_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtExpression.TextChanged
    Me.m_changed = True
  End Sub

  Private Sub cmbGripStyle_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGripStyle.SelectedIndexChanged
    Me.m_changed = True
  End Sub

  ''' <summary>
  ''' Invalidating on enter and leave makes the Paint handlers recompute hover from the cursor
  ''' position.
  ''' </summary>
  Private Sub pnlRounding_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlEvenRounding.MouseEnter, pnlFloatRounding.MouseEnter, pnlIntegerRounding.MouseEnter, pnlOddRounding.MouseEnter
    CType(sender, Control).Invalidate()
  End Sub

  Private Sub pnlRounding_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlEvenRounding.MouseLeave, pnlFloatRounding.MouseLeave, pnlIntegerRounding.MouseLeave, pnlOddRounding.MouseLeave
    CType(sender, Control).Invalidate()
  End Sub

#Region "rounding appearance"

  Private m_rounding As Integer = 0
  ''' <summary>
  ''' One icon per rounding mode, in the same order as the m_rounding codes.
  ''' </summary>
  Private m_iconR As Bitmap = My.Resources.Res_GUI.Slider_Float_20x20
  Private m_iconN As Bitmap = My.Resources.Res_GUI.Slider_Integer_20x20
  Private m_iconE As Bitmap = My.Resources.Res_GUI.Slider_Even_20x20
  Private m_iconO As Bitmap = My.Resources.Res_GUI.Slider_Odd_20x20

  Private Sub pnlFloatRounding_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlFloatRounding.Paint
    ' Hover is computed from the live cursor position instead of tracked state, so each repaint
    ' reflects where the mouse is now.
    Dim hover = Me.pnlFloatRounding.ClientRectangle.Contains(Me.pnlFloatRounding.PointToClient(Cursor.Position))
    PaintRoundingPanel(e.Graphics, m_iconR, m_rounding = 0, hover)
  End Sub
  Private Sub pnlIntegerRounding_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlIntegerRounding.Paint
    Dim hover = Me.pnlIntegerRounding.ClientRectangle.Contains(Me.pnlIntegerRounding.PointToClient(Cursor.Position))
    PaintRoundingPanel(e.Graphics, m_iconN, m_rounding = 1, hover)
  End Sub
  Private Sub pnlEvenRounding_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlEvenRounding.Paint
    Dim hover = Me.pnlEvenRounding.ClientRectangle.Contains(Me.pnlEvenRounding.PointToClient(Cursor.Position))
    PaintRoundingPanel(e.Graphics, m_iconE, m_rounding = 2, hover)
  End Sub
  Private Sub pnlOddRounding_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlOddRounding.Paint
    Dim hover = Me.pnlOddRounding.ClientRectangle.Contains(Me.pnlOddRounding.PointToClient(Cursor.Position))
    PaintRoundingPanel(e.Graphics, m_iconO, m_rounding = 3, hover)
  End Sub

  ''' <summary>
  ''' Shared painter for all four panels: clears to the form colour, fills a highlight when the
  ''' panel is the active mode, fills again when hovered, then draws the icon on top.
  ''' </summary>
  Private Sub PaintRoundingPanel(G As Graphics, icon As Bitmap, active As Boolean, hover As Boolean)

    G.Clear(Me.BackColor)

    ' All panels are drawn with the float panel's size. A 28x22 panel becomes 20x20 after the
    ' inset, then 19x19, so the outline drawn by DrawRectangle stays inside the client area.
    Dim rec = New Rectangle(0, 0, Me.pnlFloatRounding.Width, Me.pnlFloatRounding.Height)
    rec.Inflate(-4, -1)
    rec.Width -= 1
    rec.Height -= 1

    If (active) Then
      Dim brush = GH_GraphicsUtil.HighlightBrush
      Dim pen = GH_GraphicsUtil.HighlightPen
      G.FillRectangle(brush, rec)
      G.DrawRectangle(pen, rec)
      brush.Dispose()
      pen.Dispose()
    End If

    If (hover) Then
      Dim brush = GH_GraphicsUtil.HighlightBrush
      Dim pen = GH_GraphicsUtil.HighlightPen
      G.FillRectangle(brush, rec)
      G.DrawRectangle(pen, rec)
      brush.Dispose()
      pen.Dispose()
    End If

    GH_GraphicsUtil.RenderIcon(G, rec, icon)
  End Sub

  ''' <summary>
  ''' Called after any change to m_rounding so that all panels repaint their active state.
  ''' </summary>
  Private Sub InvalidateRoundingPanels()
    Me.pnlFloatRounding.Invalidate()
    Me.pnlIntegerRounding.Invalidate()
    Me.pnlEvenRounding.Invalidate()
    Me.pnlOddRounding.Invalidate()
  End Sub

  Private Sub pnlFloatRounding_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlFloatRounding.MouseDown
    ' Only a left click on a mode that is not already active counts as a change; FixUI then
    ' re-rounds the limits and value for the new mode.
    If Me.m_rounding <> 0 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
      Me.m_rounding = 0
      m_changed = True
      FixUI()
    End If
  End Sub
  Private Sub pnlIntegerRounding_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIntegerRounding.MouseDown
    If Me.m_rounding <> 1 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
      Me.m_rounding = 1
      m_changed = True
      FixUI()
    End If
  End Sub
  Private Sub pnlEvenRounding_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlEvenRounding.MouseDown
    If Me.m_rounding <> 2 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
      Me.m_rounding = 2
      m_changed = True
      FixUI()
    End If
  End Sub
  Private Sub pnlOddRounding_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlOddRounding.MouseDown
    If Me.m_rounding <> 3 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
      Me.m_rounding = 3
      m_changed = True
      FixUI()
    End If
  End Sub

#End Region

#Region "button handlers"
  ''' <summary>
  ''' Writes the dialog back only when a slider is attached and something was edited; otherwise the
  ''' owner is left untouched.
  ''' </summary>
  Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click

    If m_owner IsNot Nothing Then

      If m_changed Then
        ' The undo record is taken before any property is assigned so that it captures the old
        ' state; a failure here is ignored and the settings are still applied.
        Try
          Me.m_owner.RecordUndoEvent("Slider settings")
        Catch ex As Exception
        End Try

        m_owner.NickName = txtName.Text
        m_owner.Expression = txtExpression.Text

        Select Case Me.m_rounding
          Case 1
            m_owner.Slider.Type = GH_SliderAccuracy.Integer
          Case 2
            m_owner.Slider.Type = GH_SliderAccuracy.Even
          Case 3
            m_owner.Slider.Type = GH_SliderAccuracy.Odd
          Case Else
            m_owner.Slider.Type = GH_SliderAccuracy.Float
        End Select

        ' Any index other than 0 to 2, such as -1 when nothing is selected, falls back to
        ' ShapeAndText.
        Select Case Me.cmbGripStyle.SelectedIndex
          Case 0
            m_owner.Slider.GripDisplay = GH_SliderGripDisplay.Shape
          Case 1
            m_owner.Slider.GripDisplay = GH_SliderGripDisplay.ShapeAndText
          Case 2
            m_owner.Slider.GripDisplay = GH_SliderGripDisplay.Numeric
          Case Else
            m_owner.Slider.GripDisplay = GH_SliderGripDisplay.ShapeAndText
        End Select

        ' Minimum and maximum are assigned before the value, and FixDomain and FixValue run
        ' afterwards, so the slider tidies its own limits and value after the raw assignments.
        m_owner.Slider.Minimum = numLower.Value
        m_owner.Slider.Maximum = numUpper.Value
        m_owner.Slider.Value = sldValue.Value
        m_owner.Slider.DecimalPlaces = Convert.ToInt32(sldDigits.Value)

        m_owner.Slider.FixDomain()
        m_owner.Slider.FixValue()
      End If

    End If

  End Sub

#End Region

End Class
End Namespace
