<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Galapagos_NumericSettingsUI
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
        Dim FitnessTargetLabel As System.Windows.Forms.Label
        Dim BoostLabel As System.Windows.Forms.Label
        Dim DriftRateLabel As System.Windows.Forms.Label
        Dim EnergyDecayLabel As System.Windows.Forms.Label
        Dim EnergyLabel As System.Windows.Forms.Label
        Dim PopulationSizeLabel As System.Windows.Forms.Label
        Dim StagnantIterationsLabel As System.Windows.Forms.Label
        Dim RuntimeLabel As System.Windows.Forms.Label
        Dim FitnessThresholdLabel As System.Windows.Forms.Label
        Dim DurationLabel As System.Windows.Forms.Label
        Dim MaintainLabel As System.Windows.Forms.Label
        Dim tblUI As System.Windows.Forms.TableLayoutPanel
        Me.AnnealingGroup = New System.Windows.Forms.GroupBox()
        Me.SA_Layout = New System.Windows.Forms.TableLayoutPanel()
        Me.GH_HorizontalSeparator3 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.SA_Energy = New Grasshopper.GUI.GH_DigitScroller()
        Me.SA_Decay = New Grasshopper.GUI.GH_DigitScroller()
        Me.SA_DriftRate = New Grasshopper.GUI.GH_DigitScroller()
        Me.GAGroup = New System.Windows.Forms.GroupBox()
        Me.GA_Layout = New System.Windows.Forms.TableLayoutPanel()
        Me.GA_Inbreeding = New Grasshopper.GUI.GH_DigitScroller()
        Me.InbreedingLabel = New System.Windows.Forms.Label()
        Me.GA_Maintain = New Grasshopper.GUI.GH_DigitScroller()
        Me.GH_HorizontalSeparator2 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.GA_PopulationSize = New Grasshopper.GUI.GH_DigitScroller()
        Me.GA_StagnantIterations = New Grasshopper.GUI.GH_DigitScroller()
        Me.GA_PopulationBoost = New Grasshopper.GUI.GH_DigitScroller()
        Me.GenericGroup = New System.Windows.Forms.GroupBox()
        Me.GenericLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.RuntimeMinutes = New Grasshopper.GUI.GH_DigitScroller()
        Me.RuntimeHours = New Grasshopper.GUI.GH_DigitScroller()
        Me.ThresholdValue = New System.Windows.Forms.TextBox()
        Me.GH_HorizontalSeparator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.RuntimeLimit = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tblTarget = New System.Windows.Forms.TableLayoutPanel()
        Me.TargetFitness = New System.Windows.Forms.TextBox()
        Me.MaximizeFitness = New System.Windows.Forms.Label()
        Me.MinimizeFitness = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        tblUI = New System.Windows.Forms.TableLayoutPanel()
        EnergyLabel = New System.Windows.Forms.Label()
        EnergyDecayLabel = New System.Windows.Forms.Label()
        DriftRateLabel = New System.Windows.Forms.Label()
        MaintainLabel = New System.Windows.Forms.Label()
        BoostLabel = New System.Windows.Forms.Label()
        StagnantIterationsLabel = New System.Windows.Forms.Label()
        PopulationSizeLabel = New System.Windows.Forms.Label()
        DurationLabel = New System.Windows.Forms.Label()
        RuntimeLabel = New System.Windows.Forms.Label()
        FitnessTargetLabel = New System.Windows.Forms.Label()
        FitnessThresholdLabel = New System.Windows.Forms.Label()
        tblUI.SuspendLayout()
        Me.AnnealingGroup.SuspendLayout()
        Me.SA_Layout.SuspendLayout()
        Me.GAGroup.SuspendLayout()
        Me.GA_Layout.SuspendLayout()
        Me.GenericGroup.SuspendLayout()
        Me.GenericLayout.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tblTarget.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblUI
        '
        tblUI.ColumnCount = 1
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        tblUI.Controls.Add(Me.AnnealingGroup, 0, 4)
        tblUI.Controls.Add(Me.GAGroup, 0, 2)
        tblUI.Controls.Add(Me.GenericGroup, 0, 0)
        tblUI.Dock = System.Windows.Forms.DockStyle.Fill
        tblUI.Location = New System.Drawing.Point(0, 0)
        tblUI.Margin = New System.Windows.Forms.Padding(0)
        tblUI.Name = "tblUI"
        tblUI.RowCount = 6
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 135.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 135.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 95.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        tblUI.Size = New System.Drawing.Size(263, 532)
        tblUI.TabIndex = 0
        '
        'AnnealingGroup
        '
        Me.AnnealingGroup.Controls.Add(Me.SA_Layout)
        Me.AnnealingGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AnnealingGroup.Location = New System.Drawing.Point(0, 290)
        Me.AnnealingGroup.Margin = New System.Windows.Forms.Padding(0)
        Me.AnnealingGroup.Name = "AnnealingGroup"
        Me.AnnealingGroup.Padding = New System.Windows.Forms.Padding(5)
        Me.AnnealingGroup.Size = New System.Drawing.Size(263, 95)
        Me.AnnealingGroup.TabIndex = 3
        Me.AnnealingGroup.TabStop = False
        Me.AnnealingGroup.Text = "Annealing Solver"
        '
        'SA_Layout
        '
        Me.SA_Layout.ColumnCount = 2
        Me.SA_Layout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.SA_Layout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.SA_Layout.Controls.Add(Me.GH_HorizontalSeparator3, 0, 2)
        Me.SA_Layout.Controls.Add(Me.SA_Energy, 1, 0)
        Me.SA_Layout.Controls.Add(EnergyLabel, 0, 0)
        Me.SA_Layout.Controls.Add(Me.SA_Decay, 1, 1)
        Me.SA_Layout.Controls.Add(EnergyDecayLabel, 0, 1)
        Me.SA_Layout.Controls.Add(Me.SA_DriftRate, 1, 3)
        Me.SA_Layout.Controls.Add(DriftRateLabel, 0, 3)
        Me.SA_Layout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SA_Layout.Location = New System.Drawing.Point(5, 18)
        Me.SA_Layout.Name = "SA_Layout"
        Me.SA_Layout.RowCount = 5
        Me.SA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.SA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.SA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.SA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.SA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SA_Layout.Size = New System.Drawing.Size(253, 72)
        Me.SA_Layout.TabIndex = 0
        '
        'GH_HorizontalSeparator3
        '
        Me.SA_Layout.SetColumnSpan(Me.GH_HorizontalSeparator3, 2)
        Me.GH_HorizontalSeparator3.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.Separator
        Me.GH_HorizontalSeparator3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_HorizontalSeparator3.Location = New System.Drawing.Point(0, 40)
        Me.GH_HorizontalSeparator3.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_HorizontalSeparator3.Name = "GH_HorizontalSeparator3"
        Me.GH_HorizontalSeparator3.Size = New System.Drawing.Size(253, 10)
        Me.GH_HorizontalSeparator3.TabIndex = 23
        '
        'SA_Energy
        '
        Me.SA_Energy.AllowRadixDrag = True
        Me.SA_Energy.AllowTextInput = True
        Me.SA_Energy.DecimalPlaces = 0
        Me.SA_Energy.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.SA_Energy.Digits = 3
        Me.SA_Energy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SA_Energy.Location = New System.Drawing.Point(126, 1)
        Me.SA_Energy.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.SA_Energy.MaximumValue = New Decimal(New Integer() {100, 0, 0, 0})
        Me.SA_Energy.MinimumValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.SA_Energy.Name = "SA_Energy"
        Me.SA_Energy.Prefix = Nothing
        Me.SA_Energy.Radix = -1
        Me.SA_Energy.ShowTextInputOnDoubleClick = True
        Me.SA_Energy.ShowTextInputOnKeyDown = True
        Me.SA_Energy.Size = New System.Drawing.Size(127, 19)
        Me.SA_Energy.Suffix = "%"
        Me.SA_Energy.TabIndex = 22
        Me.ToolTip.SetToolTip(Me.SA_Energy, "Initial energy state (logarithmic percentage)")
        Me.SA_Energy.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'EnergyLabel
        '
        EnergyLabel.Dock = System.Windows.Forms.DockStyle.Fill
        EnergyLabel.Location = New System.Drawing.Point(3, 3)
        EnergyLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        EnergyLabel.Name = "EnergyLabel"
        EnergyLabel.Size = New System.Drawing.Size(113, 14)
        EnergyLabel.TabIndex = 21
        EnergyLabel.Text = "Temperature"
        EnergyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SA_Decay
        '
        Me.SA_Decay.AllowRadixDrag = False
        Me.SA_Decay.AllowTextInput = True
        Me.SA_Decay.DecimalPlaces = 4
        Me.SA_Decay.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.SA_Decay.Digits = 5
        Me.SA_Decay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SA_Decay.Location = New System.Drawing.Point(126, 21)
        Me.SA_Decay.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.SA_Decay.MaximumValue = New Decimal(New Integer() {9999, 0, 0, 262144})
        Me.SA_Decay.MinimumValue = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.SA_Decay.Name = "SA_Decay"
        Me.SA_Decay.Prefix = Nothing
        Me.SA_Decay.Radix = 1
        Me.SA_Decay.ShowTextInputOnDoubleClick = True
        Me.SA_Decay.ShowTextInputOnKeyDown = True
        Me.SA_Decay.Size = New System.Drawing.Size(127, 19)
        Me.SA_Decay.Suffix = "×"
        Me.SA_Decay.TabIndex = 20
        Me.ToolTip.SetToolTip(Me.SA_Decay, "Decay factor for energy at every new jump")
        Me.SA_Decay.Value = New Decimal(New Integer() {9500, 0, 0, 262144})
        '
        'EnergyDecayLabel
        '
        EnergyDecayLabel.Dock = System.Windows.Forms.DockStyle.Fill
        EnergyDecayLabel.Location = New System.Drawing.Point(3, 23)
        EnergyDecayLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        EnergyDecayLabel.Name = "EnergyDecayLabel"
        EnergyDecayLabel.Size = New System.Drawing.Size(113, 14)
        EnergyDecayLabel.TabIndex = 19
        EnergyDecayLabel.Text = "Cooling"
        EnergyDecayLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SA_DriftRate
        '
        Me.SA_DriftRate.AllowRadixDrag = True
        Me.SA_DriftRate.AllowTextInput = True
        Me.SA_DriftRate.DecimalPlaces = 0
        Me.SA_DriftRate.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.SA_DriftRate.Digits = 3
        Me.SA_DriftRate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SA_DriftRate.Location = New System.Drawing.Point(126, 51)
        Me.SA_DriftRate.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.SA_DriftRate.MaximumValue = New Decimal(New Integer() {100, 0, 0, 0})
        Me.SA_DriftRate.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.SA_DriftRate.Name = "SA_DriftRate"
        Me.SA_DriftRate.Prefix = Nothing
        Me.SA_DriftRate.Radix = -1
        Me.SA_DriftRate.ShowTextInputOnDoubleClick = True
        Me.SA_DriftRate.ShowTextInputOnKeyDown = True
        Me.SA_DriftRate.Size = New System.Drawing.Size(127, 19)
        Me.SA_DriftRate.Suffix = "%"
        Me.SA_DriftRate.TabIndex = 14
        Me.ToolTip.SetToolTip(Me.SA_DriftRate, "Chances that a lattice jump includes an additional dimension")
        Me.SA_DriftRate.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'DriftRateLabel
        '
        DriftRateLabel.Dock = System.Windows.Forms.DockStyle.Fill
        DriftRateLabel.Location = New System.Drawing.Point(3, 53)
        DriftRateLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        DriftRateLabel.Name = "DriftRateLabel"
        DriftRateLabel.Size = New System.Drawing.Size(113, 14)
        DriftRateLabel.TabIndex = 9
        DriftRateLabel.Text = "Drift Rate"
        DriftRateLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GAGroup
        '
        Me.GAGroup.Controls.Add(Me.GA_Layout)
        Me.GAGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GAGroup.Location = New System.Drawing.Point(0, 145)
        Me.GAGroup.Margin = New System.Windows.Forms.Padding(0)
        Me.GAGroup.Name = "GAGroup"
        Me.GAGroup.Padding = New System.Windows.Forms.Padding(5)
        Me.GAGroup.Size = New System.Drawing.Size(263, 135)
        Me.GAGroup.TabIndex = 2
        Me.GAGroup.TabStop = False
        Me.GAGroup.Text = "Evolutionary Solver"
        '
        'GA_Layout
        '
        Me.GA_Layout.ColumnCount = 2
        Me.GA_Layout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.GA_Layout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.GA_Layout.Controls.Add(Me.GA_Inbreeding, 1, 5)
        Me.GA_Layout.Controls.Add(Me.InbreedingLabel, 0, 5)
        Me.GA_Layout.Controls.Add(Me.GA_Maintain, 1, 4)
        Me.GA_Layout.Controls.Add(MaintainLabel, 0, 4)
        Me.GA_Layout.Controls.Add(Me.GH_HorizontalSeparator2, 0, 3)
        Me.GA_Layout.Controls.Add(BoostLabel, 0, 2)
        Me.GA_Layout.Controls.Add(Me.GA_PopulationSize, 1, 1)
        Me.GA_Layout.Controls.Add(Me.GA_StagnantIterations, 1, 0)
        Me.GA_Layout.Controls.Add(StagnantIterationsLabel, 0, 0)
        Me.GA_Layout.Controls.Add(PopulationSizeLabel, 0, 1)
        Me.GA_Layout.Controls.Add(Me.GA_PopulationBoost, 1, 2)
        Me.GA_Layout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_Layout.Location = New System.Drawing.Point(5, 18)
        Me.GA_Layout.Name = "GA_Layout"
        Me.GA_Layout.RowCount = 7
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GA_Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.GA_Layout.Size = New System.Drawing.Size(253, 112)
        Me.GA_Layout.TabIndex = 0
        '
        'GA_Inbreeding
        '
        Me.GA_Inbreeding.AllowRadixDrag = True
        Me.GA_Inbreeding.AllowTextInput = True
        Me.GA_Inbreeding.DecimalPlaces = 0
        Me.GA_Inbreeding.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.GA_Inbreeding.Digits = 3
        Me.GA_Inbreeding.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_Inbreeding.Location = New System.Drawing.Point(126, 91)
        Me.GA_Inbreeding.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.GA_Inbreeding.MaximumValue = New Decimal(New Integer() {100, 0, 0, 0})
        Me.GA_Inbreeding.MinimumValue = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.GA_Inbreeding.Name = "GA_Inbreeding"
        Me.GA_Inbreeding.Prefix = Nothing
        Me.GA_Inbreeding.Radix = -1
        Me.GA_Inbreeding.ShowTextInputOnDoubleClick = True
        Me.GA_Inbreeding.ShowTextInputOnKeyDown = True
        Me.GA_Inbreeding.Size = New System.Drawing.Size(127, 19)
        Me.GA_Inbreeding.Suffix = "%"
        Me.GA_Inbreeding.TabIndex = 20
        Me.ToolTip.SetToolTip(Me.GA_Inbreeding, "Inbreeding factor (-100% is fully zoo-philic, +100% is fully incestuous)")
        Me.GA_Inbreeding.Value = New Decimal(New Integer() {75, 0, 0, 0})
        '
        'InbreedingLabel
        '
        Me.InbreedingLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InbreedingLabel.Location = New System.Drawing.Point(3, 93)
        Me.InbreedingLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        Me.InbreedingLabel.Name = "InbreedingLabel"
        Me.InbreedingLabel.Size = New System.Drawing.Size(113, 14)
        Me.InbreedingLabel.TabIndex = 19
        Me.InbreedingLabel.Text = "Inbreeding"
        Me.InbreedingLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GA_Maintain
        '
        Me.GA_Maintain.AllowRadixDrag = True
        Me.GA_Maintain.AllowTextInput = True
        Me.GA_Maintain.DecimalPlaces = 0
        Me.GA_Maintain.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.GA_Maintain.Digits = 3
        Me.GA_Maintain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_Maintain.Location = New System.Drawing.Point(126, 71)
        Me.GA_Maintain.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.GA_Maintain.MaximumValue = New Decimal(New Integer() {100, 0, 0, 0})
        Me.GA_Maintain.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.GA_Maintain.Name = "GA_Maintain"
        Me.GA_Maintain.Prefix = Nothing
        Me.GA_Maintain.Radix = -1
        Me.GA_Maintain.ShowTextInputOnDoubleClick = True
        Me.GA_Maintain.ShowTextInputOnKeyDown = True
        Me.GA_Maintain.Size = New System.Drawing.Size(127, 19)
        Me.GA_Maintain.Suffix = "%"
        Me.GA_Maintain.TabIndex = 18
        Me.ToolTip.SetToolTip(Me.GA_Maintain, "Specifies what percentage of individuals can be carried over to a new generation")
        Me.GA_Maintain.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'MaintainLabel
        '
        MaintainLabel.Dock = System.Windows.Forms.DockStyle.Fill
        MaintainLabel.Location = New System.Drawing.Point(3, 73)
        MaintainLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        MaintainLabel.Name = "MaintainLabel"
        MaintainLabel.Size = New System.Drawing.Size(113, 14)
        MaintainLabel.TabIndex = 17
        MaintainLabel.Text = "Maintain"
        MaintainLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GH_HorizontalSeparator2
        '
        Me.GA_Layout.SetColumnSpan(Me.GH_HorizontalSeparator2, 2)
        Me.GH_HorizontalSeparator2.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.Separator
        Me.GH_HorizontalSeparator2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_HorizontalSeparator2.Location = New System.Drawing.Point(0, 60)
        Me.GH_HorizontalSeparator2.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_HorizontalSeparator2.Name = "GH_HorizontalSeparator2"
        Me.GH_HorizontalSeparator2.Size = New System.Drawing.Size(253, 10)
        Me.GH_HorizontalSeparator2.TabIndex = 16
        '
        'BoostLabel
        '
        BoostLabel.Dock = System.Windows.Forms.DockStyle.Fill
        BoostLabel.Location = New System.Drawing.Point(3, 43)
        BoostLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        BoostLabel.Name = "BoostLabel"
        BoostLabel.Size = New System.Drawing.Size(113, 14)
        BoostLabel.TabIndex = 15
        BoostLabel.Text = "Initial Boost"
        BoostLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GA_PopulationSize
        '
        Me.GA_PopulationSize.AllowRadixDrag = True
        Me.GA_PopulationSize.AllowTextInput = True
        Me.GA_PopulationSize.DecimalPlaces = 0
        Me.GA_PopulationSize.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.GA_PopulationSize.Digits = 5
        Me.GA_PopulationSize.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_PopulationSize.Location = New System.Drawing.Point(126, 21)
        Me.GA_PopulationSize.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.GA_PopulationSize.MaximumValue = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.GA_PopulationSize.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.GA_PopulationSize.Name = "GA_PopulationSize"
        Me.GA_PopulationSize.Prefix = Nothing
        Me.GA_PopulationSize.Radix = -1
        Me.GA_PopulationSize.ShowTextInputOnDoubleClick = True
        Me.GA_PopulationSize.ShowTextInputOnKeyDown = True
        Me.GA_PopulationSize.Size = New System.Drawing.Size(127, 19)
        Me.GA_PopulationSize.Suffix = ""
        Me.GA_PopulationSize.TabIndex = 14
        Me.ToolTip.SetToolTip(Me.GA_PopulationSize, "Number of individuals per generation")
        Me.GA_PopulationSize.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'GA_StagnantIterations
        '
        Me.GA_StagnantIterations.AllowRadixDrag = True
        Me.GA_StagnantIterations.AllowTextInput = True
        Me.GA_StagnantIterations.DecimalPlaces = 0
        Me.GA_StagnantIterations.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.GA_StagnantIterations.Digits = 5
        Me.GA_StagnantIterations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_StagnantIterations.Location = New System.Drawing.Point(126, 1)
        Me.GA_StagnantIterations.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.GA_StagnantIterations.MaximumValue = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.GA_StagnantIterations.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.GA_StagnantIterations.Name = "GA_StagnantIterations"
        Me.GA_StagnantIterations.Prefix = Nothing
        Me.GA_StagnantIterations.Radix = -1
        Me.GA_StagnantIterations.ShowTextInputOnDoubleClick = True
        Me.GA_StagnantIterations.ShowTextInputOnKeyDown = True
        Me.GA_StagnantIterations.Size = New System.Drawing.Size(127, 19)
        Me.GA_StagnantIterations.Suffix = ""
        Me.GA_StagnantIterations.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.GA_StagnantIterations, "Maximum number of stagnant generations before the solver aborts")
        Me.GA_StagnantIterations.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'StagnantIterationsLabel
        '
        StagnantIterationsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        StagnantIterationsLabel.Location = New System.Drawing.Point(3, 3)
        StagnantIterationsLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        StagnantIterationsLabel.Name = "StagnantIterationsLabel"
        StagnantIterationsLabel.Size = New System.Drawing.Size(113, 14)
        StagnantIterationsLabel.TabIndex = 8
        StagnantIterationsLabel.Text = "Max. Stagnant"
        StagnantIterationsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PopulationSizeLabel
        '
        PopulationSizeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        PopulationSizeLabel.Location = New System.Drawing.Point(3, 23)
        PopulationSizeLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        PopulationSizeLabel.Name = "PopulationSizeLabel"
        PopulationSizeLabel.Size = New System.Drawing.Size(113, 14)
        PopulationSizeLabel.TabIndex = 9
        PopulationSizeLabel.Text = "Population"
        PopulationSizeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GA_PopulationBoost
        '
        Me.GA_PopulationBoost.AllowRadixDrag = True
        Me.GA_PopulationBoost.AllowTextInput = True
        Me.GA_PopulationBoost.DecimalPlaces = 0
        Me.GA_PopulationBoost.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.GA_PopulationBoost.Digits = 5
        Me.GA_PopulationBoost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GA_PopulationBoost.Location = New System.Drawing.Point(126, 41)
        Me.GA_PopulationBoost.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.GA_PopulationBoost.MaximumValue = New Decimal(New Integer() {100, 0, 0, 0})
        Me.GA_PopulationBoost.MinimumValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.GA_PopulationBoost.Name = "GA_PopulationBoost"
        Me.GA_PopulationBoost.Prefix = Nothing
        Me.GA_PopulationBoost.Radix = -1
        Me.GA_PopulationBoost.ShowTextInputOnDoubleClick = True
        Me.GA_PopulationBoost.ShowTextInputOnKeyDown = True
        Me.GA_PopulationBoost.Size = New System.Drawing.Size(127, 19)
        Me.GA_PopulationBoost.Suffix = "×"
        Me.GA_PopulationBoost.TabIndex = 13
        Me.ToolTip.SetToolTip(Me.GA_PopulationBoost, "Population multiplication factor for first generation")
        Me.GA_PopulationBoost.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'GenericGroup
        '
        Me.GenericGroup.Controls.Add(Me.GenericLayout)
        Me.GenericGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GenericGroup.Location = New System.Drawing.Point(0, 0)
        Me.GenericGroup.Margin = New System.Windows.Forms.Padding(0)
        Me.GenericGroup.Name = "GenericGroup"
        Me.GenericGroup.Padding = New System.Windows.Forms.Padding(5)
        Me.GenericGroup.Size = New System.Drawing.Size(263, 135)
        Me.GenericGroup.TabIndex = 1
        Me.GenericGroup.TabStop = False
        Me.GenericGroup.Text = "Generic"
        '
        'GenericLayout
        '
        Me.GenericLayout.ColumnCount = 2
        Me.GenericLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.GenericLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.GenericLayout.Controls.Add(DurationLabel, 0, 4)
        Me.GenericLayout.Controls.Add(RuntimeLabel, 0, 3)
        Me.GenericLayout.Controls.Add(Me.RuntimeMinutes, 1, 5)
        Me.GenericLayout.Controls.Add(Me.RuntimeHours, 1, 4)
        Me.GenericLayout.Controls.Add(FitnessTargetLabel, 0, 0)
        Me.GenericLayout.Controls.Add(FitnessThresholdLabel, 0, 1)
        Me.GenericLayout.Controls.Add(Me.ThresholdValue, 1, 1)
        Me.GenericLayout.Controls.Add(Me.GH_HorizontalSeparator1, 0, 2)
        Me.GenericLayout.Controls.Add(Me.RuntimeLimit, 1, 3)
        Me.GenericLayout.Controls.Add(Me.Panel1, 1, 0)
        Me.GenericLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GenericLayout.Location = New System.Drawing.Point(5, 18)
        Me.GenericLayout.Name = "GenericLayout"
        Me.GenericLayout.RowCount = 7
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GenericLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.GenericLayout.Size = New System.Drawing.Size(253, 112)
        Me.GenericLayout.TabIndex = 0
        '
        'DurationLabel
        '
        DurationLabel.Dock = System.Windows.Forms.DockStyle.Fill
        DurationLabel.Location = New System.Drawing.Point(3, 73)
        DurationLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        DurationLabel.Name = "DurationLabel"
        Me.GenericLayout.SetRowSpan(DurationLabel, 2)
        DurationLabel.Size = New System.Drawing.Size(113, 34)
        DurationLabel.TabIndex = 17
        DurationLabel.Text = "Max. Duration"
        DurationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RuntimeLabel
        '
        RuntimeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        RuntimeLabel.Location = New System.Drawing.Point(3, 53)
        RuntimeLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        RuntimeLabel.Name = "RuntimeLabel"
        RuntimeLabel.Size = New System.Drawing.Size(113, 14)
        RuntimeLabel.TabIndex = 16
        RuntimeLabel.Text = "Runtime Limit"
        RuntimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RuntimeMinutes
        '
        Me.RuntimeMinutes.AllowRadixDrag = True
        Me.RuntimeMinutes.AllowTextInput = True
        Me.RuntimeMinutes.DecimalPlaces = 0
        Me.RuntimeMinutes.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.RuntimeMinutes.Digits = 2
        Me.RuntimeMinutes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RuntimeMinutes.Location = New System.Drawing.Point(126, 91)
        Me.RuntimeMinutes.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.RuntimeMinutes.MaximumValue = New Decimal(New Integer() {59, 0, 0, 0})
        Me.RuntimeMinutes.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.RuntimeMinutes.Name = "RuntimeMinutes"
        Me.RuntimeMinutes.Prefix = Nothing
        Me.RuntimeMinutes.Radix = -1
        Me.RuntimeMinutes.ShowTextInputOnDoubleClick = True
        Me.RuntimeMinutes.ShowTextInputOnKeyDown = True
        Me.RuntimeMinutes.Size = New System.Drawing.Size(127, 19)
        Me.RuntimeMinutes.Suffix = "Minutes"
        Me.RuntimeMinutes.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.RuntimeMinutes, "Specifies the number of minutes of the runtime limit")
        Me.RuntimeMinutes.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'RuntimeHours
        '
        Me.RuntimeHours.AllowRadixDrag = True
        Me.RuntimeHours.AllowTextInput = True
        Me.RuntimeHours.DecimalPlaces = 0
        Me.RuntimeHours.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Far
        Me.RuntimeHours.Digits = 2
        Me.RuntimeHours.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RuntimeHours.Location = New System.Drawing.Point(126, 71)
        Me.RuntimeHours.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.RuntimeHours.MaximumValue = New Decimal(New Integer() {99, 0, 0, 0})
        Me.RuntimeHours.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.RuntimeHours.Name = "RuntimeHours"
        Me.RuntimeHours.Prefix = Nothing
        Me.RuntimeHours.Radix = -1
        Me.RuntimeHours.ShowTextInputOnDoubleClick = True
        Me.RuntimeHours.ShowTextInputOnKeyDown = True
        Me.RuntimeHours.Size = New System.Drawing.Size(127, 19)
        Me.RuntimeHours.Suffix = "Hours"
        Me.RuntimeHours.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.RuntimeHours, "Specifies the number of hours of the runtime limit")
        Me.RuntimeHours.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'FitnessTargetLabel
        '
        FitnessTargetLabel.Dock = System.Windows.Forms.DockStyle.Fill
        FitnessTargetLabel.Location = New System.Drawing.Point(3, 3)
        FitnessTargetLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        FitnessTargetLabel.Name = "FitnessTargetLabel"
        FitnessTargetLabel.Size = New System.Drawing.Size(113, 14)
        FitnessTargetLabel.TabIndex = 8
        FitnessTargetLabel.Text = "Fitness"
        FitnessTargetLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FitnessThresholdLabel
        '
        FitnessThresholdLabel.Dock = System.Windows.Forms.DockStyle.Fill
        FitnessThresholdLabel.Location = New System.Drawing.Point(3, 23)
        FitnessThresholdLabel.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        FitnessThresholdLabel.Name = "FitnessThresholdLabel"
        FitnessThresholdLabel.Size = New System.Drawing.Size(113, 14)
        FitnessThresholdLabel.TabIndex = 9
        FitnessThresholdLabel.Text = "Threshold"
        FitnessThresholdLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ThresholdValue
        '
        Me.ThresholdValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ThresholdValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThresholdValue.Location = New System.Drawing.Point(126, 21)
        Me.ThresholdValue.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.ThresholdValue.Name = "ThresholdValue"
        Me.ThresholdValue.Size = New System.Drawing.Size(127, 20)
        Me.ThresholdValue.TabIndex = 10
        Me.ThresholdValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip.SetToolTip(Me.ThresholdValue, "Acceptable fitness (leave blank to disable)")
        '
        'GH_HorizontalSeparator1
        '
        Me.GenericLayout.SetColumnSpan(Me.GH_HorizontalSeparator1, 2)
        Me.GH_HorizontalSeparator1.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.Separator
        Me.GH_HorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_HorizontalSeparator1.Location = New System.Drawing.Point(0, 40)
        Me.GH_HorizontalSeparator1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_HorizontalSeparator1.Name = "GH_HorizontalSeparator1"
        Me.GH_HorizontalSeparator1.Size = New System.Drawing.Size(253, 10)
        Me.GH_HorizontalSeparator1.TabIndex = 12
        '
        'RuntimeLimit
        '
        Me.RuntimeLimit.Checked = True
        Me.RuntimeLimit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RuntimeLimit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RuntimeLimit.Location = New System.Drawing.Point(126, 50)
        Me.RuntimeLimit.Margin = New System.Windows.Forms.Padding(0)
        Me.RuntimeLimit.Name = "RuntimeLimit"
        Me.RuntimeLimit.Size = New System.Drawing.Size(127, 20)
        Me.RuntimeLimit.TabIndex = 15
        Me.RuntimeLimit.Text = "Enable"
        Me.ToolTip.SetToolTip(Me.RuntimeLimit, "Abort solutions after the specified time has passed")
        Me.RuntimeLimit.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.tblTarget)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(126, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(127, 20)
        Me.Panel1.TabIndex = 18
        '
        'tblTarget
        '
        Me.tblTarget.BackColor = System.Drawing.SystemColors.Window
        Me.tblTarget.ColumnCount = 3
        Me.tblTarget.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblTarget.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblTarget.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblTarget.Controls.Add(Me.TargetFitness, 1, 0)
        Me.tblTarget.Controls.Add(Me.MaximizeFitness, 2, 0)
        Me.tblTarget.Controls.Add(Me.MinimizeFitness, 0, 0)
        Me.tblTarget.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblTarget.Location = New System.Drawing.Point(0, 0)
        Me.tblTarget.Margin = New System.Windows.Forms.Padding(0)
        Me.tblTarget.Name = "tblTarget"
        Me.tblTarget.RowCount = 1
        Me.tblTarget.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblTarget.Size = New System.Drawing.Size(125, 18)
        Me.tblTarget.TabIndex = 11
        '
        'TargetFitness
        '
        Me.TargetFitness.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TargetFitness.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TargetFitness.Location = New System.Drawing.Point(20, 3)
        Me.TargetFitness.Margin = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.TargetFitness.Name = "TargetFitness"
        Me.TargetFitness.Size = New System.Drawing.Size(85, 13)
        Me.TargetFitness.TabIndex = 11
        Me.TargetFitness.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip.SetToolTip(Me.TargetFitness, "Fitness goal value")
        '
        'MaximizeFitness
        '
        Me.MaximizeFitness.Cursor = System.Windows.Forms.Cursors.Hand
        Me.MaximizeFitness.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MaximizeFitness.Image = My.Resources.Resources.Target_Maximize
        Me.MaximizeFitness.Location = New System.Drawing.Point(106, 1)
        Me.MaximizeFitness.Margin = New System.Windows.Forms.Padding(1)
        Me.MaximizeFitness.Name = "MaximizeFitness"
        Me.MaximizeFitness.Size = New System.Drawing.Size(18, 16)
        Me.MaximizeFitness.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.MaximizeFitness, "Maximize fitness")
        '
        'MinimizeFitness
        '
        Me.MinimizeFitness.Cursor = System.Windows.Forms.Cursors.Hand
        Me.MinimizeFitness.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MinimizeFitness.Image = My.Resources.Resources.Target_Minimize
        Me.MinimizeFitness.Location = New System.Drawing.Point(1, 1)
        Me.MinimizeFitness.Margin = New System.Windows.Forms.Padding(1)
        Me.MinimizeFitness.Name = "MinimizeFitness"
        Me.MinimizeFitness.Size = New System.Drawing.Size(18, 16)
        Me.MinimizeFitness.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.MinimizeFitness, "Minimize fitness")
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'Galapagos_NumericSettingsUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(tblUI)
        Me.Name = "Galapagos_NumericSettingsUI"
        Me.Size = New System.Drawing.Size(263, 532)
        tblUI.ResumeLayout(False)
        Me.AnnealingGroup.ResumeLayout(False)
        Me.SA_Layout.ResumeLayout(False)
        Me.GAGroup.ResumeLayout(False)
        Me.GA_Layout.ResumeLayout(False)
        Me.GenericGroup.ResumeLayout(False)
        Me.GenericLayout.ResumeLayout(False)
        Me.GenericLayout.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.tblTarget.ResumeLayout(False)
        Me.tblTarget.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ThresholdValue As System.Windows.Forms.TextBox
    Friend WithEvents tblTarget As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MinimizeFitness As System.Windows.Forms.Label
    Friend WithEvents MaximizeFitness As System.Windows.Forms.Label
    Friend WithEvents TargetFitness As System.Windows.Forms.TextBox
    Friend WithEvents GenericGroup As System.Windows.Forms.GroupBox
    Private WithEvents GenericLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents GH_HorizontalSeparator1 As Grasshopper.GUI.GH_HorizontalSeparator
    Friend WithEvents RuntimeHours As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents RuntimeMinutes As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents RuntimeLimit As System.Windows.Forms.CheckBox
    Friend WithEvents GAGroup As System.Windows.Forms.GroupBox
    Private WithEvents GA_Layout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents GA_StagnantIterations As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GA_PopulationBoost As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GA_PopulationSize As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GA_Maintain As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GH_HorizontalSeparator2 As Grasshopper.GUI.GH_HorizontalSeparator
    Friend WithEvents GA_Inbreeding As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents AnnealingGroup As System.Windows.Forms.GroupBox
    Private WithEvents SA_Layout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SA_Decay As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents SA_DriftRate As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SA_Energy As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GH_HorizontalSeparator3 As Grasshopper.GUI.GH_HorizontalSeparator
    Friend WithEvents InbreedingLabel As System.Windows.Forms.Label

End Class
