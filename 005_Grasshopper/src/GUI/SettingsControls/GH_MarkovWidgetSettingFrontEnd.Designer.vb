Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MarkovWidgetSettingFrontEnd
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.checkShow = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GH_Label1 = New Grasshopper.GUI.GH_Label()
        Me.labelSuggestions = New System.Windows.Forms.Label()
        Me.labelCorner = New System.Windows.Forms.Label()
        Me.comboboxDock = New System.Windows.Forms.ComboBox()
        Me.sliderSuggestions = New Grasshopper.GUI.GH_Slider()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'checkShow
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.checkShow, 2)
        Me.checkShow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShow.Location = New System.Drawing.Point(52, 0)
        Me.checkShow.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.checkShow.Name = "checkShow"
        Me.checkShow.Size = New System.Drawing.Size(327, 32)
        Me.checkShow.TabIndex = 0
        Me.checkShow.Text = "Show Markov widget"
        Me.checkShow.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GH_Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.labelSuggestions, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.labelCorner, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.comboboxDock, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.sliderSuggestions, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.checkShow, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(379, 140)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'GH_Label1
        '
        Me.GH_Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_Label1.Image = Global.My.Resources.Res_ObjectIcons.Widget_Markov_24x24
        Me.GH_Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GH_Label1.Location = New System.Drawing.Point(0, 0)
        Me.GH_Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_Label1.Name = "GH_Label1"
        Me.GH_Label1.Size = New System.Drawing.Size(32, 32)
        Me.GH_Label1.TabIndex = 7
        Me.GH_Label1.Text = Nothing
        Me.GH_Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'labelSuggestions
        '
        Me.labelSuggestions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelSuggestions.Location = New System.Drawing.Point(32, 64)
        Me.labelSuggestions.Margin = New System.Windows.Forms.Padding(0)
        Me.labelSuggestions.Name = "labelSuggestions"
        Me.labelSuggestions.Size = New System.Drawing.Size(150, 32)
        Me.labelSuggestions.TabIndex = 2
        Me.labelSuggestions.Text = "Suggestions"
        Me.labelSuggestions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labelCorner
        '
        Me.labelCorner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelCorner.Location = New System.Drawing.Point(32, 32)
        Me.labelCorner.Margin = New System.Windows.Forms.Padding(0)
        Me.labelCorner.Name = "labelCorner"
        Me.labelCorner.Size = New System.Drawing.Size(150, 32)
        Me.labelCorner.TabIndex = 1
        Me.labelCorner.Text = "Docking corner"
        Me.labelCorner.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'comboboxDock
        '
        Me.comboboxDock.Dock = System.Windows.Forms.DockStyle.Fill
        Me.comboboxDock.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboboxDock.FormattingEnabled = True
        Me.comboboxDock.Items.AddRange(New Object() {"Top Left", "Top Right", "Bottom Left", "Bottom Right"})
        Me.comboboxDock.Location = New System.Drawing.Point(182, 32)
        Me.comboboxDock.Margin = New System.Windows.Forms.Padding(0)
        Me.comboboxDock.Name = "comboboxDock"
        Me.comboboxDock.Size = New System.Drawing.Size(197, 33)
        Me.comboboxDock.TabIndex = 3
        '
        'sliderSuggestions
        '
        Me.sliderSuggestions.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sliderSuggestions.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.sliderSuggestions.DecimalPlaces = 0
        Me.sliderSuggestions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sliderSuggestions.DrawControlBorder = False
        Me.sliderSuggestions.DrawControlShadows = False
        Me.sliderSuggestions.FormatMask = "{0}"
        Me.sliderSuggestions.GripBottomColour = System.Drawing.SystemColors.Window
        Me.sliderSuggestions.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.sliderSuggestions.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sliderSuggestions.GripTopColour = System.Drawing.SystemColors.Window
        Me.sliderSuggestions.Location = New System.Drawing.Point(182, 64)
        Me.sliderSuggestions.Margin = New System.Windows.Forms.Padding(0)
        Me.sliderSuggestions.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.sliderSuggestions.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.sliderSuggestions.Name = "sliderSuggestions"
        Me.sliderSuggestions.Padding = New System.Windows.Forms.Padding(4)
        Me.sliderSuggestions.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.sliderSuggestions.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.sliderSuggestions.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.sliderSuggestions.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.sliderSuggestions.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.sliderSuggestions.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.sliderSuggestions.ShowTextInputOnDoubleClick = False
        Me.sliderSuggestions.ShowTextInputOnKeyDown = False
        Me.sliderSuggestions.Size = New System.Drawing.Size(197, 32)
        Me.sliderSuggestions.TabIndex = 5
        Me.sliderSuggestions.TextColour = System.Drawing.SystemColors.ControlText
        Me.sliderSuggestions.TickCount = 11
        Me.sliderSuggestions.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.sliderSuggestions.TickFrequency = 5
        Me.ToolTip.SetToolTip(Me.sliderSuggestions, "Set the maximum number of suggestions the widget provides")
        Me.sliderSuggestions.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Float
        Me.sliderSuggestions.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_MarkovWidgetSettingFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.Name = "GH_MarkovWidgetSettingFrontEnd"
        Me.Size = New System.Drawing.Size(379, 120)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents checkShow As CheckBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents labelSuggestions As Label
    Friend WithEvents labelCorner As Label
    Friend WithEvents comboboxDock As ComboBox
    Friend WithEvents sliderSuggestions As GH_Slider
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents GH_Label1 As GH_Label
End Class
End Namespace
