Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The legacy Sweep1 of part 033 (LegacyScriptComponents.gha), loaded by the component server from
''' the folder of Grasshopper.dll, placed in a document with its rail and sections wired, and solved.
''' </summary>
Public Class LegacyScriptComponentsTests

  Private Const Sweep1 As String = "{CF2799CC-C200-4424-AA53-EDD97A551470}"

  Private Shared Function Solve(ByVal ParamArray inputs As Object()) As IGH_Component
    Dim document As New GH_Document() With {.Enabled = True}
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(Sweep1)), IGH_Component)
    Assert.NotNull(component)
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      Dim source As New Parameters.Param_GenericObject()
      source.SetPersistentData(DirectCast(inputs(i), Object()))
      document.AddObject(source, False)
      component.Params.Input(i).AddSource(source)
    Next
    document.NewSolution(False)
    Return component
  End Function

  <Fact>
  Public Sub Sweep1CarriesTheSectionsAlongTheRail()
    ' A unit circle swept up a rail of length 10 gives a tube from z 0 to 10 of about 2 pi * 10.
    Dim rail As New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 0, 10)))
    Dim section As New GH_Curve(New ArcCurve(New Circle(Plane.WorldXY, 1.0)))
    Dim sweep As IGH_Component = Solve(New Object() {rail}, New Object() {section})
    Assert.Empty(sweep.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Dim brep As Brep = CType(sweep.Params.Output(0).VolatileData.AllData(True).Single().ScriptVariable(), Brep)
    Dim box As BoundingBox = brep.GetBoundingBox(True)
    Assert.Equal(0.0, box.Min.Z, 9) : Assert.Equal(10.0, box.Max.Z, 9)
    Assert.Equal(1.0, box.Max.X, 6)
    Assert.InRange(brep.GetArea(), 62.0, 2 * Math.PI * 10)
    ' No sections connected: quietly nothing.
    Dim empty As IGH_Component = Solve(New Object() {rail}, New Object() {})
    Assert.Empty(empty.Params.Output(0).VolatileData.AllData(True))
    Assert.Empty(empty.RuntimeMessages(GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub Sweep1WarnsWhenNoSectionCanBeUsed()
    ' The only section refers to an object the host document does not hold.
    Dim rail As New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 0, 10)))
    Dim sweep As IGH_Component = Solve(New Object() {rail}, New Object() {New GH_Curve(Guid.NewGuid())})
    Dim warnings As String = String.Join("|", sweep.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    Assert.Contains("Section curve geometry failed to load or is invalid", warnings)
    Assert.Contains("Insufficient section curves could be constructed", warnings)
    Assert.Empty(sweep.Params.Output(0).VolatileData.AllData(True))
  End Sub

End Class
