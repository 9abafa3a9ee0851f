Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_PruderySettingsFrontEnd
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.PruderyLabel = New System.Windows.Forms.Label()
    Me.PruderySlider = New Grasshopper.GUI.GH_Slider()
    Me.PruderyIcon = New Grasshopper.GUI.GH_Label()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.PruderyLabel, 1, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.PruderySlider, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.PruderyIcon, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 2
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(300, 74)
    Me.TableLayoutPanel1.TabIndex = 3
    '
    'PruderyLabel
    '
    Me.PruderyLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PruderyLabel.ForeColor = System.Drawing.SystemColors.ControlDark
    Me.PruderyLabel.Location = New System.Drawing.Point(25, 25)
    Me.PruderyLabel.Margin = New System.Windows.Forms.Padding(1)
    Me.PruderyLabel.Name = "PruderyLabel"
    Me.PruderyLabel.Size = New System.Drawing.Size(274, 48)
    Me.PruderyLabel.TabIndex = 7
    Me.PruderyLabel.Text = "Label1"
    Me.PruderyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'PruderySlider
    '
    Me.PruderySlider.ControlEdgeColour = System.Drawing.SystemColors.ControlText
    Me.PruderySlider.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
    Me.PruderySlider.DecimalPlaces = 0
    Me.PruderySlider.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PruderySlider.DrawControlBorder = True
    Me.PruderySlider.DrawControlShadows = True
    Me.PruderySlider.FormatMask = "Lowest"
    Me.PruderySlider.GripBottomColour = System.Drawing.SystemColors.Window
    Me.PruderySlider.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
    Me.PruderySlider.GripEdgeColour = System.Drawing.SystemColors.ControlText
    Me.PruderySlider.GripTopColour = System.Drawing.SystemColors.Window
    Me.PruderySlider.Location = New System.Drawing.Point(26, 0)
    Me.PruderySlider.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
    Me.PruderySlider.Maximum = New Decimal(New Integer() {4, 0, 0, 0})
    Me.PruderySlider.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
    Me.PruderySlider.Name = "PruderySlider"
    Me.PruderySlider.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
    Me.PruderySlider.RailDarkColour = System.Drawing.SystemColors.ControlDark
    Me.PruderySlider.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Etched
    Me.PruderySlider.RailEmptyColour = System.Drawing.SystemColors.Control
    Me.PruderySlider.RailFullColour = System.Drawing.SystemColors.Highlight
    Me.PruderySlider.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
    Me.PruderySlider.ShowTextInputOnDoubleClick = False
    Me.PruderySlider.ShowTextInputOnKeyDown = False
    Me.PruderySlider.Size = New System.Drawing.Size(274, 24)
    Me.PruderySlider.TabIndex = 8
    Me.PruderySlider.TextColour = System.Drawing.SystemColors.ControlText
    Me.PruderySlider.TickCount = 5
    Me.PruderySlider.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
    Me.PruderySlider.TickFrequency = 2
    Me.PruderySlider.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
    Me.PruderySlider.Value = New Decimal(New Integer() {0, 0, 0, 0})
    '
    'PruderyIcon
    '
    Me.PruderyIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.PruderyIcon.Location = New System.Drawing.Point(0, 0)
    Me.PruderyIcon.Margin = New System.Windows.Forms.Padding(0)
    Me.PruderyIcon.Name = "PruderyIcon"
    Me.PruderyIcon.Size = New System.Drawing.Size(24, 24)
    Me.PruderyIcon.TabIndex = 9
    '
    'GH_PruderySettingsFrontEnd
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Name = "GH_PruderySettingsFrontEnd"
    Me.Size = New System.Drawing.Size(300, 74)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
  Friend WithEvents PruderyLabel As Label
  Friend WithEvents PruderySlider As GH_Slider
  Friend WithEvents PruderyIcon As GH_Label
End Class
End Namespace
