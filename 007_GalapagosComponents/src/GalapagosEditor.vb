' Lets the user choose an evolutionary or annealing solver, edit its settings, run it against the
' Grasshopper document of the owning Galapagos object, and inspect the results. SetOwner loads the
' owner's settings into m_settings, and only the OK button assigns them back to the owner. A start
' command switches to solver mode, and BeginRun builds a fitness delegate from the owner's gene
' inputs and fitness output. The chosen solver then loops, calling ComputeFitness and
' AbortDelegate, while GenomeSolved refreshes the panels and controls viewport drawing according
' to the display mode. Button handlers set the shared flags m_abort, m_nextTrack and m_mutate,
' which the running loop reads; they can run during a solve because AbortDelegate pumps messages,
' and the panels for each solver are built on demand and torn down by ClearSolverSpecificUI.
Imports Galapagos.Solvers
Imports Galapagos.Solvers.Evolution
Imports Galapagos.Solvers.Annealing
Imports Galapagos.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special  '- For GH_NumberSlider
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML


Public Class GalapagosEditor

    ''' <summary>
    ''' Its Inputs and Output name the gene objects and the fitness parameter that
    ''' CreateFitnessDelegate looks up, and its Settings are replaced on OK.
    ''' </summary>
    Private m_owner As GalapagosObject
    ''' <summary>
    ''' The settings being edited. They are bound to the SolverSettings control, passed to each
    ''' solver, and written to the owner only in btnOK_Click.
    ''' </summary>
    Private m_settings As GP_SolverSettings
    ''' <summary>
    ''' Rebuilt by CreateFitnessDelegate before every run and every Reinstate. It is Nothing when
    ''' the document, the fitness parameter or every gene cannot be found.
    ''' </summary>
    Private m_delegate As GalapagosFitnessDelegate

    ''' <summary>
    ''' Controls viewport drawing in GenomeSolved. Always keeps drawing on, Improvement redraws only
    ''' when a solution beats the best mapped fitness so far, and Never keeps drawing off.
    ''' </summary>
    Private Enum DisplayUpdateMode
        Always
        Improvement
        Never
    End Enum
    ''' <summary>
    ''' The Load handler switches this to Improvement. Because the DisplayUpdate setter ignores an
    ''' unchanged value, that change is what ticks the matching menu item.
    ''' </summary>
    Private m_displayMode As DisplayUpdateMode = DisplayUpdateMode.Always

    ''' <summary>
    ''' The evolution panels are non-Nothing only while the evolution UI is shown. CreateEvolutionUI
    ''' creates them and ClearSolverSpecificUI disposes them.
    ''' </summary>
    Private m_GA_GenomeMap As GP_GenomeMap
    Private m_GA_GenomeGraph As GP_GenomeGraph
    Private m_GA_GenomeList As GP_GenomeList
    Private m_GA_Species As GP_SpeciesStatistics

    ''' <summary>
    ''' The annealing panels follow the same lifetime, through CreateAnnealingUI and
    ''' ClearSolverSpecificUI.
    ''' </summary>
    Private m_SA_Temperature As GP_TemperatureStatistics
    Private m_SA_GenomeList As GP_GenomeList
    Private m_SA_TrackDisplay As GP_AnnealingTrackDisplay

    ''' <summary>
    ''' The percentage (1 to 100) of the selected species' genomes shown in the evolution panels. It
    ''' is clamped by GenomeDisplayFactor.
    ''' </summary>
    Private m_genomedisplay As Integer = 100
    ''' <summary>
    ''' The best mapped fitness drawn so far in Improvement mode. Resetting it to MinValue
    ''' guarantees that the next solved genome triggers a redraw.
    ''' </summary>
    Private m_fitness As Double = Double.MinValue

    ''' <summary>
    ''' Extra mutation handed to the next Evolve call. It grows by 0.1 per Mutate click, is capped
    ''' at 0.8, and is zeroed after every generation.
    ''' </summary>
    Private m_mutate As Double = 0
    ''' <summary>
    ''' Makes AbortDelegate return True so that only the current annealing track ends. StartSASolver
    ''' clears it before each track.
    ''' </summary>
    Private m_nextTrack As Boolean = False

    Private m_running As Boolean = False
    ''' <summary>
    ''' Set by Stop, by closing the form, or by the runtime limit, and never cleared except in
    ''' BeginRun. The solver loops read it directly and through AbortDelegate.
    ''' </summary>
    Private m_abort As Boolean = False
    ''' <summary>
    ''' Reset in BeginRun; TimeLimitAbort measures elapsed time from here.
    ''' </summary>
    Private m_start As DateTime = Date.Now

#Region "GalapagosEditor UI"
    Private Sub GalapagosEditor_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Call GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
        tlbSolverControls.Visible = True
        tlbDisplaySettings.Visible = True

        ' This must precede EnableEditorMode only in the sense that both are set before the form
        ' is shown; the assignment differs from the field's default, so the menu ticks are
        ' applied.
        DisplayUpdate = DisplayUpdateMode.Improvement
        EnableEditorMode()

        SetBlogPostField()

        ' EnableEditorMode has just enabled Reinstate, so it is disabled again until a genome is
        ' selected in one of the lists.
        ReinstateButton.Enabled = False

        ' No solver panels exist yet; this call only hides all solver-specific toolbar items until
        ' a run creates them.
        Call ClearSolverSpecificUI()
        ' The handler refers to this form, so FormClosing removes it again.
        AddHandler Grasshopper.CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
        ' Apply the current level once, because the event fires only on later changes.
        Call PruderyLevelChanged()

        ' The owning document editor stays disabled while this form is open, and FormClosing
        ' enables it again.
        If TypeOf (Me.Owner) Is GH_DocumentEditor Then
            CType(Me.Owner, GH_DocumentEditor).DisableUI()
        End If
    End Sub
    ''' <summary>
    ''' Setting m_abort lets a solver loop that is still running stop at its next AbortDelegate
    ''' call. EnableEditorMode turns viewport drawing back on.
    ''' </summary>
    Private Sub GalapagosEditor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Call EnableEditorMode()
        m_abort = True

        If TypeOf (Me.Owner) Is GH_DocumentEditor Then
            CType(Me.Owner, GH_DocumentEditor).EnableUI()
        End If

        RemoveHandler Grasshopper.CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
    End Sub
    Private Sub PruderyLevelChanged()
        ' A level at or below None uses the regular icon; any higher level uses the alternative
        ' image.
        If (Grasshopper.CentralSettings.PruderyLevel <= GH_PruderyFilter.None) Then
            GA_SolverButton.Image = My.Resources.GA_Solver
        Else
            GA_SolverButton.Image = My.Resources.GA_Solver_Safe_
        End If
    End Sub
    Public Sub SetOwner(gp_object As GalapagosObject)
        m_owner = gp_object

        ' Without an owner the editor falls back to the default settings.
        If (m_owner Is Nothing) Then
            Call LoadSettings(Nothing)
        Else
            Call LoadSettings(m_owner.Settings)
        End If
    End Sub
#End Region

#Region "Blog Posts"
    ''' <summary>
    ''' Builds a small HTML page with a heading, a gradient bar and one link block per post, and
    ''' shows it in BlogBrowser.
    ''' </summary>
    Private Sub SetBlogPostField()
        Dim writer As GH_HtmlWriter = New GH_HtmlWriter()
        Dim style As GH_CssConstants = New GH_CssConstants()

        writer.Title = "Galapagos Blog Posts"

        writer.WriteDivStart(style.BlockChapter)
        writer.WriteText("Blog posts on 'Solver Notes'", style.TextSection)
        writer.WriteDivEnd()

        ' The gradient starts at the background blended with semi-transparent black (alpha 50) and
        ' fades to the plain background.
        Dim col_dark As Color = GH_GraphicsUtil.BlendColour(style.ColourBackground, Color.FromArgb(50, Color.Black))
        Dim col_light As Color = style.ColourBackground
        writer.WriteHorizontalGradient(col_dark, col_light, 10, 1)

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/04/epatps01/", "Evolutionary Principles applied to Problem Solving")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/04/fitness-functions/", "Evolutionary Solvers: Fitness Functions")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/04/selection-mechanisms/", "Evolutionary Solvers: Selection")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/04/coupling-algorithms/", "Evolutionary Solvers: Coupling")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/05/evolutionary-solver-coalescence-algorithms/", "Evolutionary Solvers: Coalescence")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/05/evolutionary-solver-mutations/", "Evolutionary Solvers: Mutations")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/07/define-fitness/", "Define ""Fitness""....")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/03/09/fitness-pressure/", "Fitness Pressure")
        writer.WriteDivEnd()

        writer.WriteDivStart(style.BlockContent, style.Text)
        writer.WriteLink("http://blog.example/2011/07/31/on-getting-lucky-in-higher-dimensions/", "On getting lucky in higher dimensions")
        writer.WriteDivEnd()

        ' Link clicks are not followed inside the control; BlogBrowser_Navigating hands them to
        ' the system instead.
        BlogBrowser.AllowNavigation = False
        BlogBrowser.AllowWebBrowserDrop = False
        BlogBrowser.DocumentText = writer.ComposeHTMLDocument(style.Default)
    End Sub
    ''' <summary>
    ''' Assigning DocumentText navigates to about:blank, which must be let through or the page would
    ''' never load. Any other URL is opened with Process.Start, and the in-control navigation is
    ''' cancelled only if that call succeeds.
    ''' </summary>
    Private Sub BlogBrowser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles BlogBrowser.Navigating

        If (e.Url.OriginalString.Equals("about:blank", StringComparison.OrdinalIgnoreCase)) Then
            Exit Sub
        End If

        Try
            Process.Start(e.Url.OriginalString)
            e.Cancel = True
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Options Panel"
    ''' <summary>
    ''' Nothing selects GP_SolverSettings.Default; otherwise a new GP_SolverSettings is constructed
    ''' from the argument. In both cases the owner's Settings is reassigned only on OK.
    ''' </summary>
    Private Sub LoadSettings(settings As GP_SolverSettings)
        If (settings Is Nothing) Then
            m_settings = GP_SolverSettings.Default
        Else
            m_settings = New GP_SolverSettings(settings)
        End If

        Me.SolverSettings.Solversettings = m_settings

        ' Any solver type other than Annealing selects the evolutionary button.
        Select Case m_settings.Solver
            Case GP_SolverType.Annealing
                Me.SA_SolverButton.Checked = True
                Me.GA_SolverButton.Checked = False
            Case Else
                Me.GA_SolverButton.Checked = True
                Me.SA_SolverButton.Checked = False
        End Select

    End Sub
#End Region

#Region "Solver Panel"
    ''' <summary>
    ''' The evolution list takes precedence. Both lists cannot exist together, because each
    ''' Create*UI call clears the other solver's panels first.
    ''' </summary>
    Private ReadOnly Property SelectedGenome As GP_Genome
        Get
            If (m_GA_GenomeList IsNot Nothing) Then
                Return m_GA_GenomeList.SelectedGenome
            ElseIf (m_SA_GenomeList IsNot Nothing) Then
                Return m_SA_GenomeList.SelectedGenome
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The two solver buttons act as a radio pair and also set the solver type in m_settings.
    ''' </summary>
    Private Sub GA_SolverButton_Click(sender As Object, e As EventArgs) Handles GA_SolverButton.Click
        Me.GA_SolverButton.Checked = True
        Me.SA_SolverButton.Checked = False
        Me.m_settings.Solver = GP_SolverType.Evolutionary
    End Sub
    Private Sub SA_SolverButton_Click(sender As Object, e As EventArgs) Handles SA_SolverButton.Click
        Me.GA_SolverButton.Checked = False
        Me.SA_SolverButton.Checked = True
        Me.m_settings.Solver = GP_SolverType.Annealing
    End Sub

    Private Sub btnAbout_Click(sender As Object, e As EventArgs) Handles btnAbout.Click
        Call Galapagos.GP_Galapagos.DisplayBanner(Me)
    End Sub

    ''' <summary>
    ''' Starting from a genome is offered only while a genome is selected.
    ''' </summary>
    Private Sub btnStart_DropDownOpening(sender As Object, e As EventArgs) Handles StartSolver.DropDownOpening
        Me.mnuStartFromGenome.Enabled = (Me.SelectedGenome IsNot Nothing)
    End Sub
    Private Sub btnStart_ButtonClick(sender As Object, e As EventArgs) Handles StartSolver.ButtonClick
        ' A deviation of 1.0 spreads the founders widely around the current gene values. Only the
        ' evolutionary solver uses this value.
        Call StartUtil(Nothing, 1.0)
    End Sub
    Private Sub mnuStartFromSlider_Click(sender As Object, e As EventArgs) Handles mnuStartFromSlider.Click
        ' A deviation of 0.05 keeps the founders close to the current slider values.
        Call StartUtil(Nothing, 0.05)
    End Sub
    Private Sub mnuStartFromGenome_Click(sender As Object, e As EventArgs) Handles mnuStartFromGenome.Click
        Dim adam As GP_Genome = SelectedGenome
        Call StartUtil(adam, 0.05)
    End Sub

    ''' <summary>
    ''' The solver runs synchronously on the UI thread. DoEvents lets the disabled buttons repaint
    ''' before the loop blocks, and the checked button decides which solver runs.
    ''' </summary>
    Private Sub StartUtil(adam As GP_Genome, deviation As Double)
        Call EnableSolverMode()
        Application.DoEvents()

        If (GA_SolverButton.Checked) Then
            Call StartGASolver(adam, deviation)
        End If

        If (SA_SolverButton.Checked) Then
            Call StartSASolver(adam)
        End If
    End Sub
    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles SolverStop.Click
        ' Besides flagging the loops, asking the document to abort lets a fitness evaluation that
        ' is still solving end early.
        m_abort = True

        If (m_owner IsNot Nothing) Then
            Dim doc As GH_Document = m_owner.OnPingDocument
            If (doc IsNot Nothing) Then
                doc.RequestAbortSolution()
            End If
        End If
        Application.DoEvents()
    End Sub

    Private Sub DisplayAll_Click(sender As Object, e As EventArgs) Handles DisplayAll.Click
        Me.DisplayUpdate = DisplayUpdateMode.Always
    End Sub
    Private Sub DisplayImprovement_Click(sender As Object, e As EventArgs) Handles DisplayImprovement.Click
        Me.DisplayUpdate = DisplayUpdateMode.Improvement
    End Sub
    Private Sub DisplayNone_Click(sender As Object, e As EventArgs) Handles DisplayNone.Click
        Me.DisplayUpdate = DisplayUpdateMode.Never
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles DialogOK.Click
        ' The settings are written only when both owner and settings exist. Close then runs
        ' FormClosing.
        If (m_owner IsNot Nothing) AndAlso (m_settings IsNot Nothing) Then
            m_owner.Settings = m_settings
        End If
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles DialogCancel.Click
        Me.Close()
    End Sub

#End Region

#Region "Annotation Panel"

    Private Sub GenomeListContainer_Scroll(sender As Object, e As ScrollEventArgs) Handles GenomeListContainer.Scroll
        Rhino.RhinoApp.WriteLine("Genome List Container Scroll!")
    End Sub

    ''' <summary>
    ''' Each of these buttons sets the factor, and the setter re-filters the current species
    ''' selection.
    ''' </summary>
    Private Sub Display100Button_Click(sender As Object, e As EventArgs) Handles Display100Button.Click
        Me.GenomeDisplayFactor = 100
    End Sub
    Private Sub Display50Button_Click(sender As Object, e As EventArgs) Handles Display50Button.Click
        Me.GenomeDisplayFactor = 50
    End Sub
    Private Sub Display25Button_Click(sender As Object, e As EventArgs) Handles Display25Button.Click
        Me.GenomeDisplayFactor = 25
    End Sub
    Private Sub Display10Button_Click(sender As Object, e As EventArgs) Handles Display10Button.Click
        Me.GenomeDisplayFactor = 10
    End Sub

    Private Sub MutateButton_Click(sender As Object, e As EventArgs) Handles MutateButton.Click
        ' For example, three clicks within one generation give 0.3, while nine clicks give 0.9,
        ' which is capped to 0.8.
        m_mutate += 0.1
        m_mutate = Math.Min(m_mutate, 0.8)
    End Sub

    Private Sub NextTrackButton_Click(sender As Object, e As EventArgs) Handles NextTrackButton.Click
        m_nextTrack = True
    End Sub

    ''' <summary>
    ''' The delegate is rebuilt first so that it reflects the document's current genes.
    ''' ComputeFitness on the selected genome then puts that genome back on the genes.
    ''' </summary>
    Private Sub ReinstateButton_Click(sender As Object, e As EventArgs) Handles ReinstateButton.Click
        Dim genome As GP_Genome = SelectedGenome
        If (genome Is Nothing) Then
            ReinstateButton.Enabled = False
            Exit Sub
        End If

        Call CreateFitnessDelegate()
        If (m_delegate Is Nothing) Then
            ReinstateButton.Enabled = False
            Exit Sub
        End If

        Call m_delegate.ComputeFitness(genome)
    End Sub

    ''' <summary>
    ''' A run may have disabled viewport drawing, so it is enabled again and the active document's
    ''' views are redrawn.
    ''' </summary>
    Private Sub EnableEditorMode()
        Call EnableMode(True)

        Rhino.Display.RhinoView.EnableDrawing = True
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
    End Sub
    Private Sub EnableSolverMode()
        Call EnableMode(False)
    End Sub
    ''' <summary>
    ''' True means editing: the dialog, start, settings and Reinstate controls are enabled and Stop
    ''' is disabled. False reverses every one of these.
    ''' </summary>
    Private Sub EnableMode(flag As Boolean)
        Me.DialogOK.Enabled = flag
        Me.DialogCancel.Enabled = flag
        Me.StartSolver.Enabled = flag
        Me.SolverSettings.Enabled = flag
        Me.ReinstateButton.Enabled = flag
        Me.SolverStop.Enabled = Not flag
    End Sub

    ''' <summary>
    ''' Each existing panel is unhooked, removed from its container, emptied, disposed and set to
    ''' Nothing. The Create*UI methods and SelectedGenome rely on these fields being Nothing to tell
    ''' which UI is present.
    ''' </summary>
    Private Sub ClearSolverSpecificUI()

        Me.DisplayLabel.Visible = False
        Me.Display100Button.Visible = False
        Me.Display50Button.Visible = False
        Me.Display25Button.Visible = False
        Me.Display10Button.Visible = False
        Me.GA_Separator1.Visible = False
        Me.MutateButton.Visible = False
        Me.NextTrackButton.Visible = False

        If (m_GA_GenomeMap IsNot Nothing) Then
            FeedbackTable.Controls.Remove(m_GA_GenomeMap)

            m_GA_GenomeMap.SetGenomes(Nothing)
            m_GA_GenomeMap.Dispose()
            m_GA_GenomeMap = Nothing
        End If

        If (m_GA_GenomeGraph IsNot Nothing) Then
            RemoveHandler m_GA_GenomeGraph.SelectionChanged, AddressOf GA_GenomeGraph_SelectionChanged
            FeedbackTable.Controls.Remove(m_GA_GenomeGraph)

            m_GA_GenomeGraph.Genomes.Clear()
            m_GA_GenomeGraph.Dispose()
            m_GA_GenomeGraph = Nothing
        End If

        If (m_GA_GenomeList IsNot Nothing) Then
            RemoveHandler m_GA_GenomeList.SelectionChanged, AddressOf GA_GenomeList_SelectionChanged
            GenomeListContainer.Controls.Remove(m_GA_GenomeList)

            m_GA_GenomeList.Genomes.Clear()
            m_GA_GenomeList.Dispose()
            m_GA_GenomeList = Nothing
        End If

        If (m_GA_Species IsNot Nothing) Then
            RemoveHandler m_GA_Species.SelectedIndexChanged, AddressOf GA_Species_SelectedIndexChanged
            FeedbackTable.Controls.Remove(m_GA_Species)

            m_GA_Species.SetStatistics(New List(Of IGP_FitnessStatistics))
            m_GA_Species.Dispose()
            m_GA_Species = Nothing
        End If

        If (m_SA_Temperature IsNot Nothing) Then
            FeedbackTable.Controls.Remove(m_SA_Temperature)
            m_SA_Temperature.Dispose()
            m_SA_Temperature = Nothing
        End If

        If (m_SA_GenomeList IsNot Nothing) Then
            RemoveHandler m_SA_GenomeList.SelectionChanged, AddressOf SA_GenomeList_SelectionChanged
            GenomeListContainer.Controls.Remove(m_SA_GenomeList)
            m_SA_GenomeList.Genomes.Clear()
            m_SA_GenomeList.Dispose()
            m_SA_GenomeList = Nothing
        End If

        If (m_SA_TrackDisplay IsNot Nothing) Then
            FeedbackTable.Controls.Remove(m_SA_TrackDisplay)
            m_SA_TrackDisplay.History = Nothing
            m_SA_TrackDisplay.Dispose()
            m_SA_TrackDisplay = Nothing
        End If
    End Sub
#End Region

#Region "Evolution Tab"
    ''' <summary>
    ''' If all four evolution panels exist, they are kept so that a new run reuses them. Otherwise
    ''' every solver panel, including the annealing ones, is cleared and the set is rebuilt.
    ''' </summary>
    Private Sub CreateEvolutionUI()
        If (m_GA_Species IsNot Nothing) AndAlso (m_GA_GenomeMap IsNot Nothing) AndAlso (m_GA_GenomeList IsNot Nothing) AndAlso (m_GA_GenomeGraph IsNot Nothing) Then
            Exit Sub
        End If

        Call ClearSolverSpecificUI()

        Me.DisplayLabel.Visible = True
        Me.Display100Button.Visible = True
        Me.Display50Button.Visible = True
        Me.Display25Button.Visible = True
        Me.Display10Button.Visible = True

        Me.GA_Separator1.Visible = True
        Me.MutateButton.Visible = True

        m_GA_GenomeMap = New GP_GenomeMap
        m_GA_GenomeMap.Dock = DockStyle.Fill
        m_GA_GenomeMap.BorderStyle = BorderStyle.Fixed3D
        m_GA_GenomeMap.Padding = New Padding(5)
        m_GA_GenomeMap.Margin = New Padding(0)
        m_GA_GenomeMap.DistanceWeight = 0.005
        m_GA_GenomeMap.GenomeRadius = 3
        m_GA_GenomeMap.Iterations = 2000
        ' The FeedbackTable layout is genome map at column 0 row 2, graph at column 1 row 2, and
        ' species statistics on row 0 across three columns.
        FeedbackTable.Controls.Add(m_GA_GenomeMap, 0, 2)

        m_GA_GenomeGraph = New GP_GenomeGraph
        m_GA_GenomeGraph.Dock = DockStyle.Fill
        m_GA_GenomeGraph.BorderStyle = BorderStyle.Fixed3D
        m_GA_GenomeGraph.Padding = New Padding(5)
        m_GA_GenomeGraph.Margin = New Padding(0)
        m_GA_GenomeGraph.PopulationLimitEdge = Color.FromArgb(0, 0, 100)
        m_GA_GenomeGraph.PopulationLimitFill = Color.FromArgb(125, 130, 230)
        m_GA_GenomeGraph.SelectedGraph = Color.FromArgb(150, 0, 0)
        m_GA_GenomeGraph.SelectedBlur = Color.FromArgb(255, 220, 60)
        FeedbackTable.Controls.Add(m_GA_GenomeGraph, 1, 2)

        AddHandler m_GA_GenomeGraph.SelectionChanged, AddressOf GA_GenomeGraph_SelectionChanged

        m_GA_GenomeList = New GP_GenomeList
        m_GA_GenomeList.Dock = DockStyle.Top
        m_GA_GenomeList.BorderStyle = BorderStyle.None
        m_GA_GenomeList.Padding = New Padding(0)
        m_GA_GenomeList.Margin = New Padding(0)
        GenomeListContainer.Controls.Add(m_GA_GenomeList)

        AddHandler m_GA_GenomeList.SelectionChanged, AddressOf GA_GenomeList_SelectionChanged


        m_GA_Species = New GP_SpeciesStatistics
        m_GA_Species.Dock = DockStyle.Fill
        m_GA_Species.BorderStyle = BorderStyle.None
        m_GA_Species.Padding = New Padding(0)
        m_GA_Species.Margin = New Padding(5, 0, 5, 0)
        m_GA_Species.Font = GH_FontServer.NewFont(Me.Font.FontFamily, 7.0F, FontStyle.Regular)
        m_GA_Species.FirstGeneration = 0
        m_GA_Species.LogScale = 1.0
        m_GA_Species.PanOffset = 0
        ' An index of -1 on both ends means no species range is selected.
        m_GA_Species.SelectedIndex0 = -1
        m_GA_Species.SelectedIndex1 = -1

        FeedbackTable.Controls.Add(m_GA_Species, 0, 0)
        FeedbackTable.SetColumnSpan(m_GA_Species, 3)
        AddHandler m_GA_Species.SelectedIndexChanged, AddressOf GA_Species_SelectedIndexChanged

        m_GA_Species.Focus()
    End Sub

    ''' <summary>
    ''' Mirrors CreateEvolutionUI: existing annealing panels are kept; otherwise all panels are
    ''' cleared and rebuilt.
    ''' </summary>
    Private Sub CreateAnnealingUI()
        If (m_SA_GenomeList IsNot Nothing) AndAlso (m_SA_Temperature IsNot Nothing) AndAlso (m_SA_TrackDisplay IsNot Nothing) Then
            Exit Sub
        End If

        Call ClearSolverSpecificUI()

        Me.NextTrackButton.Visible = True

        m_SA_Temperature = New GP_TemperatureStatistics
        m_SA_Temperature.Dock = DockStyle.Fill
        m_SA_Temperature.BorderStyle = BorderStyle.Fixed3D
        m_SA_Temperature.Padding = New Padding(0)
        m_SA_Temperature.Margin = New Padding(0)
        m_SA_Temperature.BackColor = SystemColors.Window
        FeedbackTable.Controls.Add(m_SA_Temperature, 0, 2)

        m_SA_GenomeList = New GP_GenomeList
        m_SA_GenomeList.Dock = DockStyle.Top
        m_SA_GenomeList.BorderStyle = BorderStyle.None
        m_SA_GenomeList.Padding = New Padding(0)
        m_SA_GenomeList.Margin = New Padding(0)
        ' The annealing genome list holds at most 25 entries.
        m_SA_GenomeList.MaxCount = 25
        GenomeListContainer.Controls.Add(m_SA_GenomeList)

        AddHandler m_SA_GenomeList.SelectionChanged, AddressOf SA_GenomeList_SelectionChanged

        m_SA_TrackDisplay = New GP_AnnealingTrackDisplay
        m_SA_TrackDisplay.Dock = DockStyle.Fill
        m_SA_TrackDisplay.BorderStyle = BorderStyle.None
        m_SA_TrackDisplay.Padding = New Padding(0)
        m_SA_TrackDisplay.Margin = New Padding(0)
        ' StartSASolver assigns the solver's track to History when a run begins.
        m_SA_TrackDisplay.History = Nothing

        FeedbackTable.Controls.Add(m_SA_TrackDisplay, 0, 0)
        FeedbackTable.SetColumnSpan(m_SA_TrackDisplay, 3)
    End Sub

    ''' <summary>
    ''' Clears the three evolution views, then refills them from the populations of every generation
    ''' in the selected range, including both ends. With no selection the views stay empty.
    ''' </summary>
    Private Sub GA_Species_SelectedIndexChanged(sender As Object, e As GP_SelectedIndexEventArgs)
        If (m_GA_GenomeMap IsNot Nothing) Then
            m_GA_GenomeMap.Clear()
        End If

        If (m_GA_GenomeList IsNot Nothing) Then
            m_GA_GenomeList.Clear()
        End If

        If (m_GA_GenomeGraph IsNot Nothing) Then
            m_GA_GenomeGraph.Clear()
        End If

        ' The handler is also called directly from FixGenomeDisplayButtons, with m_GA_Species as
        ' the sender.
        Dim species As GP_SpeciesStatistics = sender

        If (e.IsSelection) Then
            ' Sorting the two ends lets a range dragged backwards work the same as one dragged
            ' forwards.
            Dim index0 As Integer = Math.Min(e.SelectedIndex0, e.SelectedIndex1)
            Dim index1 As Integer = Math.Max(e.SelectedIndex0, e.SelectedIndex1)

            Dim genomes As List(Of GP_Genome) = New List(Of GP_Genome)
            For ii As Integer = index0 To index1 Step 1
                genomes.AddRange(species.GetStatistics()(ii).Population)
            Next

            If (genomes.Count = 0) Then
                Exit Sub
            End If

            ' The genomes are ordered by GP_Genome's own comparison and reversed, and only the
            ' first ub are kept. For example, 200 genomes at factor 25 keep 50. Three genomes at
            ' factor 10 give 0.3, which rounds to 0 and is raised to 1.
            If (GenomeDisplayFactor < 100) Then
                genomes.Sort()
                genomes.Reverse()

                Dim ub As Integer = Convert.ToInt32(0.01 * genomes.Count * GenomeDisplayFactor)
                ub = Math.Max(ub, 1)

                If (ub < genomes.Count) Then
                    genomes.RemoveRange(ub, genomes.Count - ub)
                End If
            End If

            If (m_GA_GenomeMap IsNot Nothing) Then
                m_GA_GenomeMap.SetGenomes(genomes)
            End If

            If (m_GA_GenomeList IsNot Nothing) Then
                m_GA_GenomeList.AddGenome(genomes)
            End If

            If (m_GA_GenomeGraph IsNot Nothing) Then
                m_GA_GenomeGraph.AddGenome(genomes)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selecting in the graph mirrors the selection into the list; the next handler does the
    ''' reverse.
    ''' </summary>
    Private Sub GA_GenomeGraph_SelectionChanged(sender As Object, e As GP_GenomeEventArgs)
        Me.ReinstateButton.Enabled = (e.SelectedGenome IsNot Nothing)

        If (m_GA_GenomeList IsNot Nothing) Then
            m_GA_GenomeList.SelectedGenome = e.SelectedGenome
        End If
    End Sub
    Private Sub GA_GenomeList_SelectionChanged(sender As Object, e As GP_GenomeEventArgs)
        Me.ReinstateButton.Enabled = (e.SelectedGenome IsNot Nothing)

        If (m_GA_GenomeGraph IsNot Nothing) Then
            m_GA_GenomeGraph.SelectedGenome = e.SelectedGenome
        End If
    End Sub
    Private Sub SA_GenomeList_SelectionChanged(sender As Object, e As GP_GenomeEventArgs)
        Me.ReinstateButton.Enabled = (e.SelectedGenome IsNot Nothing)
    End Sub

    ''' <summary>
    ''' The value is clamped to 1..100, so 0 becomes 1 and 150 becomes 100. Setting the current
    ''' value changes nothing and does not re-filter.
    ''' </summary>
    Public Property GenomeDisplayFactor As Integer
        Get
            Return m_genomedisplay
        End Get
        Set(value As Integer)
            value = Math.Max(value, 1)
            value = Math.Min(value, 100)
            If (m_genomedisplay = value) Then
                Exit Property
            End If

            m_genomedisplay = value

            FixGenomeDisplayButtons()
        End Set
    End Property
    ''' <summary>
    ''' Only the values 100, 50, 25 and 10 tick a button, and any other value leaves all four
    ''' unchecked. The current species selection is then replayed so the views match the new factor.
    ''' </summary>
    Private Sub FixGenomeDisplayButtons()
        Me.Display100Button.Checked = (Me.GenomeDisplayFactor = 100)
        Me.Display50Button.Checked = (Me.GenomeDisplayFactor = 50)
        Me.Display25Button.Checked = (Me.GenomeDisplayFactor = 25)
        Me.Display10Button.Checked = (Me.GenomeDisplayFactor = 10)

        If (m_GA_Species IsNot Nothing) Then
            Dim e As New GP_SelectedIndexEventArgs(m_GA_Species.SelectedIndex0, m_GA_Species.SelectedIndex1)
            Call GA_Species_SelectedIndexChanged(m_GA_Species, e)
        End If
    End Sub

    ''' <summary>
    ''' Changing the mode updates the three menu ticks and resets m_fitness, so the next solution
    ''' redraws under Improvement.
    ''' </summary>
    Private Property DisplayUpdate As DisplayUpdateMode
        Get
            Return m_displayMode
        End Get
        Set(value As DisplayUpdateMode)
            If (m_displayMode = value) Then
                Exit Property
            End If
            m_displayMode = value

            DisplayAll.Checked = (m_displayMode = DisplayUpdateMode.Always)
            DisplayImprovement.Checked = (m_displayMode = DisplayUpdateMode.Improvement)
            DisplayNone.Checked = (m_displayMode = DisplayUpdateMode.Never)

            m_fitness = Double.MinValue
        End Set
    End Property
    ''' <summary>
    ''' Called when a run begins. Only Always leaves drawing on; the other modes switch it off and
    ''' reset the best fitness.
    ''' </summary>
    Private Sub SetViewportDisplay()
        If (m_displayMode = DisplayUpdateMode.Always) Then
            Rhino.Display.RhinoView.EnableDrawing = True
        Else
            m_fitness = Double.MinValue
            Rhino.Display.RhinoView.EnableDrawing = False
        End If
    End Sub
    Private Sub ResetViewportDisplay()
        Rhino.Display.RhinoView.EnableDrawing = True
    End Sub

    ''' <summary>
    ''' Compares the configured limit with the time since m_start. For example, a 5-minute limit
    ''' with 6 minutes elapsed gives True.
    ''' </summary>
    Private ReadOnly Property TimeLimitAbort As Boolean
        Get
            Return (m_settings.RuntimeLimit < (Date.Now - m_start))
        End Get
    End Property
    ''' <summary>
    ''' Both solvers call this during computation. DoEvents is what lets the Stop, Mutate and Next
    ''' Track handlers run mid-solve.
    ''' </summary>
    Private Function AbortDelegate() As Boolean
        Application.DoEvents()

        If (m_settings.UseRuntimeLimit) Then
            ' While the runtime limit is on, m_abort is also set once the time elapsed since
            ' m_start exceeds it; a Stop already pressed stays in force.
            m_abort = m_abort OrElse TimeLimitAbort
        End If

        ' Next Track returns True without setting m_abort. The annealing loop therefore ends only
        ' the current track and starts another.
        If (m_nextTrack) AndAlso (SA_SolverButton.Checked) Then
            Return True
        End If

        Return m_abort
    End Function

    ''' <summary>
    ''' Finds the fitness parameter from the owner's Output, then adds each input that is a number
    ''' slider or a gene list object as a gene. Missing ids and other object types are skipped.
    ''' </summary>
    Private Sub CreateFitnessDelegate()
        m_delegate = Nothing

        Dim doc As GH_Document = m_owner.OnPingDocument
        If (doc Is Nothing) Then
            Exit Sub
        End If

        m_delegate = New GalapagosFitnessDelegate

        Dim output As IGH_Param = doc.FindParameter(m_owner.Output)
        If (output Is Nothing) Then
            Call Grasshopper.Tracing.Assert(New Guid("{8F18B8C3-E29A-4a87-AB52-57859986BC25}"), "Phenotype parameter could not be found")
            m_delegate = Nothing
            Exit Sub
        Else
            m_delegate.PhenoType = output
        End If

        For Each id As Guid In m_owner.Inputs
            Dim obj As IGH_DocumentObject = doc.FindObject(id, True)
            If (obj Is Nothing) Then
                Continue For
            End If

            Dim slider As GH_NumberSlider = TryCast(obj, GH_NumberSlider)
            If (slider IsNot Nothing) Then
                m_delegate.AddGene(slider)
                Continue For
            End If

            Dim glist_obj As GalapagosGeneListObject = TryCast(obj, GalapagosGeneListObject)
            If (glist_obj IsNot Nothing) Then
                m_delegate.AddGene(glist_obj)
                Continue For
            End If
        Next

        ' With no usable genes, the delegate is dropped, and BeginRun then returns to editing
        ' mode.
        If (m_delegate.GenoType.Count = 0) Then
            Call Grasshopper.Tracing.Assert(New Guid("{8F18B8C3-E29A-4a87-AB52-57859986BC25}"), "Insufficient input genes could be found")
            m_delegate = Nothing
            Exit Sub
        End If
    End Sub
#End Region

#Region "Solver Runs"
    ''' <summary>
    ''' Runs the evolutionary solver: founders around adam (or around the current gene values)
    ''' spread by deviation, then one generation after another until the solver ends or the run is
    ''' aborted. A Mutate click adds its noise to the next generation only.
    ''' </summary>
    Private Sub StartGASolver(adam As GP_Genome, deviation As Double)
        ' The panels are built before BeginRun, so the evolution UI appears even when the run
        ' cannot start.
        Call CreateEvolutionUI()
        If (Not BeginRun()) Then Exit Sub
        If (adam Is Nothing) Then adam = m_delegate.CreateGenome()

        ' The solver reports through GenomeSolved, and the handler is removed in the Finally block
        ' even if the run throws.
        Dim solver As New Evolution.GP_Solver(m_settings, AddressOf m_delegate.ComputeFitness, AddressOf AbortDelegate)
        AddHandler solver.GenomeSolved, AddressOf GenomeSolved
        Try
            Dim result As GP_SolverInstruction = GP_SolverInstruction.[continue]
            ' An abort while creating founders skips every generation, but EndRun still runs with
            ' the solver's fittest genome.
            If (solver.CreateFounders(adam, deviation) = GP_ComputationResult.abort) Then result = GP_SolverInstruction.abort
            While (result = GP_SolverInstruction.[continue]) AndAlso (Not m_abort)
                ' Statistics are pushed before each generation so the species panel shows progress
                ' as the run advances.
                m_GA_Species.SetStatistics(solver.Statistics)
                result = solver.Evolve(m_mutate)
                m_mutate = 0
            End While

            ' The final statistics and a text description of the species are shown after the loop
            ' ends.
            m_GA_Species.SetStatistics(solver.Statistics)
            txtRecord.Text = solver.Species.CreateDescription()
            Call EndRun(solver.Species.FittestGenome)
        Finally
            RemoveHandler solver.GenomeSolved, AddressOf GenomeSolved
        End Try
    End Sub

    ''' <summary>
    ''' Runs simulated annealing: the first track starts at adam (or at the current gene values),
    ''' every later one anywhere in the gene ranges, until a track reaches the fitness goal or the
    ''' run is aborted. Next Track ends the running track only.
    ''' </summary>
    Private Sub StartSASolver(adam As GP_Genome)
        Call CreateAnnealingUI()
        If (Not BeginRun()) Then Exit Sub
        If (adam Is Nothing) Then adam = m_delegate.CreateGenome()

        Dim solver As New Annealing.GP_Solver(m_settings, AddressOf m_delegate.ComputeFitness, AddressOf AbortDelegate)
        AddHandler solver.GenomeSolved, AddressOf GenomeSolved
        ' The track display draws the solver's own track, and GenomeSolved invalidates it after
        ' each solution.
        m_SA_TrackDisplay.History = solver.Track
        Try
            Dim start As GP_Genome = adam
            Do
                ' Cleared before every track, so a Next Track click ends only the track that is
                ' running when it is clicked.
                m_nextTrack = False
                Dim result As GP_SolverInstruction = solver.RunTrack(start)
                ' Only a complete result or an abort ends the run. Any other outcome, such as Next
                ' Track, starts a new track from a random genome derived from adam.
                If (result = GP_SolverInstruction.complete) OrElse (m_abort) Then Exit Do
                start = Annealing.GP_Solver.RandomGenome(adam)
            Loop

            Call EndRun(solver.FittestGenome)
        Finally
            RemoveHandler solver.GenomeSolved, AddressOf GenomeSolved
        End Try
    End Sub

    ''' <summary>
    ''' Links the genes and the fitness of the owner and resets the run state; False (and the
    ''' editor back in editing mode) when there is nothing to solve.
    ''' </summary>
    Private Function BeginRun() As Boolean
        ' If the delegate cannot be built, the editor returns to editing mode and the caller exits
        ' without running a solver.
        Call CreateFitnessDelegate()
        If (m_delegate Is Nothing) Then
            Call EnableEditorMode()
            Return False
        End If

        ' All run flags are reset here, so a Stop or Mutate click from an earlier run does not
        ' carry over.
        m_abort = False
        m_nextTrack = False
        m_mutate = 0
        m_fitness = Double.MinValue
        m_start = Date.Now
        m_running = True
        Call SetViewportDisplay()
        Return True
    End Function

    ''' <summary>
    ''' Puts the fittest genome of the run back on the genes and returns to editing mode.
    ''' </summary>
    Private Sub EndRun(best As GP_Genome)
        ' Drawing is restored before the best genome is evaluated, so its solution is drawn.
        ' m_delegate is set, because BeginRun succeeded.
        m_running = False
        Call ResetViewportDisplay()
        If (best IsNot Nothing) Then Call m_delegate.ComputeFitness(best)
        Call EnableEditorMode()
    End Sub
#End Region

#Region "Evolution Callbacks"
    ''' <summary>
    ''' Refreshes the annealing panels only when an annealing solver raised the event and those
    ''' panels exist, then applies the display mode to the viewport.
    ''' </summary>
    Private Sub GenomeSolved(sender As Object, e As GP_GenomeSolvedEventArgs)

        If (e.Solver IsNot Nothing) AndAlso (m_SA_Temperature IsNot Nothing) Then
            Dim sa_solver As Annealing.GP_Solver = TryCast(e.Solver, Annealing.GP_Solver)
            If (sa_solver IsNot Nothing) Then
                m_SA_Temperature.Temperature = sa_solver.CurrentTemperature
            End If
        End If

        If (e.Solver IsNot Nothing) AndAlso (m_SA_GenomeList IsNot Nothing) Then
            Dim sa_solver As Annealing.GP_Solver = TryCast(e.Solver, Annealing.GP_Solver)
            If (sa_solver IsNot Nothing) Then
                m_SA_GenomeList.AddGenome(e.Genome)
            End If
        End If

        If (e.Solver IsNot Nothing) AndAlso (m_SA_TrackDisplay IsNot Nothing) Then
            m_SA_TrackDisplay.Invalidate()
        End If

        Select Case DisplayUpdate
            Case DisplayUpdateMode.Always
                Rhino.Display.RhinoView.EnableDrawing = True
            ' Drawing is opened just long enough for one redraw of a new best. For example, mapped
            ' fitnesses 3, 2 and 5 redraw at 3 and at 5.
            Case DisplayUpdateMode.Improvement
                If (m_fitness < e.MappedFitness) Then
                    m_fitness = e.MappedFitness
                    Rhino.Display.RhinoView.EnableDrawing = True
                    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
                    Rhino.Display.RhinoView.EnableDrawing = False
                End If
            Case DisplayUpdateMode.Never
                Rhino.Display.RhinoView.EnableDrawing = False
        End Select

    End Sub
#End Region

End Class
