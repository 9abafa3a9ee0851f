Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

''' <summary>
''' The script components of part 009 (ScriptComponents.gha): the Python component runs the code of
''' its input through the script runtime and gives the script's variable i.
''' </summary>
Public Class ScriptComponentsTests


  <Fact>
  Public Sub PythonComponentRunsItsCode()
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{5A144BC3-1C2C-469e-A3A9-0C3C5B68C2C6}")), IGH_Component)
    Assert.NotNull(component)
    ' The editor enables a document when it shows it; only an enabled document solves.
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(component, False)
    DirectCast(component.Params.Input(0), Parameters.Param_String).PersistentData.Append(New GH_String("i = 6 * 7"))
    document.NewSolution(False)
    Assert.Equal(42, CInt(component.Params.Output(0).VolatileData.AllData(True).Single().ScriptVariable()))
  End Sub

  <Fact>
  Public Sub PythonComponentGivesNoResultForCodeThatFailsOrIsMissing()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{5A144BC3-1C2C-469e-A3A9-0C3C5B68C2C6}")), IGH_Component)
    document.AddObject(component, False)
    Dim code As Parameters.Param_String = DirectCast(component.Params.Input(0), Parameters.Param_String)
    ' Code that raises, and code that never sets i: no result, and the solution goes on.
    For Each text As String In {"i = 1 / 0", "j = 5"}
      code.PersistentData.Clear()
      code.PersistentData.Append(New GH_String(text))
      code.ExpireSolution(False)
      document.NewSolution(False)
      Assert.Empty(component.Params.Output(0).VolatileData.AllData(True))
      Assert.Empty(component.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Next
    ' No code at all: the input says so and nothing runs.
    code.PersistentData.Clear()
    code.ExpireSolution(False)
    document.NewSolution(False)
    Assert.Empty(component.Params.Output(0).VolatileData.AllData(True))
    Assert.Contains("Input parameter C failed to collect data", code.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
  End Sub

  <Fact>
  Public Sub PythonComponentMakesHostGeometry()
    ' The script imports a host API namespace, whose module is among the names the script mentions.
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{5A144BC3-1C2C-469e-A3A9-0C3C5B68C2C6}")), IGH_Component)
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(component, False)
    DirectCast(component.Params.Input(0), Parameters.Param_String).PersistentData.Append(New GH_String("import Rhino.Geometry as rg" & vbLf & "i = rg.Point3d(1, 2, 3)"))
    document.NewSolution(False)
    Assert.Equal(New Rhino.Geometry.Point3d(1, 2, 3), DirectCast(component.Params.Output(0).VolatileData.AllData(True).Single().ScriptVariable(), Rhino.Geometry.Point3d))
  End Sub
End Class
