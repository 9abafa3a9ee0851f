' Shows one number slider object as a label plus an inner slider, and sends edits made here back
' to that object. RegisterTarget drops any earlier target, subscribes to the new target's change
' event and runs the change handler once, so the name, range, value and format match the target at
' once. Moving the inner slider writes the value to the target, expires it and asks the active
' definition for a new solution.
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.GUI
Public Class EH_RemoteSliderControl

  Private m_target As EH_NumberSlider

  Private Sub EH_RemoteSliderControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub
  
#Region "Literal Target I/O"
  Public Function IsTarget(ByVal iObject As Kernel.IEH_DefinitionObject) As Boolean
    Return (iObject Is m_target)
  End Function
  ''' <summary>
  ''' UnregisterTarget runs first, so only one target's change events reach this control at a time.
  ''' </summary>
  Public Sub RegisterTarget(ByVal iSlider As EH_NumberSlider)
    UnregisterTarget()

    m_target = iSlider
    AddHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged

    Dim e As New Kernel.EH_ObjectChangedEventArgs(iSlider)
    ' Calling the handler directly fills in the label, range and format now rather than waiting
    ' for the target's next change.
    Target_ObjectChanged(iSlider, e)
  End Sub
  Public Sub UnregisterTarget()
    If (m_target Is Nothing) Then Return

    RemoveHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
    m_target = Nothing
  End Sub

  Private Sub Target_ObjectChanged(ByVal sender As Kernel.IEH_DefinitionObject, ByVal e As Kernel.EH_ObjectChangedEventArgs)
    If (Not sender Is m_target) Then ASSERT(New Guid("{0575B879-FFF6-4fe3-B37B-3709A6BE60A2}"), "RemoteSliderControl was given an invalid event")

    'Check the label.
    If (lblTag.Text <> m_target.NickName) Then
      lblTag.Text = m_target.NickName
      AdjustLabelWidth()
    End If

    'Synch the slider value.
    sldSlider.Value = m_target.SliderValue
    sldSlider.Min = m_target.MinValue(False)
    sldSlider.Max = m_target.MaxValue(False)
    Select Case m_target.SliderType
      Case EH_NumberSlider.EH_NumberSliderType.FloatingPoint
        ' Floating point sliders show a fixed count of decimals: with Digits set to 3 the format
        ' is "##0.000", so 2.5 shows as "2.500"; all other types show whole numbers.
        sldSlider.NumericFormat = "##0." + New String("0"c, m_target.Digits)
      Case Else
        sldSlider.NumericFormat = "0"
    End Select
    sldSlider.Refresh()
  End Sub

  Private Sub AdjustLabelWidth()
    Dim szLabel As SizeF = Kernel.EH_FontServer.MeasureString(lblTag.Text, lblTag.Font)
    ' The label gets 5 pixels of room beyond the measured text, for example 42.3 + 5 = 47.3, which
    ' is stored as 47.
    Dim nWidthI As Integer = Convert.ToInt32(szLabel.Width + 5)
    ' An unchanged width is left alone to avoid a needless relayout.
    If (lblTag.Width = nWidthI) Then Return
    lblTag.Width = nWidthI
  End Sub
#End Region

#Region "Drawing"
  ''' <summary>
  ''' The clip area is filled with the back colour, then a gray line on the second-to-last row and a
  ''' white line on the last row form an etched bottom edge.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    Dim sBack As SolidBrush = New SolidBrush(Me.BackColor)
    e.Graphics.FillRectangle(sBack, e.ClipRectangle)

    e.Graphics.DrawLine(Pens.Gray, 0, Me.Height - 2, Me.Width, Me.Height - 2)
    e.Graphics.DrawLine(Pens.White, 0, Me.Height - 1, Me.Width, Me.Height - 1)
    sBack.Dispose()
  End Sub
  ''' <summary>
  ''' Left empty so the base class draws nothing over that background; the child controls paint
  ''' themselves.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub
#End Region

  Private Sub sldSlider_ValueChanged(ByVal sender As EH_Slider, ByVal nValue As Double, ByVal bIntermediate As Boolean) Handles sldSlider.ValueChanged
    ' Without a target the slider is hidden and the disabled label reads "loose end...".
    If (m_target Is Nothing) Then
      sldSlider.Visible = False
      lblTag.Enabled = False
      lblTag.Text = "loose end..."
      AdjustLabelWidth()
    Else
      ' A value equal to the target's is not written back, so values copied in from the target by
      ' Target_ObjectChanged cause no new solution.
      If (m_target.SliderValue = sldSlider.Value) Then Return
      m_target.SliderValue = sldSlider.Value
      m_target.ExpireSolution(False)

      'Trigger solution automatically.
      Dim iDoc As Kernel.EH_Definition = Plugin.EH_InstanceServer.ActiveDefinition
      ' With no active definition the target stays expired until a later solution runs.
      If (iDoc Is Nothing) Then Return
      iDoc.NewSolution(False)
    End If
  End Sub
End Class
End Namespace
