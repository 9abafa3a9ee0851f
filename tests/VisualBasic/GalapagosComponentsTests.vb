Imports System.Reflection
Imports System.Windows.Forms
Imports Galapagos.Solvers
Imports GalapagosComponents
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

''' <summary>
''' The evolutionary solver of parts 007 and 036: a number slider (gene) and the result of an
''' expression of it (fitness) are wired into the Galapagos object, the solver runs on the document
''' and leaves the slider at the fittest value. On the editor's canvas, a gene pool and a fitness are
''' wired into the object by dragging from its grips, and its window (opened by a double click) runs
''' the annealing solver.
''' </summary>
Public Class GalapagosComponentsTests

  ' The libraries load on the server's first use; this class names GalapagosComponents.gha's own
  ' types, which resolve only once the server has loaded it.
  Private Shared ReadOnly s_server As GH_ComponentServer = Grasshopper.Instances.ComponentServer

  Private Class Model
    Public ReadOnly Document As New GH_Document() With {.Enabled = True}
    Public ReadOnly Slider As New GH_NumberSlider()
    Public ReadOnly Galapagos As New GalapagosObject()
    Public Fitness As IGH_Param

    ''' <summary>A slider of 0 to 10 at 1.00, and fitness = expression(slider).</summary>
    Public Sub New(ByVal expression As String)
      Slider.Slider.Maximum = 10D
      Slider.Slider.DecimalPlaces = 2
      Slider.SetSliderValue(1D)
      Document.AddObject(Slider, False)
      ' F(x) of the math components.
      Dim f As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}")), IGH_Component)
      Document.AddObject(f, False)
      Dim text As New Parameters.Param_GenericObject()
      text.SetPersistentData(New Object() {New GH_String(expression)})
      Document.AddObject(text, False)
      f.Params.Input(0).AddSource(text)
      f.Params.Input(1).AddSource(Slider)
      Fitness = f.Params.Output(0)
      ' What the gene and fitness wires of the object record.
      Document.AddObject(Galapagos, False)
      Galapagos.Inputs.Add(Slider.InstanceGuid)
      Galapagos.Output = Fitness.InstanceGuid
      Galapagos.Settings.SizeInitial = 12
      Galapagos.Settings.InitialBoost = 1
      Galapagos.Settings.GenerationLimit = 25
      Document.NewSolution(False)
    End Sub
  End Class

  <Fact>
  Public Sub EditorStartsTheSolverAndTheGeneMovesToTheFitnessPeak()
    ' Fitness peaks at x = 7; the slider starts at 1.
    Dim m As New Model("100-(x-7)^2")
    Assert.Equal(64.0, CDbl(m.Fitness.VolatileData.AllData(True).Single().ScriptVariable()), 9)
    Dim editor As New GalapagosEditor()
    editor.SetOwner(m.Galapagos)
    editor.Show()
    Try
      Application.DoEvents()
      Dim start As ToolStripSplitButton = DirectCast(GetType(GalapagosEditor).GetProperty("StartSolver", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(editor), ToolStripSplitButton)
      start.PerformButtonClick()
    Finally
      editor.Close()
    End Try
    ' The run ends by putting the fittest genome back on the slider.
    Assert.InRange(CDbl(m.Slider.CurrentValue), 6.5, 7.5)
    Assert.True(CDbl(m.Fitness.VolatileData.AllData(True).Single().ScriptVariable()) > 99.5)
  End Sub

  ''' <summary>Presses at one canvas point and releases at another, moving in two steps.</summary>
  Private Shared Sub Drag(ByVal canvas As GH_Canvas, ByVal from As Drawing.PointF, ByVal [to] As Drawing.PointF)
    Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Dim a As Drawing.PointF = canvas.Viewport.ProjectPoint(from)
    Dim b As Drawing.PointF = canvas.Viewport.ProjectPoint([to])
    Dim mid As New Drawing.PointF(0.5F * (a.X + b.X), 0.5F * (a.Y + b.Y))
    GetType(Control).GetMethod("OnMouseDown", flags).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 1, CInt(a.X), CInt(a.Y), 0)})
    GetType(Control).GetMethod("OnMouseMove", flags).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 0, CInt(mid.X), CInt(mid.Y), 0)})
    GetType(Control).GetMethod("OnMouseMove", flags).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 0, CInt(b.X), CInt(b.Y), 0)})
    GetType(Control).GetMethod("OnMouseUp", flags).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 1, CInt(b.X), CInt(b.Y), 0)})
    Application.DoEvents()
  End Sub

  Private Shared Function Place(ByVal canvas As GH_Canvas, ByVal obj As IGH_DocumentObject, ByVal x As Single, ByVal y As Single) As IGH_DocumentObject
    obj.CreateAttributes()
    obj.Attributes.Pivot = New Drawing.PointF(x, y)
    canvas.Document.AddObject(obj, False)
    obj.Attributes.ExpireLayout()
    obj.Attributes.PerformLayout()
    Return obj
  End Function

  <Fact>
  Public Sub GenePoolAndFitnessWiredOnTheCanvasAreAnnealedFromTheWindow()
    ' The editor the host command opens, with a new document: a gene pool of two genes (0 to 10),
    ' F(x) = 100-(x-7)^2 of the pool, and the Galapagos object.
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    GrasshopperEditorMenuTests.Click(ed, "mnuNewDocument")
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim pool As GalapagosGeneListObject = DirectCast(s_server.EmitObject(New Guid("{21553C44-EA62-475e-A8BB-62B2A3EE5CA5}")), GalapagosGeneListObject)
    pool.Count = 2
    pool.Maximum = 10D
    Place(canvas, pool, 100, 100)
    Dim text As New Parameters.Param_String()
    text.PersistentData.Append(New GH_String("100-(x-7)^2"))
    Place(canvas, text, 100, 300)
    Dim f As IGH_Component = DirectCast(Place(canvas, s_server.EmitObject(New Guid("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}")), 400, 200), IGH_Component)
    f.Params.Input(0).AddSource(text)
    f.Params.Input(1).AddSource(pool)
    Dim galapagos As GalapagosObject = DirectCast(Place(canvas, s_server.EmitObject(New Guid("{E6DD2904-14BC-455b-8376-948BF2E3A7BC}")), 400, 450), GalapagosObject)
    ' The editor leaves its new document disabled (as the editor's own tests find); it is enabled here.
    canvas.Document.Enabled = True
    canvas.Document.NewSolution(False)

    ' Wires are dragged from the object's gene grip to the pool and from its fitness grip to the
    ' output of F(x).
    Dim attributes As GalapagosObjectAttributes = DirectCast(galapagos.Attributes, GalapagosObjectAttributes)
    Dim box As Drawing.RectangleF = pool.Attributes.Bounds
    Drag(canvas, attributes.GeneGrip + New Drawing.SizeF(4, 0), New Drawing.PointF(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height))
    Assert.Equal(New Guid() {pool.InstanceGuid}, galapagos.Inputs.ToArray())
    box = f.Params.Output(0).Attributes.Bounds
    Drag(canvas, attributes.FitnessGrip - New Drawing.SizeF(0, 4), New Drawing.PointF(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height))
    Assert.Equal(f.Params.Output(0).InstanceGuid, galapagos.Output)

    ' A fitness goal the solver can reach (the run ends there) and a time limit.
    galapagos.Settings.Threshold = 99.5
    galapagos.Settings.UseRuntimeLimit = True
    galapagos.Settings.RuntimeLimit = TimeSpan.FromSeconds(60)
    ' A double click on the object opens its window; the annealing solver is chosen and started.
    box = attributes.Bounds
    Dim at As Drawing.PointF = canvas.Viewport.ProjectPoint(New Drawing.PointF(box.Right - 10, box.Y + 0.5F * box.Height))
    GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 2, CInt(at.X), CInt(at.Y), 0)})
    Dim window As GalapagosEditor = Application.OpenForms.OfType(Of GalapagosEditor)().Single()
    Try
      Application.DoEvents()
      Dim button As Func(Of String, ToolStripItem) = Function(name) DirectCast(GetType(GalapagosEditor).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), ToolStripItem)
      button("SA_SolverButton").PerformClick()
      DirectCast(button("StartSolver"), ToolStripSplitButton).PerformButtonClick()
    Finally
      window.Close()
    End Try
    ' The run ends by putting the fittest genome back on the pool: both genes within 1 of 7.
    Assert.True(CDbl(f.Params.Output(0).VolatileData.AllData(True).Select(Function(g) CDbl(g.ScriptVariable())).Average()) >= 99.5)
    Assert.InRange(CDbl(pool.Value(0)), 6.0, 8.0)
    Assert.InRange(CDbl(pool.Value(1)), 6.0, 8.0)
  End Sub

  <Fact>
  Public Sub StartWithoutAFitnessWireIsRefusedAndTheWindowGoesBackToEditing()
    Dim m As New Model("x")
    m.Galapagos.Output = Guid.Empty
    Dim editor As New GalapagosEditor()
    editor.SetOwner(m.Galapagos)
    editor.Show()
    ' The refusal is an assert dialog; the user closes it.
    Dim message As String = Nothing
    Dim timer As New Timer With {.Interval = 50}
    AddHandler timer.Tick,
      Sub()
        Dim dialog As GH_ASSERT_DIALOG = Application.OpenForms.OfType(Of GH_ASSERT_DIALOG)().FirstOrDefault(Function(d) d.Visible)
        If dialog Is Nothing Then Return
        timer.Stop()
        message = dialog.Message
        dialog.Close()
      End Sub
    Try
      Application.DoEvents()
      timer.Start()
      Dim item As Func(Of String, ToolStripItem) = Function(name) DirectCast(GetType(GalapagosEditor).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(editor), ToolStripItem)
      DirectCast(item("StartSolver"), ToolStripSplitButton).PerformButtonClick()
      ' The assert may put one of its rare jokes in a line before the message.
      Assert.EndsWith("Phenotype parameter could not be found", message)
      Assert.True(item("StartSolver").Enabled)
      Assert.False(item("SolverStop").Enabled)
    Finally
      timer.Dispose()
      editor.Close()
    End Try
    Assert.Equal(1D, m.Slider.CurrentValue)
  End Sub

  <Fact>
  Public Sub RuntimeLimitTickedInTheOptionsIsKeptByOK()
    Dim m As New Model("x")
    Assert.False(m.Galapagos.Settings.UseRuntimeLimit)
    Dim editor As New GalapagosEditor()
    editor.SetOwner(m.Galapagos)
    editor.Show()
    Try
      Application.DoEvents()
      ' The Enable box of Runtime Limit is clicked, then OK.
      Dim box As CheckBox = DirectCast(editor.Controls.Find("RuntimeLimit", True).Single(), CheckBox)
      Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
      For Each msg As Integer In {&H201, &H202}
        wndProc.Invoke(box, {Message.Create(box.Handle, msg, New IntPtr(1), New IntPtr(5 << 16 Or 5))})
      Next
      Assert.True(box.Checked)
      ' Its minutes are typed in after a double click and taken by the OK mark.
      Dim minutes As Control = editor.Controls.Find("RuntimeMinutes", True).Single()
      wndProc.Invoke(minutes, {Message.Create(minutes.Handle, &H203, New IntPtr(1), New IntPtr(5 << 16 Or 5))})
      minutes.Controls.Find("textboxInput", True).Single().Text = "30"
      Dim mark As Control = minutes.Controls.Find("panelOK", True).Single()
      wndProc.Invoke(mark, {Message.Create(mark.Handle, &H201, New IntPtr(1), New IntPtr(2 << 16 Or 2))})
      DirectCast(editor.Controls.Find("DialogOK", True).Single(), Button).PerformClick()
    Finally
      editor.Close()
    End Try
    Assert.True(m.Galapagos.Settings.UseRuntimeLimit)
    ' The hours keep the 12 they show.
    Assert.Equal(New TimeSpan(12, 30, 0), m.Galapagos.Settings.RuntimeLimit)
  End Sub

  <Fact>
  Public Sub GenePoolMenuEditsItsRangeAndRandomizesWithinIt()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim pool As GalapagosGeneListObject = DirectCast(s_server.EmitObject(New Guid("{21553C44-EA62-475e-A8BB-62B2A3EE5CA5}")), GalapagosGeneListObject)
    document.AddObject(pool, False)
    document.NewSolution(False)
    Dim menu As New ContextMenuStrip()
    pool.AppendMenuItems(menu)
    Dim item As Func(Of String, ToolStripItem) = Function(text) menu.Items.OfType(Of ToolStripItem)().Single(Function(i) i.Text = text)
    ' Edit...: three genes in 0 to 20; the values (at the middle of 0 to 100) keep their place.
    Dim answered As Integer = 0
    Dim timer As New Timer With {.Interval = 50}
    AddHandler timer.Tick,
      Sub()
        Dim dialog As GalapagosGeneListEditor = Application.OpenForms.OfType(Of GalapagosGeneListEditor)().FirstOrDefault(Function(d) d.Visible)
        If dialog Is Nothing Then Return
        timer.Stop()
        answered += 1
        Dim named As Func(Of String, Control) = Function(name) dialog.Controls.Find(name, True).Single()
        DirectCast(named("CountScroller"), GH_DigitScroller).Value = 3
        DirectCast(named("MaximumScroller"), GH_DigitScroller).Value = 20
        DirectCast(named("OKButton"), Button).PerformClick()
      End Sub
    Try
      timer.Start()
      item("Edit...").PerformClick()
    Finally
      timer.Dispose()
    End Try
    Assert.Equal(1, answered)
    Assert.Equal(New Double() {10, 10, 10}, pool.VolatileData.AllData(True).Select(Function(g) CDbl(g.ScriptVariable())).ToArray())
    ' Randomize 10% moves each value by at most a tenth of the range.
    item("Randomize 10%").PerformClick()
    Assert.All(pool.VolatileData.AllData(True), Sub(g) Assert.InRange(CDbl(g.ScriptVariable()), 8.0, 12.0))
  End Sub

  <Fact>
  Public Sub AnnealingFindsTheMinimumWhenTheTargetIsLow()
    ' Minimising |x - 3| through the annealing solver and the fitness delegate.
    Dim m As New Model("abs(x-3)")
    m.Galapagos.Settings.Target = Double.NegativeInfinity
    Dim genes As New GalapagosFitnessDelegate()
    genes.AddGene(m.Slider)
    genes.PhenoType = m.Fitness
    Dim solver As New Annealing.GP_Solver(m.Galapagos.Settings, AddressOf genes.ComputeFitness, Function() False)
    ' Three tracks, as the editor runs one after another until stopped: a single track now and
    ' then cools down off the minimum.
    Dim adam As GP_Genome = genes.CreateGenome()
    solver.RunTrack(adam)
    solver.RunTrack(Annealing.GP_Solver.RandomGenome(adam))
    solver.RunTrack(Annealing.GP_Solver.RandomGenome(adam))
    genes.ComputeFitness(solver.FittestGenome)
    Assert.InRange(CDbl(m.Slider.CurrentValue), 2.5, 3.5)
  End Sub

  <Fact>
  Public Sub FitnessDelegateRulesForGenesAndValues()
    Dim m As New Model("x")
    Dim genes As New GalapagosFitnessDelegate()
    genes.AddGene(m.Slider)
    ' The same slider twice would take two genes.
    Assert.Throws(Of InvalidOperationException)(Sub() genes.AddGene(m.Slider))
    genes.PhenoType = m.Fitness
    ' A slider of 0 to 10 with two decimals has 1000 steps; step 250 is 2.5.
    Dim genome As GP_Genome = genes.CreateGenome()
    Assert.Equal(1000, genome(0).UpperLimit)
    Assert.Equal(100, genome(0).Value)
    genome(0).Value = 250
    genes.ComputeFitness(genome)
    Assert.Equal(2.5D, m.Slider.CurrentValue)
    Assert.Equal(2.5, genome.Fitness, 9)
    ' No fitness value: the fitness stays undefined and the genome says why.
    Dim none As New GalapagosFitnessDelegate()
    none.AddGene(m.Slider)
    none.PhenoType = New Parameters.Param_Number()
    m.Document.AddObject(none.PhenoType, False)
    Dim empty As GP_Genome = none.CreateGenome()
    none.ComputeFitness(empty)
    Assert.True(Double.IsNaN(empty.Fitness))
  End Sub

  <Fact>
  Public Sub GalapagosObjectSavesItsWiresAndSettings()
    Dim m As New Model("x")
    m.Galapagos.Settings.Solver = GP_SolverType.Annealing
    Dim archive As New GH_IO.Serialization.GH_Archive()
    archive.AppendObject(m.Galapagos, "galapagos")
    Dim copy As New GalapagosObject()
    archive.ExtractObject(copy, "galapagos")
    Assert.Equal(m.Fitness.InstanceGuid, copy.Output)
    Assert.Equal(New Guid() {m.Slider.InstanceGuid}, copy.Inputs.ToArray())
    Assert.Equal(GP_SolverType.Annealing, copy.Settings.Solver)
    Assert.Equal(12, copy.Settings.SizeInitial)
  End Sub

  <Fact>
  Public Sub StopEndsTheRunWhileTheRuntimeLimitIsOn()
    Dim m As New Model("100-(x-7)^2")
    m.Galapagos.Settings.UseRuntimeLimit = True
    m.Galapagos.Settings.RuntimeLimit = TimeSpan.FromMinutes(10)
    Dim editor As New GalapagosEditor()
    editor.SetOwner(m.Galapagos)
    editor.Show()
    Dim item As Func(Of String, ToolStripItem) = Function(name) DirectCast(GetType(GalapagosEditor).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(editor), ToolStripItem)
    ' Stop is pressed after the fifth genome is solved.
    Dim solutions As Integer = 0
    Dim counter As GH_Document.SolutionEndEventHandler = Sub(sender, e)
                                                           solutions += 1
                                                           If solutions = 5 Then item("SolverStop").PerformClick()
                                                         End Sub
    AddHandler m.Document.SolutionEnd, counter
    Try
      Application.DoEvents()
      DirectCast(item("StartSolver"), ToolStripSplitButton).PerformButtonClick()
    Finally
      RemoveHandler m.Document.SolutionEnd, counter
      editor.Close()
    End Try
    ' The genome being solved is finished and the fittest one put back: not a whole generation more.
    Assert.InRange(solutions, 5, 8)
  End Sub

End Class
