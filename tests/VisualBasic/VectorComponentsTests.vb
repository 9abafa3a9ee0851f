Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The vector components of part 018 (VectorComponents.gha and, for its C# files,
''' VectorComponents.CSharp.gha): each is placed in a document, given its inputs as stored values
''' and solved.
''' </summary>
Public Class VectorComponentsTests


  ''' <summary>
  ''' Each call builds its own enabled document, so no state carries over between calls. Inputs are
  ''' matched to component inputs by position. Nothing leaves that input as the component made it.
  ''' An Object() array becomes the input's list of values, and any other value becomes a one-item
  ''' list.
  ''' </summary>
  Private Shared Function Solve(ByVal id As String, ParamArray inputs As Object()) As IGH_Component
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      If inputs(i) Is Nothing Then Continue For
      ' The parameter is held as Object, so PersistentData and SetPersistentData are bound at run
      ' time on whatever parameter type that input has. Raw values such as Vector3d, Double or
      ' Integer can therefore be passed without wrapping them.
      Dim param As Object = component.Params.Input(i)
      ' Clearing first drops any default the input holds, so the solution sees only the values
      ' passed here.
      param.PersistentData.Clear()
      If TypeOf inputs(i) Is Object() Then
        param.SetPersistentData(DirectCast(inputs(i), Object()))
      Else
        param.SetPersistentData(New Object() {inputs(i)})
      End If
    Next
    ' The document is solved once, after all inputs are set; outputs are read from volatile data
    ' afterwards.
    document.NewSolution(False)
    Return component
  End Function

  ''' <summary>
  ''' AllData(True) flattens every branch of the output tree, skipping nulls. ScriptVariable unwraps
  ''' each goo to its plain value, so tests compare against Double, Integer or Point3d. For example,
  ''' a number output of 1 compares equal to 1.0.
  ''' </summary>
  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  <Fact>
  Public Sub VectorsAreDecomposed()
    ' The three outputs carry the x, y and z parts in order.
    Dim c As IGH_Component = Solve("{A50FCD4A-CF42-4c3f-8616-022761E6CC93}", New Vector3d(1, -2, 3.5))
    Assert.Equal(New Object() {1.0}, Values(c, 0).ToArray())
    Assert.Equal(New Object() {-2.0}, Values(c, 1).ToArray())
    Assert.Equal(New Object() {3.5}, Values(c, 2).ToArray())
  End Sub

  <Fact>
  Public Sub PointsArePulledToTheClosestGeometryAndSorted()
    Dim line As New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0))
    ' From (2, 1, 0), the line is 1 away at (2, 0, 0), and the point (5, 5, 0) is 5 away. The
    ' closest pull is therefore the line: geometry index 1, distance 1.
    Dim pull As IGH_Component = Solve("{902289DA-28DC-454B-98D4-B8F8AA234516}", New Point3d(2, 1, 0), New Object() {New Point3d(5, 5, 0), line})
    Assert.Equal(New Object() {New Point3d(2, 0, 0)}, Values(pull, 0).ToArray())
    Assert.Equal(1.0, CDbl(Values(pull, 1).Single()), 9)
    Assert.Equal(New Object() {1}, Values(pull, 2).ToArray())

    ' Sorted by x, then y, then z; the index map gives each point's place in the input.
    Dim sort As IGH_Component = Solve("{4E86BA36-05E2-4cc0-A0F5-3AD57C91F04E}", CObj(New Object() {New Point3d(3, 0, 0), New Point3d(1, 5, 0), New Point3d(1, 2, 0)}))
    ' Both points with x = 1 come first, ordered by y (2 before 5). Their input places give the
    ' index map 2, 1, 0.
    Assert.Equal(New Object() {New Point3d(1, 2, 0), New Point3d(1, 5, 0), New Point3d(3, 0, 0)}, Values(sort, 0).ToArray())
    Assert.Equal(New Object() {2, 1, 0}, Values(sort, 1).ToArray())
  End Sub

  <Fact>
  Public Sub GridsSpreadPointsOverASphere()
    ' Inputs are centre (1, 1, 1), radius 2 and count 6. Every point must sit exactly 2 from the
    ' centre, and every normal must be unit length.
    Dim cloud As IGH_Component = Solve("{FD68754E-6C60-44b2-9927-0A58146E0250}", New Point3d(1, 1, 1), 2.0, 6)
    Dim points As List(Of Object) = Values(cloud, 0)
    Dim normals As List(Of Object) = Values(cloud, 1)
    Assert.Equal(6, points.Count)
    For i As Integer = 0 To 5
      Dim p As Point3d = CType(points(i), Point3d)
      Assert.Equal(2.0, p.DistanceTo(New Point3d(1, 1, 1)), 9)
      Dim n As Vector3d = CType(normals(i), Vector3d)
      Assert.Equal(1.0, n.Length, 9)
    Next
    ' A single particle has nothing to spread against.
    Dim lone As IGH_Component = Solve("{FD68754E-6C60-44b2-9927-0A58146E0250}", New Point3d(0, 0, 0), 2.0, 1)
    ' A count of 1 gives an error and an empty output.
    Assert.Empty(Values(lone, 0))
    Assert.Contains("at least 2 particles", String.Join("|", lone.RuntimeMessages(GH_RuntimeMessageLevel.Error)))
  End Sub

  <Fact>
  Public Sub ClosestPointsAreFoundAndPointsSortedAlongACurve()
    ' The two cloud points nearest to the origin, nearest first, with their cloud indices.
    Dim cloud As Object() = {New Point3d(5, 0, 0), New Point3d(1, 0, 0), New Point3d(3, 0, 0), New Point3d(-2, 0, 0)}
    ' Distances to the origin are 5, 1, 3 and 2. The two nearest are index 1 (distance 1) and
    ' index 3 (distance 2).
    Dim cp As IGH_Component = Solve("{446014C4-C11C-45a7-8839-C45DC60950D6}", Point3d.Origin, CObj(cloud), 2)
    Assert.Equal(New Object() {New Point3d(1, 0, 0), New Point3d(-2, 0, 0)}, Values(cp, 0).ToArray())
    Assert.Equal(New Object() {1, 3}, Values(cp, 1).ToArray())
    Assert.Equal(New Object() {1.0, 2.0}, Values(cp, 2).ToArray())
    ' A count of 0 is refused with an error and gives no points.
    Dim none As IGH_Component = Solve("{446014C4-C11C-45a7-8839-C45DC60950D6}", Point3d.Origin, CObj(cloud), 0)
    Assert.Empty(Values(none, 0))
    Assert.Contains("Count must be a positive integer", KernelTests.Messages(none, GH_RuntimeMessageLevel.Error))

    ' Sorted from the curve's start: this line runs from x = 10 back to x = 0.
    Dim pts As Object() = {New Point3d(1, 1, 0), New Point3d(8, -1, 0), New Point3d(4, 0, 0)}
    ' Parameters along this line grow as x falls. (8, -1, 0) projects 2 from the start, (4, 0, 0)
    ' 6, and (1, 1, 0) 9, so the order is 1, 2, 0.
    Dim along As IGH_Component = Solve("{59AAEBF8-6654-46b7-8386-89223C773978}", CObj(pts), New LineCurve(New Point3d(10, 0, 0), Point3d.Origin))
    Assert.Equal(New Object() {pts(1), pts(2), pts(0)}, Values(along, 0).ToArray())
    Assert.Equal(New Object() {1, 2, 0}, Values(along, 1).ToArray())
  End Sub

  <Fact>
  Public Sub PullPointGivesEveryPullOnceClosestOnlyIsOff()
    ' The component menu's Closest Only turns the outputs into one item per geometry.
    Dim geometry As Object() = {New Point3d(5, 5, 0), New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0))}
    Dim pull As IGH_Component = Solve("{902289DA-28DC-454B-98D4-B8F8AA234516}", New Point3d(2, 1, 0), CObj(geometry))
    Dim menu As New ContextMenuStrip()
    pull.AppendMenuItems(menu)
    Dim closest As ToolStripMenuItem = menu.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = "Closest Only")
    ' Closest Only starts checked. Clicking it turns it off and sets the component message to All.
    Assert.True(closest.Checked)
    closest.PerformClick()
    Assert.Equal("All", pull.Message)
    ' With every pull kept, each geometry gives one item in input order. The point stays at (5, 5,
    ' 0) with distance 5, and the line gives (2, 0, 0).
    Assert.Equal(New Object() {New Point3d(5, 5, 0), New Point3d(2, 0, 0)}, Values(pull, 0).ToArray())
    Assert.Equal(5.0, CDbl(Values(pull, 1)(0)), 9)
    Assert.Equal(New Object() {0, 1}, Values(pull, 2).ToArray())
    ' The mode is saved with the component and read back into a new one.
    Dim archive As New GH_IO.Serialization.GH_Archive()
    ' The copy is emitted fresh with default settings, so reading All back and getting list access
    ' on its output can only come from the archive.
    archive.AppendObject(pull, "pull")
    Dim copy As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(pull.ComponentGuid), IGH_Component)
    archive.ExtractObject(copy, "pull")
    Assert.Equal("All", copy.Message)
    Assert.Equal(GH_ParamAccess.list, copy.Params.Output(0).Access)

    ' The older Pull Point of saved files takes the choice as its third input.
    Dim old As IGH_Component = Solve("{CF3A0865-4882-46bd-91A1-D512ACF95BE4}", New Point3d(2, 1, 0), CObj(geometry), False)
    ' Passing False as the third input gives the same two pulls as the newer component with
    ' Closest Only off.
    Assert.Equal(New Object() {New Point3d(5, 5, 0), New Point3d(2, 0, 0)}, Values(old, 0).ToArray())
  End Sub

  <Fact>
  Public Sub GridsFillALineABoxAndAGuide()
    ' With no randomness each new point bisects the widest gap.
    Dim line As New Line(Point3d.Origin, New Point3d(10, 0, 0))
    ' Inputs are the 10-unit line, count 5, spread 0 and seed 1. The asserted x values are evenly
    ' spaced at 2.5, ends included.
    Dim rnd As IGH_Component = Solve("{DFA49FFC-EA8D-4865-B065-73D1B4765DD4}", line, 5, 0.0, 1)
    Assert.Equal(New Double() {0, 2.5, 5, 7.5, 10}, Values(rnd, 0).Select(Function(p) CType(p, Point3d).X).ToArray())

    ' New points in the region keep away from the given ones.
    Dim region As New Box(Plane.WorldXY, New Interval(0, 10), New Interval(0, 10), New Interval(0, 2))
    Dim given As New Point3d(5, 5, 1)
    ' Inputs are a 10 x 10 x 2 region, count 6, seed 1 and one given point. Every new point must
    ' lie inside the box and more than 1 from (5, 5, 1).
    Dim pop As IGH_Component = Solve("{1C7910B5-F4D0-470a-B956-7EA8564C728A}", region, 6, 1, given)
    Dim population As List(Of Point3d) = Values(pop, 0).Cast(Of Point3d)().ToList()
    Assert.Equal(6, population.Count)
    Assert.All(population, Sub(p) Assert.True(region.Contains(p)))
    Assert.All(population, Sub(p) Assert.True(p.DistanceTo(given) > 1.0))

    ' A freeform cloud on a curve lies on it, spread along it.
    Dim ff As IGH_Component = Solve("{F08233F1-9772-4514-8965-BDE4948503DF}", New LineCurve(line), 4)
    ' The x values are sorted here, so spacing is checked regardless of output order. Four points
    ' on a 10-unit line with every gap above 2 shows they are spread.
    Dim xs As List(Of Double) = Values(ff, 0).Select(Function(p) CType(p, Point3d).X).OrderBy(Function(x) x).ToList()
    Assert.Equal(4, xs.Count)
    Assert.All(Values(ff, 0), Sub(p) Assert.Equal(0.0, CType(p, Point3d).Y, 9))
    For i As Integer = 1 To 3
      Assert.True(xs(i) - xs(i - 1) > 2.0)
    Next
  End Sub

  <Fact>
  Public Sub BadPointAndGridInputsAreReported()
    ' The first input is left unset. A count of 1 and a spread of 1.5 both warn, yet two points
    ' still come out.
    Dim rnd As IGH_Component = Solve("{DFA49FFC-EA8D-4865-B065-73D1B4765DD4}", Nothing, 1, 1.5)
    Assert.Contains("Count must be 2 or higher", KernelTests.Messages(rnd, GH_RuntimeMessageLevel.Warning))
    Assert.Contains("Spread must be a value between 0.0 and 1.0", KernelTests.Messages(rnd, GH_RuntimeMessageLevel.Warning))
    Assert.Equal(2, Values(rnd, 0).Count)

    ' A negative count is an error, not a warning.
    Dim pop As IGH_Component = Solve("{1C7910B5-F4D0-470a-B956-7EA8564C728A}", Nothing, -1)
    Assert.Contains("Count must be a positive value", KernelTests.Messages(pop, GH_RuntimeMessageLevel.Error))

    ' A point cannot serve as a guide. A curve guide with only one particle is refused, as with
    ' the sphere cloud.
    Dim ff As IGH_Component = Solve("{F08233F1-9772-4514-8965-BDE4948503DF}", New Point3d(1, 2, 3), 4)
    Assert.Contains("Could not convert guide to a curve, brep or mesh", KernelTests.Messages(ff, GH_RuntimeMessageLevel.Error))
    ff = Solve("{F08233F1-9772-4514-8965-BDE4948503DF}", New LineCurve(Point3d.Origin, New Point3d(1, 0, 0)), 1)
    Assert.Contains("at least 2 particles", KernelTests.Messages(ff, GH_RuntimeMessageLevel.Error))

    ' Cloud Display wants a positive size and a colour for each point (or one for all).
    Dim two As Object() = {Point3d.Origin, New Point3d(1, 0, 0)}
    ' Size 0 warns. Three colours for two points warn, while one colour for both with size 1 gives
    ' no warning.
    Dim cloud As IGH_Component = Solve("{059B72B0-9BB3-4542-A805-2DCD27493164}", CObj(two), Color.Red, 0.0)
    Assert.Contains("Size must be a positive number", KernelTests.Messages(cloud, GH_RuntimeMessageLevel.Warning))
    cloud = Solve("{059B72B0-9BB3-4542-A805-2DCD27493164}", CObj(two), CObj(New Object() {Color.Red, Color.Green, Color.Blue}), 1.0)
    Assert.Contains("equal amounts of colours and points", KernelTests.Messages(cloud, GH_RuntimeMessageLevel.Warning))
    cloud = Solve("{059B72B0-9BB3-4542-A805-2DCD27493164}", CObj(two), Color.Red, 1.0)
    Assert.Empty(cloud.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
  End Sub

  <Fact>
  Public Sub BothLibrariesFillTheVectorTab()
    Dim server = Grasshopper.Instances.ComponentServer
    ' The file name of the loaded assembly shows which of the two libraries supplies each
    ' component.
    Assert.Equal("VectorComponents.gha", IO.Path.GetFileName(server.FindAssemblyByObject(New Guid("{A50FCD4A-CF42-4c3f-8616-022761E6CC93}")).Location))
    Assert.Equal("VectorComponents.CSharp.gha", IO.Path.GetFileName(server.FindAssemblyByObject(New Guid("{F08233F1-9772-4514-8965-BDE4948503DF}")).Location))
    Using ribbon As New Grasshopper.GUI.Ribbon.GH_Ribbon()
      ' PopulateRibbon fills the tabs. The items lambda picks one panel of the Vector tab by name
      ' and returns the GUIDs of its proxies. Single throws if the tab or panel is missing or
      ' appears twice.
      ribbon.PopulateRibbon()
      Dim items As Func(Of String, Guid()) = Function(panel) ribbon.Tabs.Single(Function(t) t.NameFull = "Vector").Panels.Single(Function(p) p.Name = panel).AllItems.Select(Function(i) i.Proxy.Guid).ToArray()
      Assert.Contains(New Guid("{A50FCD4A-CF42-4c3f-8616-022761E6CC93}"), items("Vector"))
      Assert.Contains(New Guid("{902289DA-28DC-454B-98D4-B8F8AA234516}"), items("Point"))
      Assert.Contains(New Guid("{446014C4-C11C-45a7-8839-C45DC60950D6}"), items("Point"))
      Assert.Contains(New Guid("{FD68754E-6C60-44b2-9927-0A58146E0250}"), items("Grids"))
      Assert.Contains(New Guid("{F08233F1-9772-4514-8965-BDE4948503DF}"), items("Grids"))
      ' Hidden components (older copies, Random Points 1D) stay out.
      Assert.DoesNotContain(New Guid("{DFA49FFC-EA8D-4865-B065-73D1B4765DD4}"), items("Grids"))
      ' The older Pull Point is likewise absent from the Point panel.
      Assert.DoesNotContain(New Guid("{CF3A0865-4882-46bd-91A1-D512ACF95BE4}"), items("Point"))
    End Using
  End Sub

End Class
