' Mirrors one boolean switch document object as a single check box labelled with the object's
' nickname. RegisterTarget copies the state and text directly and subscribes to the object's
' change event. Given Nothing, it shows a disabled "loose end..." box instead. Toggling the box
' writes the value back, expires the object and requests a new document solution, while changes on
' the object flow back through Target_ObjectChanged.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_RemoteSwitchControl

  Private Sub GH_RemoteSwitchControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

#Region "Target contol"
  Private m_target As Special.GH_BooleanSwitch_Obsolete

  Public Function IsTarget(ByVal iObject As IGH_DocumentObject) As Boolean
    Return (iObject Is m_target)
  End Function

  Public Sub RegisterTarget(ByVal iSwitch As Special.GH_BooleanSwitch_Obsolete)
    ' Drops the previous subscription before the field is replaced.
    UnregisterTarget()
    m_target = iSwitch

    If (iSwitch Is Nothing) Then
      chkCheckBox.Checked = False
      chkCheckBox.Enabled = False
      chkCheckBox.Text = "loose end..."
    Else
      chkCheckBox.Checked = iSwitch.SwitchValue
      chkCheckBox.Enabled = True
      chkCheckBox.Text = iSwitch.NickName
      ' The handler is attached only for a real switch, which matches UnregisterTarget removing it
      ' only when m_target is set.
      AddHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
    End If
  End Sub
  Public Sub UnregisterTarget()
    If (m_target IsNot Nothing) Then
      RemoveHandler m_target.ObjectChanged, AddressOf Target_ObjectChanged
      m_target = Nothing
    End If
  End Sub

  Private Sub Target_ObjectChanged(ByVal sender As IGH_DocumentObject, ByVal e As GH_ObjectChangedEventArgs)
    If (sender IsNot m_target) Then
      Tracing.Assert(New Guid("{3ADAE188-D34A-45a1-BB36-2D024EAAE139}"), "RemoteBooleanSwitchControl was given an invalid event")
    End If

    ' Checked is changed only on a real difference; the CheckedChanged that follows then sees
    ' matching values and does not start a solve.
    If Me.chkCheckBox.Checked <> m_target.SwitchValue Then
      Me.chkCheckBox.Checked = m_target.SwitchValue
    End If
    If Me.chkCheckBox.Text <> m_target.NickName Then
      Me.chkCheckBox.Text = m_target.NickName
    End If
  End Sub
#End Region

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

  Private Sub chkCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCheckBox.CheckedChanged
    If (m_target Is Nothing) Then
      ' With no target the box is forced back to unchecked and disabled; if this re-raises
      ' CheckedChanged, the call lands in this same branch and returns.
      chkCheckBox.Enabled = False
      chkCheckBox.Checked = False
      Return
    End If

    ' Only a real difference pushes the value to the switch and starts a new solution.
    If m_target.SwitchValue <> chkCheckBox.Checked Then
      m_target.SwitchValue = chkCheckBox.Checked
      m_target.ExpireSolution(False)
      Dim doc As GH_Document = m_target.OnPingDocument
      If (doc IsNot Nothing) Then doc.NewSolution(False)
    End If
  End Sub
End Class
End Namespace
