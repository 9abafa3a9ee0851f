Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MeshingParametersFrontEnd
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
    Me.OptionTable = New System.Windows.Forms.TableLayoutPanel()
    Me.PostProcessGroup = New System.Windows.Forms.GroupBox()
    Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
    Me.JaggedSeams = New System.Windows.Forms.CheckBox()
    Me.SimplePlanes = New System.Windows.Forms.CheckBox()
    Me.RefinementGroup = New System.Windows.Forms.GroupBox()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.RefineAngle = New Grasshopper.GUI.GH_DigitScroller()
    Me.RelativeTolerance = New Grasshopper.GUI.GH_DigitScroller()
    Me.Tolerance = New Grasshopper.GUI.GH_DigitScroller()
    Me.GH_HorizontalSeparator2 = New Grasshopper.GUI.GH_HorizontalSeparator()
    Me.MaximumEdgeLength = New Grasshopper.GUI.GH_DigitScroller()
    Me.RefineGrid = New System.Windows.Forms.CheckBox()
    Me.MinimumEdgeLength = New Grasshopper.GUI.GH_DigitScroller()
    Me.GridGroup = New System.Windows.Forms.GroupBox()
    Me.TableGrid = New System.Windows.Forms.TableLayoutPanel()
    Me.GridAspectRatio = New Grasshopper.GUI.GH_DigitScroller()
    Me.GridAngle = New Grasshopper.GUI.GH_DigitScroller()
    Me.GridAmplification = New Grasshopper.GUI.GH_DigitScroller()
    Me.MaximumGridCount = New Grasshopper.GUI.GH_DigitScroller()
    Me.MinimumGridCount = New Grasshopper.GUI.GH_DigitScroller()
    Me.GH_HorizontalSeparator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.OptionTable.SuspendLayout()
    Me.PostProcessGroup.SuspendLayout()
    Me.TableLayoutPanel2.SuspendLayout()
    Me.RefinementGroup.SuspendLayout()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.GridGroup.SuspendLayout()
    Me.TableGrid.SuspendLayout()
    Me.SuspendLayout()
    '
    'OptionTable
    '
    Me.OptionTable.ColumnCount = 1
    Me.OptionTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.OptionTable.Controls.Add(Me.PostProcessGroup, 0, 2)
    Me.OptionTable.Controls.Add(Me.RefinementGroup, 0, 1)
    Me.OptionTable.Controls.Add(Me.GridGroup, 0, 0)
    Me.OptionTable.Dock = System.Windows.Forms.DockStyle.Top
    Me.OptionTable.Location = New System.Drawing.Point(0, 0)
    Me.OptionTable.Name = "OptionTable"
    Me.OptionTable.RowCount = 3
    Me.OptionTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
    Me.OptionTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 178.0!))
    Me.OptionTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
    Me.OptionTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.OptionTable.Size = New System.Drawing.Size(246, 402)
    Me.OptionTable.TabIndex = 0
    '
    'PostProcessGroup
    '
    Me.PostProcessGroup.Controls.Add(Me.TableLayoutPanel2)
    Me.PostProcessGroup.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PostProcessGroup.Location = New System.Drawing.Point(0, 328)
    Me.PostProcessGroup.Margin = New System.Windows.Forms.Padding(0, 0, 0, 5)
    Me.PostProcessGroup.Name = "PostProcessGroup"
    Me.PostProcessGroup.Padding = New System.Windows.Forms.Padding(5)
    Me.PostProcessGroup.Size = New System.Drawing.Size(246, 70)
    Me.PostProcessGroup.TabIndex = 2
    Me.PostProcessGroup.TabStop = False
    Me.PostProcessGroup.Text = "Post Process Effects"
    '
    'TableLayoutPanel2
    '
    Me.TableLayoutPanel2.ColumnCount = 1
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.Controls.Add(Me.JaggedSeams, 0, 1)
    Me.TableLayoutPanel2.Controls.Add(Me.SimplePlanes, 0, 0)
    Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel2.Location = New System.Drawing.Point(5, 18)
    Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
    Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
    Me.TableLayoutPanel2.RowCount = 3
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.Size = New System.Drawing.Size(236, 47)
    Me.TableLayoutPanel2.TabIndex = 0
    '
    'JaggedSeams
    '
    Me.JaggedSeams.AutoSize = True
    Me.JaggedSeams.Dock = System.Windows.Forms.DockStyle.Fill
    Me.JaggedSeams.Location = New System.Drawing.Point(2, 22)
    Me.JaggedSeams.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
    Me.JaggedSeams.Name = "JaggedSeams"
    Me.JaggedSeams.Size = New System.Drawing.Size(234, 22)
    Me.JaggedSeams.TabIndex = 2
    Me.JaggedSeams.Text = "Jagged Seams"
    Me.ToolTip.SetToolTip(Me.JaggedSeams, "When checked, meshes are not adjusted along edges to match up with their neighbou" &
        "rs")
    Me.JaggedSeams.UseVisualStyleBackColor = True
    '
    'SimplePlanes
    '
    Me.SimplePlanes.AutoSize = True
    Me.SimplePlanes.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SimplePlanes.Location = New System.Drawing.Point(2, 0)
    Me.SimplePlanes.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
    Me.SimplePlanes.Name = "SimplePlanes"
    Me.SimplePlanes.Size = New System.Drawing.Size(234, 22)
    Me.SimplePlanes.TabIndex = 1
    Me.SimplePlanes.Text = "Simple Planes"
    Me.ToolTip.SetToolTip(Me.SimplePlanes, "When checked, surfaces that can be represented by a simple mesh, will.")
    Me.SimplePlanes.UseVisualStyleBackColor = True
    '
    'RefinementGroup
    '
    Me.RefinementGroup.Controls.Add(Me.TableLayoutPanel1)
    Me.RefinementGroup.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RefinementGroup.Location = New System.Drawing.Point(0, 150)
    Me.RefinementGroup.Margin = New System.Windows.Forms.Padding(0, 0, 0, 10)
    Me.RefinementGroup.Name = "RefinementGroup"
    Me.RefinementGroup.Padding = New System.Windows.Forms.Padding(5)
    Me.RefinementGroup.Size = New System.Drawing.Size(246, 168)
    Me.RefinementGroup.TabIndex = 1
    Me.RefinementGroup.TabStop = False
    Me.RefinementGroup.Text = "Refinement"
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 1
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.RefineAngle, 0, 6)
    Me.TableLayoutPanel1.Controls.Add(Me.RelativeTolerance, 0, 5)
    Me.TableLayoutPanel1.Controls.Add(Me.Tolerance, 0, 4)
    Me.TableLayoutPanel1.Controls.Add(Me.GH_HorizontalSeparator2, 0, 3)
    Me.TableLayoutPanel1.Controls.Add(Me.MaximumEdgeLength, 0, 2)
    Me.TableLayoutPanel1.Controls.Add(Me.RefineGrid, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.MinimumEdgeLength, 0, 1)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(5, 18)
    Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 8
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(236, 145)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'RefineAngle
    '
    Me.RefineAngle.AllowRadixDrag = False
    Me.RefineAngle.AllowTextInput = True
    Me.RefineAngle.DecimalPlaces = 2
    Me.RefineAngle.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.RefineAngle.Digits = 4
    Me.RefineAngle.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RefineAngle.Location = New System.Drawing.Point(0, 121)
    Me.RefineAngle.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.RefineAngle.MaximumValue = New Decimal(New Integer() {90, 0, 0, 0})
    Me.RefineAngle.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.RefineAngle.Name = "RefineAngle"
    Me.RefineAngle.Prefix = "Tolerance (angle)"
    Me.RefineAngle.Radix = 2
    Me.RefineAngle.ShowTextInputOnDoubleClick = True
    Me.RefineAngle.ShowTextInputOnKeyDown = True
    Me.RefineAngle.Size = New System.Drawing.Size(236, 20)
    Me.RefineAngle.Suffix = "°"
    Me.RefineAngle.TabIndex = 7
    Me.ToolTip.SetToolTip(Me.RefineAngle, "Maximum allowed difference (in degrees) between the mesh normal and the surface n" &
        "ormal")
    Me.RefineAngle.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'RelativeTolerance
    '
    Me.RelativeTolerance.AllowRadixDrag = False
    Me.RelativeTolerance.AllowTextInput = True
    Me.RelativeTolerance.DecimalPlaces = 3
    Me.RelativeTolerance.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.RelativeTolerance.Digits = 6
    Me.RelativeTolerance.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RelativeTolerance.Location = New System.Drawing.Point(0, 99)
    Me.RelativeTolerance.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.RelativeTolerance.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
    Me.RelativeTolerance.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.RelativeTolerance.Name = "RelativeTolerance"
    Me.RelativeTolerance.Prefix = "Tolerance (relative)"
    Me.RelativeTolerance.Radix = 3
    Me.RelativeTolerance.ShowTextInputOnDoubleClick = True
    Me.RelativeTolerance.ShowTextInputOnKeyDown = True
    Me.RelativeTolerance.Size = New System.Drawing.Size(236, 20)
    Me.RelativeTolerance.Suffix = Nothing
    Me.RelativeTolerance.TabIndex = 6
    Me.ToolTip.SetToolTip(Me.RelativeTolerance, "Maximum allowed relative tolerance")
    Me.RelativeTolerance.Value = New Decimal(New Integer() {0, 0, 0, 196608})
    '
    'Tolerance
    '
    Me.Tolerance.AllowRadixDrag = False
    Me.Tolerance.AllowTextInput = True
    Me.Tolerance.DecimalPlaces = 3
    Me.Tolerance.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.Tolerance.Digits = 6
    Me.Tolerance.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Tolerance.Location = New System.Drawing.Point(0, 77)
    Me.Tolerance.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.Tolerance.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
    Me.Tolerance.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.Tolerance.Name = "Tolerance"
    Me.Tolerance.Prefix = "Tolerance"
    Me.Tolerance.Radix = 3
    Me.Tolerance.ShowTextInputOnDoubleClick = True
    Me.Tolerance.ShowTextInputOnKeyDown = True
    Me.Tolerance.Size = New System.Drawing.Size(236, 20)
    Me.Tolerance.Suffix = Nothing
    Me.Tolerance.TabIndex = 5
    Me.ToolTip.SetToolTip(Me.Tolerance, "Maximum allowed deviation between the base surface and the mesh")
    Me.Tolerance.Value = New Decimal(New Integer() {0, 0, 0, 196608})
    '
    'GH_HorizontalSeparator2
    '
    Me.GH_HorizontalSeparator2.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
    Me.GH_HorizontalSeparator2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_HorizontalSeparator2.Location = New System.Drawing.Point(0, 66)
    Me.GH_HorizontalSeparator2.Margin = New System.Windows.Forms.Padding(0)
    Me.GH_HorizontalSeparator2.Name = "GH_HorizontalSeparator2"
    Me.GH_HorizontalSeparator2.Size = New System.Drawing.Size(236, 10)
    Me.GH_HorizontalSeparator2.TabIndex = 4
    '
    'MaximumEdgeLength
    '
    Me.MaximumEdgeLength.AllowRadixDrag = False
    Me.MaximumEdgeLength.AllowTextInput = True
    Me.MaximumEdgeLength.DecimalPlaces = 2
    Me.MaximumEdgeLength.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MaximumEdgeLength.Digits = 7
    Me.MaximumEdgeLength.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MaximumEdgeLength.Location = New System.Drawing.Point(0, 45)
    Me.MaximumEdgeLength.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.MaximumEdgeLength.MaximumValue = New Decimal(New Integer() {10000000, 0, 0, 0})
    Me.MaximumEdgeLength.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.MaximumEdgeLength.Name = "MaximumEdgeLength"
    Me.MaximumEdgeLength.Prefix = "Max Edge-Length"
    Me.MaximumEdgeLength.Radix = 5
    Me.MaximumEdgeLength.ShowTextInputOnDoubleClick = True
    Me.MaximumEdgeLength.ShowTextInputOnKeyDown = True
    Me.MaximumEdgeLength.Size = New System.Drawing.Size(236, 20)
    Me.MaximumEdgeLength.Suffix = Nothing
    Me.MaximumEdgeLength.TabIndex = 2
    Me.ToolTip.SetToolTip(Me.MaximumEdgeLength, "Maximum allowed edge length for mesh faces")
    Me.MaximumEdgeLength.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'RefineGrid
    '
    Me.RefineGrid.AutoSize = True
    Me.RefineGrid.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RefineGrid.Location = New System.Drawing.Point(2, 0)
    Me.RefineGrid.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
    Me.RefineGrid.Name = "RefineGrid"
    Me.RefineGrid.Size = New System.Drawing.Size(234, 22)
    Me.RefineGrid.TabIndex = 0
    Me.RefineGrid.Text = "Refine Base-Grid"
    Me.ToolTip.SetToolTip(Me.RefineGrid, "When checked, the base sampling grid will be sub-divided based on the settings be" &
        "low")
    Me.RefineGrid.UseVisualStyleBackColor = True
    '
    'MinimumEdgeLength
    '
    Me.MinimumEdgeLength.AllowRadixDrag = False
    Me.MinimumEdgeLength.AllowTextInput = True
    Me.MinimumEdgeLength.DecimalPlaces = 2
    Me.MinimumEdgeLength.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MinimumEdgeLength.Digits = 7
    Me.MinimumEdgeLength.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MinimumEdgeLength.Location = New System.Drawing.Point(0, 23)
    Me.MinimumEdgeLength.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.MinimumEdgeLength.MaximumValue = New Decimal(New Integer() {10000000, 0, 0, 0})
    Me.MinimumEdgeLength.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.MinimumEdgeLength.Name = "MinimumEdgeLength"
    Me.MinimumEdgeLength.Prefix = "Min Edge-Length"
    Me.MinimumEdgeLength.Radix = 5
    Me.MinimumEdgeLength.ShowTextInputOnDoubleClick = True
    Me.MinimumEdgeLength.ShowTextInputOnKeyDown = True
    Me.MinimumEdgeLength.Size = New System.Drawing.Size(236, 20)
    Me.MinimumEdgeLength.Suffix = Nothing
    Me.MinimumEdgeLength.TabIndex = 1
    Me.ToolTip.SetToolTip(Me.MinimumEdgeLength, "Minimum allowed edge length for mesh faces")
    Me.MinimumEdgeLength.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'GridGroup
    '
    Me.GridGroup.Controls.Add(Me.TableGrid)
    Me.GridGroup.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GridGroup.Location = New System.Drawing.Point(0, 0)
    Me.GridGroup.Margin = New System.Windows.Forms.Padding(0, 0, 0, 5)
    Me.GridGroup.Name = "GridGroup"
    Me.GridGroup.Padding = New System.Windows.Forms.Padding(5)
    Me.GridGroup.Size = New System.Drawing.Size(246, 145)
    Me.GridGroup.TabIndex = 0
    Me.GridGroup.TabStop = False
    Me.GridGroup.Text = "Base Sampling Grid"
    '
    'TableGrid
    '
    Me.TableGrid.ColumnCount = 1
    Me.TableGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableGrid.Controls.Add(Me.GridAspectRatio, 0, 5)
    Me.TableGrid.Controls.Add(Me.GridAngle, 0, 4)
    Me.TableGrid.Controls.Add(Me.GridAmplification, 0, 2)
    Me.TableGrid.Controls.Add(Me.MaximumGridCount, 0, 1)
    Me.TableGrid.Controls.Add(Me.MinimumGridCount, 0, 0)
    Me.TableGrid.Controls.Add(Me.GH_HorizontalSeparator1, 0, 3)
    Me.TableGrid.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableGrid.Location = New System.Drawing.Point(5, 18)
    Me.TableGrid.Margin = New System.Windows.Forms.Padding(0)
    Me.TableGrid.Name = "TableGrid"
    Me.TableGrid.RowCount = 7
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableGrid.Size = New System.Drawing.Size(236, 122)
    Me.TableGrid.TabIndex = 0
    '
    'GridAspectRatio
    '
    Me.GridAspectRatio.AllowRadixDrag = False
    Me.GridAspectRatio.AllowTextInput = True
    Me.GridAspectRatio.DecimalPlaces = 3
    Me.GridAspectRatio.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.GridAspectRatio.Digits = 6
    Me.GridAspectRatio.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GridAspectRatio.Location = New System.Drawing.Point(0, 99)
    Me.GridAspectRatio.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.GridAspectRatio.MaximumValue = New Decimal(New Integer() {10, 0, 0, 0})
    Me.GridAspectRatio.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.GridAspectRatio.Name = "GridAspectRatio"
    Me.GridAspectRatio.Prefix = "Aspect"
    Me.GridAspectRatio.Radix = 3
    Me.GridAspectRatio.ShowTextInputOnDoubleClick = True
    Me.GridAspectRatio.ShowTextInputOnKeyDown = True
    Me.GridAspectRatio.Size = New System.Drawing.Size(236, 20)
    Me.GridAspectRatio.Suffix = "Δ"
    Me.GridAspectRatio.TabIndex = 6
    Me.ToolTip.SetToolTip(Me.GridAspectRatio, "The maximum allowed aspect ratio of sampling quads")
    Me.GridAspectRatio.Value = New Decimal(New Integer() {10000, 0, 0, 196608})
    '
    'GridAngle
    '
    Me.GridAngle.AllowRadixDrag = False
    Me.GridAngle.AllowTextInput = True
    Me.GridAngle.DecimalPlaces = 3
    Me.GridAngle.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.GridAngle.Digits = 6
    Me.GridAngle.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GridAngle.Location = New System.Drawing.Point(0, 77)
    Me.GridAngle.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.GridAngle.MaximumValue = New Decimal(New Integer() {90, 0, 0, 0})
    Me.GridAngle.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.GridAngle.Name = "GridAngle"
    Me.GridAngle.Prefix = "Angle"
    Me.GridAngle.Radix = 3
    Me.GridAngle.ShowTextInputOnDoubleClick = True
    Me.GridAngle.ShowTextInputOnKeyDown = True
    Me.GridAngle.Size = New System.Drawing.Size(236, 20)
    Me.GridAngle.Suffix = "°"
    Me.GridAngle.TabIndex = 5
    Me.ToolTip.SetToolTip(Me.GridAngle, "The maximum allowed angle (in degrees) between the surface normal and the samplin" &
        "g quad")
    Me.GridAngle.Value = New Decimal(New Integer() {45000, 0, 0, 196608})
    '
    'GridAmplification
    '
    Me.GridAmplification.AllowRadixDrag = False
    Me.GridAmplification.AllowTextInput = True
    Me.GridAmplification.DecimalPlaces = 3
    Me.GridAmplification.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.GridAmplification.Digits = 6
    Me.GridAmplification.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GridAmplification.Location = New System.Drawing.Point(0, 45)
    Me.GridAmplification.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.GridAmplification.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
    Me.GridAmplification.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.GridAmplification.Name = "GridAmplification"
    Me.GridAmplification.Prefix = "Amplify"
    Me.GridAmplification.Radix = 3
    Me.GridAmplification.ShowTextInputOnDoubleClick = True
    Me.GridAmplification.ShowTextInputOnKeyDown = True
    Me.GridAmplification.Size = New System.Drawing.Size(236, 20)
    Me.GridAmplification.Suffix = "×"
    Me.GridAmplification.TabIndex = 4
    Me.ToolTip.SetToolTip(Me.GridAmplification, "Sampling grid quad count amplification factor")
    Me.GridAmplification.Value = New Decimal(New Integer() {1000, 0, 0, 196608})
    '
    'MaximumGridCount
    '
    Me.MaximumGridCount.AllowRadixDrag = False
    Me.MaximumGridCount.AllowTextInput = True
    Me.MaximumGridCount.DecimalPlaces = 0
    Me.MaximumGridCount.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MaximumGridCount.Digits = 7
    Me.MaximumGridCount.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MaximumGridCount.Location = New System.Drawing.Point(0, 23)
    Me.MaximumGridCount.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.MaximumGridCount.MaximumValue = New Decimal(New Integer() {100000, 0, 0, 0})
    Me.MaximumGridCount.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.MaximumGridCount.Name = "MaximumGridCount"
    Me.MaximumGridCount.Prefix = "Maximum"
    Me.MaximumGridCount.Radix = -1
    Me.MaximumGridCount.ShowTextInputOnDoubleClick = True
    Me.MaximumGridCount.ShowTextInputOnKeyDown = True
    Me.MaximumGridCount.Size = New System.Drawing.Size(236, 20)
    Me.MaximumGridCount.Suffix = Nothing
    Me.MaximumGridCount.TabIndex = 2
    Me.ToolTip.SetToolTip(Me.MaximumGridCount, "Maximum number of grid quads in the initial sampling grid")
    Me.MaximumGridCount.Value = New Decimal(New Integer() {100, 0, 0, 0})
    '
    'MinimumGridCount
    '
    Me.MinimumGridCount.AllowRadixDrag = False
    Me.MinimumGridCount.AllowTextInput = True
    Me.MinimumGridCount.DecimalPlaces = 0
    Me.MinimumGridCount.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MinimumGridCount.Digits = 7
    Me.MinimumGridCount.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MinimumGridCount.Location = New System.Drawing.Point(0, 1)
    Me.MinimumGridCount.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.MinimumGridCount.MaximumValue = New Decimal(New Integer() {100000, 0, 0, 0})
    Me.MinimumGridCount.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.MinimumGridCount.Name = "MinimumGridCount"
    Me.MinimumGridCount.Prefix = "Minimum"
    Me.MinimumGridCount.Radix = -1
    Me.MinimumGridCount.ShowTextInputOnDoubleClick = True
    Me.MinimumGridCount.ShowTextInputOnKeyDown = True
    Me.MinimumGridCount.Size = New System.Drawing.Size(236, 20)
    Me.MinimumGridCount.Suffix = Nothing
    Me.MinimumGridCount.TabIndex = 1
    Me.ToolTip.SetToolTip(Me.MinimumGridCount, "Minimum number of grid quads in the initial sampling grid")
    Me.MinimumGridCount.Value = New Decimal(New Integer() {0, 0, 0, 0})
    '
    'GH_HorizontalSeparator1
    '
    Me.GH_HorizontalSeparator1.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
    Me.GH_HorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_HorizontalSeparator1.Location = New System.Drawing.Point(0, 66)
    Me.GH_HorizontalSeparator1.Margin = New System.Windows.Forms.Padding(0)
    Me.GH_HorizontalSeparator1.Name = "GH_HorizontalSeparator1"
    Me.GH_HorizontalSeparator1.Size = New System.Drawing.Size(236, 10)
    Me.GH_HorizontalSeparator1.TabIndex = 3
    '
    'GH_MeshingParametersFrontEnd
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.AutoScroll = True
    Me.Controls.Add(Me.OptionTable)
    Me.Name = "GH_MeshingParametersFrontEnd"
    Me.Size = New System.Drawing.Size(246, 411)
    Me.OptionTable.ResumeLayout(False)
    Me.PostProcessGroup.ResumeLayout(False)
    Me.TableLayoutPanel2.ResumeLayout(False)
    Me.TableLayoutPanel2.PerformLayout()
    Me.RefinementGroup.ResumeLayout(False)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.TableLayoutPanel1.PerformLayout()
    Me.GridGroup.ResumeLayout(False)
    Me.TableGrid.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents OptionTable As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents GridGroup As System.Windows.Forms.GroupBox
  Friend WithEvents TableGrid As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents MinimumGridCount As GH_DigitScroller
  Friend WithEvents MaximumGridCount As GH_DigitScroller
  Friend WithEvents RefinementGroup As System.Windows.Forms.GroupBox
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents RefineGrid As System.Windows.Forms.CheckBox
  Friend WithEvents MinimumEdgeLength As GH_DigitScroller
  Friend WithEvents MaximumEdgeLength As GH_DigitScroller
  Friend WithEvents GH_HorizontalSeparator1 As Grasshopper.GUI.GH_HorizontalSeparator
  Friend WithEvents GridAmplification As GH_DigitScroller
  Friend WithEvents GridAngle As GH_DigitScroller
  Friend WithEvents GH_HorizontalSeparator2 As Grasshopper.GUI.GH_HorizontalSeparator
  Friend WithEvents GridAspectRatio As GH_DigitScroller
  Friend WithEvents Tolerance As GH_DigitScroller
  Friend WithEvents RelativeTolerance As GH_DigitScroller
  Friend WithEvents RefineAngle As GH_DigitScroller
  Friend WithEvents PostProcessGroup As System.Windows.Forms.GroupBox
  Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents SimplePlanes As System.Windows.Forms.CheckBox
  Friend WithEvents JaggedSeams As System.Windows.Forms.CheckBox
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
End Namespace
