Imports System.Reflection
Imports System.Windows.Forms
Imports Galapagos.Solvers
Imports GalapagosComponents
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

''' <summary>
''' The evolutionary solver of parts 007 and 036: a number slider (gene) and the result of an
''' expression of it (fitness) are wired into the Galapagos object, the solver runs on the document
''' and leaves the slider at the fittest value.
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

  <Fact>
  Public Sub AnnealingFindsTheMinimumWhenTheTargetIsLow()
    ' Minimising |x - 3| through the annealing solver and the fitness delegate.
    Dim m As New Model("abs(x-3)")
    m.Galapagos.Settings.Target = Double.NegativeInfinity
    Dim genes As New GalapagosFitnessDelegate()
    genes.AddGene(m.Slider)
    genes.PhenoType = m.Fitness
    Dim solver As New Annealing.GP_Solver(m.Galapagos.Settings, AddressOf genes.ComputeFitness, Function() False)
    solver.RunTrack(genes.CreateGenome())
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

End Class
