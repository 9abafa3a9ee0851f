' Shows one boolean switch object as a check box and sends toggles made here back to that object.
' RegisterTarget drops any earlier target; given Nothing it shows a disabled, unchecked "loose
' end..." box, otherwise it copies the value and nickname and subscribes to the target's change
' event. Toggling the box writes the state to the target, expires it and asks the active
' definition for a new solution.
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.GUI
Public Class EH_RemoteSwitchControl
  Private m_target As EH_BooleanSwitch

  Private Sub EH_RemoteSwitchControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

#Region "Literals I/O"
  Public Function IsTarget(ByVal iObject As Kernel.IEH_DefinitionObject) As Boolean
    Return (iObject Is m_target)
  End Function
  Public Sub RegisterTarget(ByVal iSwitch As EH_BooleanSwitch)
    UnregisterTarget()

    m_target = iSwitch
    ' Unlike the slider control, a Nothing target is accepted here and only changes the check box
    ' display.
    If (iSwitch Is Nothing) Then
      chkCheckBox.Checked = False
      chkCheckBox.Enabled = False
      chkCheckBox.Text = "loose end..."
    Else
      chkCheckBox.Checked = iSwitch.SwitchValue
      chkCheckBox.Enabled = True
      chkCheckBox.Text = iSwitch.NickName

      AddHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
    End If

  End Sub
  Public Sub UnregisterTarget()
    If (m_target Is Nothing) Then Return

    RemoveHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
    m_target = Nothing
  End Sub

  Private Sub Target_ObjectChanged(ByVal sender As Kernel.IEH_DefinitionObject, ByVal e As Kernel.EH_ObjectChangedEventArgs)
    If (Not sender Is m_target) Then ASSERT(New Guid("{3ADAE188-D34A-45a1-BB36-2D024EAAE139}"), "RemoteBooleanSwitchControl was given an invalid event")

    'Check the checkbox.
    If (Not chkCheckBox.Checked = m_target.SwitchValue) Then chkCheckBox.Checked = m_target.SwitchValue

    'Check the label.
    If (chkCheckBox.Text <> m_target.NickName) Then chkCheckBox.Text = m_target.NickName
  End Sub
#End Region

#Region "Drawing"
  ''' <summary>
  ''' Same etched bottom edge as the slider control: back colour fill, gray line on the
  ''' second-to-last row, white line on the last row.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    Dim sBack As SolidBrush = New SolidBrush(Me.BackColor)
    e.Graphics.FillRectangle(sBack, e.ClipRectangle)

    e.Graphics.DrawLine(Pens.Gray, 0, Me.Height - 2, Me.Width, Me.Height - 2)
    e.Graphics.DrawLine(Pens.White, 0, Me.Height - 1, Me.Width, Me.Height - 1)
    sBack.Dispose()
  End Sub
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub
#End Region

  Private Sub chkCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCheckBox.CheckedChanged
    ' Unchecking a checked box here raises this handler again; it lands in this same branch, finds
    ' the box already unchecked, and stops.
    If (m_target Is Nothing) Then
      chkCheckBox.Enabled = False
      chkCheckBox.Checked = False
    Else
      If (m_target.SwitchValue = chkCheckBox.Checked) Then Return
      m_target.SwitchValue = chkCheckBox.Checked
      ' The target is expired before a new solution is asked for, so that solution recomputes it
      ' with the new state.
      m_target.ExpireSolution(False)

      'Trigger solution automatically.
      Dim iDoc As Kernel.EH_Definition = Plugin.EH_InstanceServer.ActiveDefinition
      If (iDoc Is Nothing) Then Return
      iDoc.NewSolution(False)
    End If

  End Sub
End Class
End Namespace
