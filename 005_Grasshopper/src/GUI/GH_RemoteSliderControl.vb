' Mirrors one number slider document object as a row holding a label and a slider, keeping both in
' step. RegisterTarget subscribes to the object's change event and runs the handler once, so the
' label, range, value and number format match at once. UnregisterTarget detaches it. Moving the
' slider writes the value back, expires the object and asks its document for a new solution.
' Equality checks on both paths stop an echoed update from starting another solve.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_RemoteSliderControl

  Private Sub GH_RemoteSliderControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

#Region "Target control"
  Private m_target As Special.GH_NumberSlider

  Public Function IsTarget(ByVal iObject As IGH_DocumentObject) As Boolean
    Return (iObject Is m_target)
  End Function
  Public Sub RegisterTarget(ByVal iSlider As Special.GH_NumberSlider)

    ' Detaches any previous target first, so the control never listens to two objects.
    UnregisterTarget()

    m_target = iSlider
    AddHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
    ' A synthetic Unset event fills in the UI immediately instead of waiting for the first real
    ' change.
    Dim e As New GH_ObjectChangedEventArgs(iSlider, GH_ObjectEventType.Unset)
    Target_ObjectChanged(iSlider, e)
  End Sub
  Public Sub UnregisterTarget()
    If (m_target IsNot Nothing) Then
      RemoveHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
      m_target = Nothing
    End If
  End Sub
  Private Sub Target_ObjectChanged(ByVal sender As IGH_DocumentObject, ByVal e As GH_ObjectChangedEventArgs)
    If (sender IsNot m_target) Then
      ' Only asserts; the handler still goes on to read from m_target.
      Tracing.Assert(New Guid("{0575B879-FFF6-4fe3-B37B-3709A6BE60A2}"), "RemoteSliderControl was given an invalid event")
    End If

    If (Me.lblTag.Text <> m_target.NickName) Then
      Me.lblTag.Text = m_target.NickName
      Me.AdjustLabelWidth()
    End If

    Me.sldSlider.Value = CDbl(m_target.Slider.Value)
    Me.sldSlider.Min = CDbl(m_target.Slider.Minimum)
    Me.sldSlider.Max = CDbl(m_target.Slider.Maximum)

    Select Case m_target.Slider.Type
      Case Base.GH_SliderAccuracy.Float
        ' With DecimalPlaces 2 this gives "##0.00"; every other accuracy type shows whole numbers
        ' only.
        Me.sldSlider.NumericFormat = "##0." & New String("0"c, m_target.Slider.DecimalPlaces)

      Case Else
        Me.sldSlider.NumericFormat = "0"
    End Select

    Me.sldSlider.Refresh()
  End Sub
#End Region

  Private Sub AdjustLabelWidth()
    Dim layout As SizeF = GH_FontServer.MeasureString(lblTag.Text, lblTag.Font)
    ' Adds 5 px of padding and rounds, e.g. 42.3 becomes 47; the width is assigned only when it
    ' actually differs.
    Dim lay_length As Int32 = Convert.ToInt32(layout.Width + 5)
    If lblTag.Width <> lay_length Then lblTag.Width = lay_length
  End Sub
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    Dim brush As New SolidBrush(Me.BackColor)
    e.Graphics.FillRectangle(brush, e.ClipRectangle)

    ' A gray line above a white one along the bottom edge forms the separator between stacked
    ' rows.
    e.Graphics.DrawLine(Pens.Gray, 0, Height - 2, Width, Height - 2)
    e.Graphics.DrawLine(Pens.White, 0, Height - 1, Width, Height - 1)
    brush.Dispose()
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub

  Private Sub sldSlider_ValueChanged(ByVal sender As GH_Slider_Obsolete, ByVal nValue As Double, ByVal bIntermediate As Boolean) Handles sldSlider.ValueChanged

    ' Without a target the row becomes a disabled "loose end..." label with the slider hidden.
    If (m_target Is Nothing) Then
      sldSlider.Visible = False
      lblTag.Enabled = False
      lblTag.Text = "loose end..."
      AdjustLabelWidth()
      Return
    End If

    ' The value is written only when it differs, so setting sldSlider from the object in
    ' Target_ObjectChanged does not start another solve.
    If CDbl(m_target.Slider.Value) <> sldSlider.Value Then
      m_target.Slider.Value = CDec(sldSlider.Value)
      m_target.ExpireSolution(False)
      Dim doc As GH_Document = m_target.OnPingDocument
      If (doc IsNot Nothing) Then doc.NewSolution(False)
    End If
  End Sub
End Class
End Namespace
