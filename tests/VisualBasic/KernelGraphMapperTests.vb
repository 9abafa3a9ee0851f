Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Graphs
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' Part 005: the graph mapper mapping numbers through its graph in a solved document, and the
''' light param recolouring its lights from a gradient preset.
''' </summary>
Public Class KernelGraphMapperTests

  ' The graphs and objects come from the component server, which loads once per process.
  Private Shared ReadOnly s_server As GH_ComponentServer = Grasshopper.Instances.ComponentServer

  Private Shared Function Mapped(ByVal mapper As IGH_Param) As String
    Return String.Join(",", mapper.VolatileData.AllData(False).Select(Function(g) Math.Round(DirectCast(g, GH_Number).Value, 6).ToString(Globalization.CultureInfo.InvariantCulture)))
  End Function

  Private Shared Function Solve(ByVal document As GH_Document, ByVal source As Param_Number, ByVal mapper As EH_GraphMapper) As String
    source.ExpireSolution(False)
    mapper.ExpireSolution(False)
    document.NewSolution(False)
    Return Mapped(mapper)
  End Function

  <Fact>
  Public Sub GraphMapperMapsNumbersThroughItsGraphAndKeepsItWhenSaved()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As New Param_Number()
    For Each value As Double In New Double() {0, 2, 10}
      source.PersistentData.Append(New GH_Number(value))
    Next
    document.AddObject(source, False)
    Dim mapper As EH_GraphMapper = DirectCast(s_server.EmitObject(New Guid("{BC984576-7AA6-491f-A91D-E444C33675A7}")), EH_GraphMapper)
    document.AddObject(mapper, False)
    mapper.AddSource(source)

    ' Without a graph the values pass through.
    Assert.Equal("0,2,10", Solve(document, source, mapper))

    ' A linear graph y = 2x + 0.1 on x 0..10 and y 0..100: 2 -> 0.2 -> 0.5 -> 50.
    Dim linear As GH_LinearGraph = DirectCast(s_server.EmitGraph(New Guid("{71629651-0343-46d7-AC9E-D6041F9FE66B}")), GH_LinearGraph)
    linear.PrepareForUse()
    linear.SetFromParameters(2.0, 0.1)
    mapper.Container = New GH_GraphContainer(linear, 0, 10, 0, 100)
    Assert.Equal("10,50,210", Solve(document, source, mapper))

    ' The default bezier runs straight from (0,0) to (1,1).
    Dim bezier As IGH_Graph = s_server.EmitGraph(New Guid("{7026A6D2-9B94-4314-B6D3-6850EFF942FE}"))
    bezier.PrepareForUse()
    Dim bezierMapper As New EH_GraphMapper()
    document.AddObject(bezierMapper, False)
    bezierMapper.AddSource(source)
    bezierMapper.Container = New GH_GraphContainer(bezier, 0, 10, 0, 1)
    Assert.Equal("0,0.2,1", Solve(document, source, bezierMapper))

    ' Saved and read back, the copy holds the same graph, domain and mapping.
    Dim archive As New GH_IO.Serialization.GH_Archive()
    Assert.True(archive.AppendObject(mapper, "mapper"))
    Dim xml As String = archive.Serialize_Xml()
    Dim reader As New GH_IO.Serialization.GH_Archive()
    Assert.True(reader.Deserialize_Xml(xml))
    Dim copy As New EH_GraphMapper()
    Assert.True(reader.ExtractObject(copy, "mapper"))
    Assert.IsType(Of GH_LinearGraph)(copy.Graph)
    Assert.Equal(100.0, copy.Container.Y1)
    Dim other As New GH_Document() With {.Enabled = True}
    Dim values As New Param_Number()
    values.PersistentData.Append(New GH_Number(5))
    other.AddObject(values, False)
    other.AddObject(copy, False)
    copy.AddSource(values)
    Assert.Equal("110", Solve(other, values, copy))

    ' The state kept for undo of the editor's states gives the graph back too; "null" drops it.
    Dim state As String = mapper.SaveState()
    mapper.LoadState("null")
    Assert.Null(mapper.Container)
    Assert.Equal("0,2,10", Solve(document, source, mapper))
    mapper.LoadState(state)
    Assert.Equal("10,50,210", Solve(document, source, mapper))
  End Sub

  <Fact>
  Public Sub GraphMapperMenuSwitchesGraphTypesAndRestoresTheirSettings()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As New Param_Number()
    source.PersistentData.Append(New GH_Number(0.25))
    document.AddObject(source, False)
    Dim mapper As New EH_GraphMapper()
    document.AddObject(mapper, False)
    mapper.AddSource(source)

    ClickGraphType(mapper, "Linear")
    Dim linear As GH_LinearGraph = Assert.IsType(Of GH_LinearGraph)(mapper.Graph)
    linear.SetFromParameters(2.0, 0.0)
    Assert.Equal("0.5", Solve(document, source, mapper))

    ' Switching away and back brings the edited line back instead of the default one.
    ClickGraphType(mapper, "None")
    Assert.Null(mapper.Graph)
    Assert.Equal("0.25", Solve(document, source, mapper))
    ClickGraphType(mapper, "Linear")
    Assert.NotSame(linear, mapper.Graph)
    Assert.Equal("0.5", Solve(document, source, mapper))
  End Sub

  Private Shared Sub ClickGraphType(ByVal mapper As EH_GraphMapper, ByVal name As String)
    Using menu As New ContextMenuStrip()
      mapper.AppendAdditionalMenuItems(menu)
      Dim types As ToolStripMenuItem = menu.Items.OfType(Of ToolStripMenuItem)().First(Function(item) item.Text = "Graph types")
      types.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(item) item.Text = name).PerformClick()
    End Using
  End Sub

  <Fact>
  Public Sub GraphMapperReportsInvalidNumbersAsAnError()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As New Param_Number()
    source.PersistentData.Append(New GH_Number(0.5))
    document.AddObject(source, False)
    Dim mapper As New EH_GraphMapper()
    document.AddObject(mapper, False)
    mapper.AddSource(source)
    Dim linear As New GH_LinearGraph()
    linear.PrepareForUse()
    ' Grips stacked vertically leave the graph without a slope: every value maps to NaN.
    linear.Grips(1).X = linear.Grips(0).X
    linear.Grips(1).OnGripChanged(False)
    mapper.Container = New GH_GraphContainer(linear)
    Assert.Equal("NaN", Solve(document, source, mapper))
    Assert.Equal(GH_RuntimeMessageLevel.Error, mapper.RuntimeMessageLevel)
    Assert.Contains("Graph generated 1 invalid number.", String.Join(vbLf, mapper.RuntimeMessages(GH_RuntimeMessageLevel.Error)))
  End Sub

  <Fact>
  Public Sub LinearGraphKeepsItsSlopeWhenItsGripsFallOnOnePoint()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As New Param_Number()
    source.PersistentData.Append(New GH_Number(0.25))
    document.AddObject(source, False)
    Dim mapper As New EH_GraphMapper()
    document.AddObject(mapper, False)
    mapper.AddSource(source)
    Dim linear As New GH_LinearGraph()
    linear.PrepareForUse()
    ' y = 1 - x lies square to the default grips (0.25, 0.25) and (0.75, 0.75).
    linear.SetFromParameters(-1.0, 1.0)
    ' A touched grip rebuilds the line from the grips.
    linear.Grips(0).OnGripChanged(False)
    mapper.Container = New GH_GraphContainer(linear)
    Assert.Equal("0.75", Solve(document, source, mapper))
  End Sub

  <Fact>
  Public Sub LightParamColoursItsLightsFromAGradientPreset()
    Dim param As Param_Light = DirectCast(s_server.EmitObject(New Guid("{8b7fc1e5-fbab-44e0-99e5-48e9804a1a80}")), Param_Light)
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(param, False)

    ' With no lights the preset gives an error and changes nothing.
    ClickFirstPreset(param)
    Assert.Contains("No lights are selected", param.RuntimeMessages(GH_RuntimeMessageLevel.Error))

    For i As Integer = 0 To 2
      param.PersistentData.Append(New GH_Light(New Rhino.Geometry.Light()))
    Next
    ClickFirstPreset(param)
    ' The first preset is the grey scale: white, mid grey, black along the lights.
    Dim lights As List(Of Light) = param.PersistentData.AllData(False).Select(Function(g) DirectCast(g, GH_Light).Value).ToList()
    Assert.Equal(Drawing.Color.FromArgb(255, 255, 255, 255).ToArgb(), lights(0).Diffuse.ToArgb())
    Assert.Equal(Drawing.Color.FromArgb(255, 0, 0, 0).ToArgb(), lights(2).Diffuse.ToArgb())
    Assert.Equal(lights(1).Diffuse.ToArgb(), lights(1).Ambient.ToArgb())
    Assert.InRange(lights(1).Diffuse.R, 100, 155)
  End Sub

  Private Shared Sub ClickFirstPreset(ByVal param As Param_Light)
    Using menu As New ContextMenuStrip()
      param.AppendAdditionalMenuItems(menu)
      Dim presets As ToolStripMenuItem = menu.Items.OfType(Of ToolStripMenuItem)().First(Function(item) item.Text = "Presets")
      presets.DropDownItems(0).PerformClick()
    End Using
  End Sub

End Class
