' Hosts a form for editing the numeric settings of a solver settings object, covering the fitness
' target, threshold, runtime limit, and the genetic and annealing parameters. The Solversettings
' setter copies an object's values into the controls. After that, each control's change handler
' writes its value straight back into that same object. The shared field m_settings links the two
' directions. It is Nothing only while the setter fills the controls, so every handler checks it
' first and the setter's own control updates never write into any object. Load sets up the
' scroller gradients and presets and subscribes to the global prudery event, and HandleDestroyed
' unsubscribes.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports Galapagos.Solvers
Imports System.Drawing
Imports System.Windows.Forms

Public Class Galapagos_NumericSettingsUI

    ''' <summary>
    ''' The object edited in place by every handler. It starts as the default settings, so handlers
    ''' have a target even before the property is assigned.
    ''' </summary>
    Dim m_settings As GP_SolverSettings = GP_SolverSettings.Default

#Region " Private Implementations "

    ''' <summary>
    ''' Gradients and presets must be attached before the user sees the scrollers. Calling
    ''' PruderyLevelChanged once sets the label for the current level before the handler is hooked
    ''' up for later changes.
    ''' </summary>
    Private Sub Galapagos_NumericSettingsUI_Load(sender As Object, e As EventArgs) Handles Me.Load
        AssignGradients()
        AssignPresets()
        PruderyLevelChanged()
        AddHandler Grasshopper.CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
    End Sub

    ''' <summary>
    ''' CentralSettings is a shared class, so its event would otherwise keep holding a delegate to
    ''' this control after the window is gone.
    ''' </summary>
    Private Sub Galapagos_NumericSettingsUI_HandleDestroyed(sender As System.Object, e As System.EventArgs) Handles Me.HandleDestroyed
        RemoveHandler Grasshopper.CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
    End Sub

    ''' <summary>
    ''' Only the caption is switched here; the inbreeding preset names are picked once, in
    ''' AssignPresets, when the control loads.
    ''' </summary>
    Private Sub PruderyLevelChanged()
        Select Case Grasshopper.CentralSettings.PruderyLevel
            Case GH_PruderyFilter.None, GH_PruderyFilter.Low
                InbreedingLabel.Text = "Inbreeding"
            Case Else
                InbreedingLabel.Text = "Gene blending"
        End Select
    End Sub

    ''' <summary>
    ''' Hidden from the designer's property grid, so the designer never serialises a settings object
    ''' into the form code.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Solversettings As GP_SolverSettings
        Get
            Return m_settings
        End Get
        Set(value As GP_SolverSettings)
            ' Clearing the field first makes every change handler fired by the assignments below
            ' skip its write-back. Without this, half-loaded control values would overwrite the
            ' incoming object, or the old one, one field at a time.
            m_settings = Nothing
            ' A Nothing value is swapped for the defaults, so the getter never returns Nothing
            ' once a value has been set.
            If value Is Nothing Then value = GP_SolverSettings.Default

            ' An infinite target is shown as a word, not a number. MinValue and MaxValue are
            ' treated the same as the infinities. An infinite target matching neither case leaves
            ' the text box as it was.
            If value.InfiniteTarget Then
                If Double.IsNegativeInfinity(value.Target) OrElse value.Target = Double.MinValue Then
                    TargetFitness.Text = "Minimize"
                End If

                If Double.IsPositiveInfinity(value.Target) OrElse value.Target = Double.MaxValue Then
                    TargetFitness.Text = "Maximize"
                End If
            Else
                ' Setting the text raises TextChanged, which runs ReevaluateTarget. Because
                ' m_settings is Nothing at this point, that run only updates the colour and the
                ' threshold box.
                TargetFitness.Text = value.Target.ToString()
            End If

            ' NaN means no threshold and shows as an empty box, which matches
            ' ThresholdValue_TextChanged turning an empty box back into NaN.
            If Double.IsNaN(value.Threshold) Then
                ThresholdValue.Text = String.Empty
            Else
                ThresholdValue.Text = value.Threshold.ToString()
            End If

            RuntimeLimit.Checked = value.UseRuntimeLimit
            ' The hours scroller absorbs whole days. For example, a limit of 1 day, 3 hours and 15
            ' minutes shows as 27 hours and 15 minutes. Any seconds are not shown and are lost on
            ' the next hours or minutes edit.
            RuntimeHours.Value = value.RuntimeLimit.Hours + value.RuntimeLimit.Days * 24
            RuntimeMinutes.Value = value.RuntimeLimit.Minutes
            GA_StagnantIterations.Value = value.GA_FruitlessLimit
            GA_PopulationBoost.Value = value.GA_InitialBoost
            GA_PopulationSize.Value = value.GA_InitialSize
            GA_Maintain.Value = value.GA_MaintainPercentage
            GA_Inbreeding.Value = value.GA_InbreedingFactor
            SA_DriftRate.Value = value.SA_DriftRate
            SA_Energy.Value = value.SA_InitialEnergy
            SA_Decay.Value = Convert.ToDecimal(value.SA_EnergyDecay)

            ' Connects the handlers to the new object only after all controls reflect it.
            m_settings = value
        End Set
    End Property

    ''' <summary>
    ''' Each gradient links value stops to colours, with red at the extremes, orange next to them,
    ''' and the control's normal background in the middle. For example, on GA_Maintain a value of 20
    ''' sits on the white stop, 35 on orange and 50 on red.
    ''' </summary>
    Private Sub AssignGradients()

        Dim red As Color = Color.FromArgb(240, 0, 0)
        Dim orange As Color = Color.FromArgb(255, 155, 0)
        Dim white As Color = SystemColors.Control

        GA_StagnantIterations.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {10, 25, 50, 100, 200, 500},
            New Color() {red, orange, white, white, orange, red})

        GA_PopulationSize.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {5, 10, 20, 100, 200, 500},
            New Color() {red, orange, white, white, orange, red})

        GA_Maintain.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {20, 35, 50},
            New Color() {white, orange, red})

        GA_PopulationBoost.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {5, 20, 100},
            New Color() {white, orange, red})

        GA_Inbreeding.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {-100, 0, 50, 80, 95, 100},
            New Color() {red, orange, white, white, orange, red})

        SA_Decay.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {0.6, 0.75, 0.8, 0.98, 0.99, 1},
            New Color() {red, orange, white, white, orange, red})

        SA_Energy.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {0, 15, 30},
            New Color() {red, orange, white})

        SA_DriftRate.DigitScroller.BackgroundGradient = New GH_Gradient(
            New Double() {0, 10, 20, 80, 90, 100},
            New Color() {red, orange, white, white, orange, red})

    End Sub

    ''' <summary>
    ''' Fills the drop-down presets of each scroller with a name, a value and a tooltip-style
    ''' description. The values apply exactly as listed.
    ''' </summary>
    Private Sub AssignPresets()

        SA_Decay.Presets.AddPreset("Torpid", 0.99, "Use in cases of low initial energy or difficult problems")
        SA_Decay.Presets.AddPreset("Vapid", 0.98, "Use in cases of low initial energy or difficult problems")
        SA_Decay.Presets.AddPreset("Tepid", 0.95, "This is a good default for average problems")
        SA_Decay.Presets.AddPreset("Languid", 0.9, "This is a good default for simple problems")
        SA_Decay.Presets.AddPreset("Avid", 0.85, "Use in cases of few possible maxima")
        SA_Decay.Presets.AddPreset("Fervid", 0.8, "Fast cooling, you're better off using a slower schedule")
        SA_Decay.Presets.AddPreset("Rapid", 0.7, "Very fast cooling, this is probably too low a value")

        SA_Energy.Presets.AddPreset("Searing", 100, "Highest possible starting temperature, this is the recommended default")
        SA_Energy.Presets.AddPreset("Sizzling", 50, "Use in cases of few possible maxima")
        SA_Energy.Presets.AddPreset("Sultry", 25, "Use in cases of few possible maxima")
        SA_Energy.Presets.AddPreset("Stuffy", 10, "Low temperature, use to find local solutions only")
        SA_Energy.Presets.AddPreset("Siberian", 5, "Very low temperature, use to find local solutions only")

        SA_DriftRate.Presets.AddPreset("Shatter", 100, "Every gene will be shuffled every time, you probably don't want this")
        SA_DriftRate.Presets.AddPreset("Shake", 75, "Whole lotta shaking going on")
        SA_DriftRate.Presets.AddPreset("Shamble", 50, "Use in cases where genes are closely related")
        SA_DriftRate.Presets.AddPreset("Shuffle", 25, "Use in cases where genes somewhat depend on each other")
        SA_DriftRate.Presets.AddPreset("Subdue", 0, "Use in cases where genes are unrelated")

        GA_StagnantIterations.Presets.AddPreset("The Dude", 200, "Use in cases of unpredictable solution attraction basins")
        GA_StagnantIterations.Presets.AddPreset("Relaxed", 100, "Use in cases of lots of local maxima")
        GA_StagnantIterations.Presets.AddPreset("Calm", 50, "Sensible default, good things take time")
        GA_StagnantIterations.Presets.AddPreset("Antsy", 20, "Use in cases of few local maxima")
        GA_StagnantIterations.Presets.AddPreset("Fidgety", 10, "Use in cases of obvious solutions")
        GA_StagnantIterations.Presets.AddPreset("Jittery", 5, "Seriously, sit down and relax, it'll take longer than this to find a good solution")

        GA_PopulationSize.Presets.AddPreset("XS", 10, "Use in cases of obvious solutions and no local maxima")
        GA_PopulationSize.Presets.AddPreset("S", 20, "Use in cases of simple solutions and few local maxima")
        GA_PopulationSize.Presets.AddPreset("M", 35, "Use this sensible default if you're confused")
        GA_PopulationSize.Presets.AddPreset("L", 50, "Use in cases of multiple maxima")
        GA_PopulationSize.Presets.AddPreset("XL", 100, "Use in cases of similar local maxima")
        GA_PopulationSize.Presets.AddPreset("Mississippi", 200, "Use in cases of many similar local maxima")

        GA_PopulationBoost.Presets.AddPreset("Ginormous", 50, "Use in cases of many and similar local maxima")
        GA_PopulationBoost.Presets.AddPreset("Humongous", 20, "Use in cases of many and similar local maxima")
        GA_PopulationBoost.Presets.AddPreset("Massive", 10, "Use in cases of similar local maxima")
        GA_PopulationBoost.Presets.AddPreset("Large", 5, "Use when there's a few local maxima")
        GA_PopulationBoost.Presets.AddPreset("Normal", 2, "This is a sensible default")
        GA_PopulationBoost.Presets.AddPreset("None", 1, "Use in cases of obvious solutions")

        ' The prudery level is read once, so the inbreeding preset names stay as first chosen even
        ' if the level changes later. Only the label follows later changes.
        Select Case Grasshopper.CentralSettings.PruderyLevel
            Case GH_PruderyFilter.None, GH_PruderyFilter.Low
                GA_Inbreeding.Presets.AddPreset("Incestuous", 90, "Genomes pick similar mates, incestuous mating might converge too quickly")
                GA_Inbreeding.Presets.AddPreset("Ideal", 75, "Genomes pick mates that are not too different, not too similar")
                GA_Inbreeding.Presets.AddPreset("Borderline", 50, "Genomes pick mates that are fairly different, use when the fitness landscape is rough")
                GA_Inbreeding.Presets.AddPreset("Questionable", 0, "Genomes pick mates on the far end of the spectrum")
                GA_Inbreeding.Presets.AddPreset("Zoophilic", -50, "Genomes pick very different mates, zoophilic mating will result in long runtimes")

            Case Else
                GA_Inbreeding.Presets.AddPreset("Low", 90, "Genomes pick similar mates, low blending might converge too quickly")
                GA_Inbreeding.Presets.AddPreset("Ideal", 75, "Genomes pick mates that are not too different, not too similar")
                GA_Inbreeding.Presets.AddPreset("Borderline", 50, "Genomes pick mates that are fairly different, use when the fitness landscape is rough")
                GA_Inbreeding.Presets.AddPreset("High", 0, "Genomes pick mates on the far end of the spectrum")
                GA_Inbreeding.Presets.AddPreset("Very high", -50, "Genomes pick very different mates, high blending will result in long runtimes")

        End Select

    End Sub

    ''' <summary>
    ''' Only the text is set here. The TextChanged handler then updates the settings and the
    ''' threshold box.
    ''' </summary>
    Private Sub MinimizeFitness_Click(sender As System.Object, e As System.EventArgs) Handles MinimizeFitness.Click
        TargetFitness.Text = "Minimize"
    End Sub

    Private Sub MaximizeFitness_Click(sender As System.Object, e As System.EventArgs) Handles MaximizeFitness.Click
        TargetFitness.Text = "Maximize"
    End Sub

    Private Sub TargetFitness_TextChanged(sender As System.Object, e As System.EventArgs) Handles TargetFitness.TextChanged
        ReevaluateTarget()
    End Sub

    ''' <summary>
    ''' Turns the target text into the settings' Target and sets the look of both text boxes. The
    ''' words Minimize and Maximize map to negative and positive infinity and turn the threshold box
    ''' on. A parsed number becomes a fixed target and turns the threshold box off. An empty or
    ''' unparsable text turns the box red and leaves the previous Target unchanged.
    ''' </summary>
    Private Sub ReevaluateTarget()
        ' Returns early, so an empty box also leaves the threshold box's enabled state as it was.
        If TargetFitness.TextLength = 0 Then
            TargetFitness.BackColor = Color.Red
            Return
        End If

        ' The match ignores case. Writing the canonical spelling back turns input such as
        ' "MINIMIZE" into "Minimize", the same string the property setter displays.
        If TargetFitness.Text.Equals("Minimize", StringComparison.OrdinalIgnoreCase) Then
            TargetFitness.Text = "Minimize"
            TargetFitness.BackColor = SystemColors.Window
            ThresholdValue.Enabled = True
            If Not (m_settings Is Nothing) Then
                m_settings.Target = Double.NegativeInfinity
            End If
        ElseIf TargetFitness.Text.Equals("Maximize", StringComparison.OrdinalIgnoreCase) Then
            TargetFitness.Text = "Maximize"
            TargetFitness.BackColor = SystemColors.Window
            ThresholdValue.Enabled = True
            If Not (m_settings Is Nothing) Then
                m_settings.Target = Double.PositiveInfinity
            End If
        Else
            ' Any numeric string that GH_Convert accepts under GH_Conversion.Both counts as a
            ' fixed target. For example, "12.5" sets Target to 12.5.
            Dim num As Double = Double.NaN
            If GH_Convert.ToDouble(TargetFitness.Text, num, GH_Conversion.Both) Then
                TargetFitness.BackColor = SystemColors.Window
                ThresholdValue.Enabled = False
                If Not (m_settings Is Nothing) Then
                    m_settings.Target = num
                End If
            Else
                TargetFitness.BackColor = Color.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty box is valid and means no threshold (NaN). Unparsable text also stores NaN but
    ''' turns the box red, so the settings never keep a stale threshold the user can no longer see.
    ''' </summary>
    Private Sub ThresholdValue_TextChanged(sender As System.Object, e As System.EventArgs) Handles ThresholdValue.TextChanged
        If ThresholdValue.TextLength = 0 Then
            ThresholdValue.BackColor = SystemColors.Window
            If Not (m_settings Is Nothing) Then
                m_settings.Threshold = Double.NaN
            End If
        Else
            Dim num As Double = Double.NaN
            If GH_Convert.ToDouble(ThresholdValue.Text, num, GH_Conversion.Both) Then
                ThresholdValue.BackColor = SystemColors.Window
                If Not (m_settings Is Nothing) Then
                    m_settings.Threshold = num
                End If
            Else
                ThresholdValue.BackColor = Color.Red
                If Not (m_settings Is Nothing) Then
                    m_settings.Threshold = Double.NaN
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hour and minute scrollers can only be edited while the limit is switched on. Their
    ''' values are kept either way.
    ''' </summary>
    Private Sub RuntimeLimit_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RuntimeLimit.CheckedChanged
        RuntimeHours.Enabled = RuntimeLimit.Checked
        RuntimeMinutes.Enabled = RuntimeLimit.Checked
        If Not (m_settings Is Nothing) Then
            m_settings.UseRuntimeLimit = RuntimeLimit.Checked
        End If
    End Sub

    ''' <summary>
    ''' The limit is rebuilt from both scrollers in 100-nanosecond TimeSpan ticks: 36,000,000,000
    ''' per hour and 600,000,000 per minute. For example, 2 hours and 30 minutes gives
    ''' 72,000,000,000 + 18,000,000,000 = 90,000,000,000 ticks. The Long literals make the product
    ''' Long, so large hour counts do not overflow Integer.
    ''' </summary>
    Private Sub RuntimeHours_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles RuntimeHours.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.RuntimeLimit = New TimeSpan((Convert.ToInt32(RuntimeHours.Value) * 36000000000) +
                                                            (Convert.ToInt32(RuntimeMinutes.Value) * 600000000L))
        End If
    End Sub

    ''' <summary>
    ''' Uses the same formula as the hours handler, so whichever scroller changes, the limit
    ''' reflects both.
    ''' </summary>
    Private Sub RuntimeMinutes_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles RuntimeMinutes.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.RuntimeLimit = New TimeSpan((Convert.ToInt32(RuntimeHours.Value) * 36000000000) +
                                                            (Convert.ToInt32(RuntimeMinutes.Value) * 600000000L))
        End If
    End Sub

    ''' <summary>
    ''' Scroller values are Decimal. Convert.ToInt32 rounds a fractional value to the nearest
    ''' integer, with halves going to the even number.
    ''' </summary>
    Private Sub GA_StagnantIterations_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GA_StagnantIterations.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.GA_FruitlessLimit = Convert.ToInt32(GA_StagnantIterations.Value)
        End If
    End Sub

    Private Sub GA_PopulationSize_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GA_PopulationSize.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.GA_InitialSize = Convert.ToInt32(GA_PopulationSize.Value)
        End If
    End Sub

    Private Sub GA_PopulationBoost_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GA_PopulationBoost.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.GA_InitialBoost = Convert.ToInt32(GA_PopulationBoost.Value)
        End If
    End Sub

    Private Sub GA_Maintain_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GA_Maintain.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.GA_MaintainPercentage = Convert.ToInt32(GA_Maintain.Value)
        End If
    End Sub

    Private Sub GA_Inbreeding_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GA_Inbreeding.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.GA_InbreedingFactor = Convert.ToInt32(GA_Inbreeding.Value)
        End If
    End Sub

    Private Sub SA_Energy_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles SA_Energy.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.SA_InitialEnergy = Convert.ToInt32(SA_Energy.Value)
        End If
    End Sub

    Private Sub SA_DriftRate_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles SA_DriftRate.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.SA_DriftRate = Convert.ToInt32(SA_DriftRate.Value)
        End If
    End Sub

    ''' <summary>
    ''' Decay is the only setting kept as a Double, so fractional values such as the 0.95 preset
    ''' pass through unrounded.
    ''' </summary>
    Private Sub SA_Decay_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles SA_Decay.ValueChanged
        If Not (m_settings Is Nothing) Then
            m_settings.SA_EnergyDecay = Convert.ToDouble(SA_Decay.Value)
        End If
    End Sub

    ''' <summary>
    ''' Spreads the control's own enabled state to each child, because dependent controls need extra
    ''' conditions. The runtime scrollers also need the checkbox ticked.
    ''' </summary>
    Private Sub Galapagos_NumericSettingsUI_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged

        MinimizeFitness.Enabled = Enabled
        MaximizeFitness.Enabled = Enabled
        TargetFitness.Enabled = Enabled
        ' ThresholdValue is switched on unconditionally here, and ReevaluateTarget below turns it
        ' off again when the target is a fixed number.
        ThresholdValue.Enabled = Enabled
        RuntimeLimit.Enabled = Enabled
        RuntimeHours.Enabled = Enabled And RuntimeLimit.Checked
        RuntimeMinutes.Enabled = Enabled And RuntimeLimit.Checked
        GA_StagnantIterations.Enabled = Enabled
        GA_PopulationSize.Enabled = Enabled
        GA_PopulationBoost.Enabled = Enabled
        GA_Maintain.Enabled = Enabled
        GA_Inbreeding.Enabled = Enabled
        SA_Energy.Enabled = Enabled
        SA_Decay.Enabled = Enabled
        SA_DriftRate.Enabled = Enabled

        ' Only after re-enabling, since a disabled form has no dependent state to restore. This
        ' also repaints the target box red if it holds invalid text.
        If Enabled Then
            ReevaluateTarget()
        End If

    End Sub

#End Region


End Class
