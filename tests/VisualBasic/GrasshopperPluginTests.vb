Imports System.IO
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' The start chain (parts 013 and 005): the host loads the plug-in, and the scripted command
''' -Grasshopper opens documents in the editor and switches the solver.
''' </summary>
Public Class GrasshopperPluginTests

  <Fact>
  Public Sub ScriptedCommandOpensADocumentAndSwitchesTheSolver()
    Dim registry As New Host.CommandRegistry()
    Dim log As New StringWriter()
    registry.LoadAssembly(GetType(GrasshopperPlugin.GrasshopperPlugin).Assembly, log)
    Assert.Contains("GrasshopperPlugin.GrasshopperPlugin (GrasshopperPlugin): Success", log.ToString())

    Dim document As New GH_Document()
    Dim number As New Param_Number()
    number.PersistentData.Append(New GH_Number(4.25))
    document.AddObject(number, False)
    Dim file As String = Path.Combine(Path.GetTempPath(), "plugin_" & Guid.NewGuid().ToString("N") & ".gh")
    Assert.True(New GH_DocumentIO(document).Save(file))
    Try
      Assert.True(registry.RunLine("-Grasshopper Document Open " & file))
      Assert.NotNull(Grasshopper.Instances.DocumentEditor)
      Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = Grasshopper.Instances.ActiveCanvas
      Assert.True(canvas.IsDocument)
      Assert.Equal(file, canvas.Document.FilePath)
      Dim opened As Param_Number = DirectCast(canvas.Document.FindObject(number.InstanceGuid, True), Param_Number)
      Assert.Equal(4.25, opened.PersistentData.FirstItem.Value)

      Assert.True(registry.RunLine("-Grasshopper Solver Disable"))
      Assert.False(GH_Document.EnableSolutions)
      Assert.True(registry.RunLine("-Grasshopper Solver Toggle"))
      Assert.True(GH_Document.EnableSolutions)

      Assert.True(registry.RunLine("-Grasshopper Document CloseAll Window Hide"))
      Assert.False(canvas.IsDocument)
    Finally
      GH_Document.EnableSolutions = True
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub
End Class
