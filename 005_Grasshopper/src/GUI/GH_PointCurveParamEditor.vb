Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Dialog that edits where a referenced point sits on its curve (a ratio of the domain, or a
  ''' distance from the start or the end) or on its surface (normalized u and v).
  ''' </summary>
  Public Class GH_PointCurveParamEditor
    Inherits Form

    ''' <summary>
    ''' The point LoadPoint shows and OkClicked writes back to; it stays null until LoadPoint runs.
    ''' </summary>
    Private m_point As GH_Point
    Private ReadOnly m_type As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    ''' <summary>
    ''' The first parameter holds a ratio, a distance or u, so it has no range of its own.
    ''' </summary>
    Private ReadOnly m_param0 As New NumericUpDown() With {.DecimalPlaces = 4, .Minimum = Decimal.MinValue, .Maximum = Decimal.MaxValue, .Width = 200}
    ''' <summary>
    ''' The second parameter is only used as v on a surface and stays within 0 to 1.
    ''' </summary>
    Private ReadOnly m_param1 As New NumericUpDown() With {.DecimalPlaces = 4, .Minimum = 0, .Maximum = 1, .Increment = 0.01D, .Width = 200}
    ''' <summary>
    ''' Reference types kept parallel to the combo box items, so SelectedIndex maps straight back to
    ''' a GH_PointRefType; both lists must be filled together and in the same order.
    ''' </summary>
    Private ReadOnly m_types As New List(Of GH_PointRefType)

    Public Sub New()
      Text = "Point reference"
      FormBorderStyle = FormBorderStyle.FixedDialog
      MinimizeBox = False
      MaximizeBox = False
      ShowInTaskbar = False
      ClientSize = New Size(220, 130)

      Dim layout As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
      layout.Controls.Add(m_type)
      layout.Controls.Add(m_param0)
      layout.Controls.Add(m_param1)
      Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
      Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
      Dim buttons As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.LeftToRight, .AutoSize = True}
      buttons.Controls.Add(ok)
      buttons.Controls.Add(cancel)
      layout.Controls.Add(buttons)
      Controls.Add(layout)
      AcceptButton = ok
      CancelButton = cancel
      AddHandler ok.Click, AddressOf OkClicked
    End Sub

    ''' <summary>
    ''' Shows the reference of the point; curve points can switch between ratio and distances.
    ''' </summary>
    Public Sub LoadPoint(ByVal point As GH_Point)
      m_point = point
      m_types.Clear()
      m_type.Items.Clear()
      ' Both lists are cleared before this check, so a missing point or reference leaves an empty
      ' combo box and OkClicked returns on SelectedIndex -1.
      If point Is Nothing OrElse point.ReferenceData Is Nothing Then Return

      Dim data As GH_PointRefData = point.ReferenceData
      Select Case data.m_RefType
        ' Any of the three curve kinds offers all three, so the same point can be remeasured along
        ' its curve.
        Case GH_PointRefType.curve_ratio, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_dist_end
          m_types.AddRange({GH_PointRefType.curve_ratio, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_dist_end})
          m_type.Items.AddRange({"Ratio along curve", "Distance from start", "Distance from end"})
          m_param1.Enabled = False
        Case Else
          ' Other kinds cannot be switched. Only a surface parameter reference keeps both spin
          ' boxes enabled; every other kind disables both.
          m_types.Add(data.m_RefType)
          m_type.Items.Add(data.m_RefType.ToString())
          m_param1.Enabled = (data.m_RefType = GH_PointRefType.srf_param)
          m_param0.Enabled = m_param1.Enabled
      End Select
      m_type.SelectedIndex = m_types.IndexOf(data.m_RefType)
      m_param0.Value = CDec(data.m_RefParam(0))
      ' NumericUpDown rejects a Value outside Minimum to Maximum, so the stored value is clamped
      ' first; for example, 1.2 shows as 1.
      m_param1.Value = Math.Max(m_param1.Minimum, Math.Min(m_param1.Maximum, CDec(data.m_RefParam(1))))
    End Sub

    Private Sub OkClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_point Is Nothing OrElse m_point.ReferenceData Is Nothing OrElse m_type.SelectedIndex < 0 Then Return
      Dim data As GH_PointRefData = m_point.ReferenceData
      ' The index maps back through m_types; for example, index 2 on a curve point gives
      ' curve_dist_end.
      data.m_RefType = m_types(m_type.SelectedIndex)
      data.m_RefParam(0) = CDbl(m_param0.Value)
      ' Curve references leave their stored second value as it was.
      If data.m_RefType = GH_PointRefType.srf_param Then data.m_RefParam(1) = CDbl(m_param1.Value)
      ' Rebuilds the point geometry from the updated reference data.
      m_point.LoadGeometry()
    End Sub
  End Class
End Namespace
