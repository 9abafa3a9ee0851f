Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>
''' Kernel special objects of part 005 solved in documents: clusters, the param viewer, the path
''' mapper, and the dialog that describes a new user object.
''' </summary>
Public Class KernelSpecialTests

  ''' <summary>
  ''' Builds a number param whose persistent data holds the given values in order on one branch,
  ''' then adds it to the document so it takes part in solutions. With no values the param starts
  ''' empty, and callers append their own items with explicit paths.
  ''' </summary>
  Private Shared Function NumberSource(ByVal document As GH_Document, ParamArray values As Double()) As Param_Number
    Dim source As New Param_Number()
    For Each value As Double In values
      source.PersistentData.Append(New GH_Number(value))
    Next
    document.AddObject(source, False)
    Return source
  End Function

  <Fact>
  Public Sub ClusterWrapsADocumentAndSolvesIt()
    ' Inside: input hook -> graft -> output hook.
    Dim inner As New GH_Document()
    Dim graft As New GH_GraftTreeComponent()
    inner.AddObject(graft, False)
    ' The hooks wrap the graft's own input and output params, so the cluster built below maps its
    ' single input and its single output straight onto them.
    inner.AddObject(New GH_ClusterInputHook(graft.Params.Input(0)), False)
    inner.AddObject(New GH_ClusterOutputHook(graft.Params.Output(0)), False)

    Dim cluster As New GH_Cluster_OBSOLETE()
    ' CreateFromDocument turns the inner document's one input hook and one output hook into the
    ' cluster's params, which is why exactly one of each is expected.
    Assert.True(cluster.CreateFromDocument(inner))
    Assert.Equal(1, cluster.Params.Input.Count)
    Assert.Equal(1, cluster.Params.Output.Count)

    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As Param_Number = NumberSource(document, 1, 2)
    document.AddObject(cluster, False)
    ' The wire is added only after the cluster is in the outer document, and one NewSolution then
    ' carries the source values through the inner document.
    cluster.Params.Input(0).AddSource(source)
    document.NewSolution(False)

    ' The two numbers went through the inner graft: one branch each.
    Dim result As IGH_Structure = cluster.Params.Output(0).VolatileData
    ' The source holds both values on branch {0}, and the inner graft gives each item its own
    ' branch beneath it, so 1 and 2 end up on {0:0} and {0:1}.
    Assert.Equal("{0:0} {0:1}", String.Join(" ", result.Paths.Select(Function(p) p.ToString())))
    Assert.Equal("1,2", String.Join(",", result.AllData(True).Select(Function(g) g.ToString())))
  End Sub

  <Fact>
  Public Sub ClusterMadeFromADocumentWithAutomaticHooksSolvesAndReopens()
    ' As the editor clusters a selection: the copied objects get hooks for their open ends.
    Dim inner As New GH_Document()
    Dim graft As New GH_GraftTreeComponent()
    inner.AddObject(graft, False)
    ' The graft's unconnected input and output get hooks here, and SetInternalDocument then builds
    ' the cluster's params from those hooks, giving one input and one output.
    inner.CreateAutomaticClusterHooks()
    Dim cluster As New GH_Cluster()
    cluster.SetInternalDocument(inner)
    Assert.Equal(1, cluster.Params.Input.Count)
    Assert.Equal(1, cluster.Params.Output.Count)

    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As Param_Number = NumberSource(document, 1, 2)
    document.AddObject(cluster, False)
    cluster.Params.Input(0).AddSource(source)
    document.NewSolution(False)
    Assert.Equal("{0:0} {0:1}", String.Join(" ", cluster.Params.Output(0).VolatileData.Paths.Select(Function(p) p.ToString())))

    ' Saved and read back, the cluster keeps its document, its wires and its result.
    Dim archive As New GH_IO.Serialization.GH_Archive()
    ' AppendObject writes the cluster together with its inner document, and ExtractObject reads it
    ' into a fresh GH_Cluster. The matching input InstanceGuid shows that the restored input keeps
    ' its identity, so wires can find it again.
    archive.AppendObject(cluster, "cluster")
    Dim copy As New GH_Cluster()
    archive.ExtractObject(copy, "cluster")
    Assert.Equal(cluster.Params.Input(0).InstanceGuid, copy.Params.Input(0).InstanceGuid)
    Dim other As New GH_Document() With {.Enabled = True}
    ' The copy is solved in a new document with three values, so the inner graft gives three
    ' branches with one item each.
    Dim values As Param_Number = NumberSource(other, 5, 6, 7)
    other.AddObject(copy, False)
    copy.Params.Input(0).AddSource(values)
    other.NewSolution(False)
    Assert.Equal("5,6,7", String.Join(",", copy.Params.Output(0).VolatileData.AllData(True).Select(Function(g) g.ToString())))
    Assert.Equal(3, copy.Params.Output(0).VolatileData.PathCount)
  End Sub

  <Fact>
  Public Sub ParamViewerGivesThePathsOfItsSource()
    Dim document As New GH_Document() With {.Enabled = True}
    ' This source starts empty; the two items below are appended with explicit two-element paths,
    ' which gives the viewer paths to report.
    Dim source As Param_Number = NumberSource(document)
    source.PersistentData.Append(New GH_Number(1), New GH_Path(0, 0))
    source.PersistentData.Append(New GH_Number(2), New GH_Path(0, 1))
    Dim viewer As New GH_ParamViewer()
    viewer.CreateAttributes()
    document.AddObject(viewer, False)
    viewer.AddSource(source)
    ' A viewer keeps one source: a second one replaces the first.
    Dim other As Param_Number = NumberSource(document, 5)
    viewer.AddSource(other)
    Assert.Same(other, viewer.Sources.Single())
    ' Adding the first source again leaves it as the viewer's only source, so the solution reads
    ' the pathed data rather than the single value 5.
    viewer.AddSource(source)
    document.NewSolution(False)
    ' The viewer's output items are the source's paths, not its numbers, so the paths {0:0} and
    ' {0:1} show up as the data.
    Assert.Equal("{0:0} {0:1}", String.Join(" ", viewer.VolatileData.AllData(True).Select(Function(g) g.ToString())))
    viewer.DisplayGraph = True
    ' The expire makes the next solution run the viewer again with the graph switched on, and that
    ' run fills GraphicTree.
    viewer.ExpireSolution(False)
    document.NewSolution(False)
    ' With the graph on, the viewer grows a tree of the paths: one root with two leaves.
    Assert.Equal(2, viewer.GraphicTree.LongestPathLength)
  End Sub

  <Fact>
  Public Sub PathMapperMapsATree()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As Param_Number = NumberSource(document)
    ' Two items share {3;0} and one sits alone on {4;1}, so the mapping has a two-item branch to
    ' reverse and a one-item branch that reversing leaves as it is.
    source.PersistentData.Append(New GH_Number(1), New GH_Path(3, 0))
    source.PersistentData.Append(New GH_Number(2), New GH_Path(3, 0))
    source.PersistentData.Append(New GH_Number(3), New GH_Path(4, 1))
    Dim mapper As New GH_PathMapper()
    document.AddObject(mapper, False)
    mapper.AddSource(source)
    ' Swap the two path elements and reverse the items of each branch.
    mapper.Lexers.Add(New GH_LexerCombo("{A;B}(i)", "{B;A}(item_count - 1 - i)"))
    ' In the pattern, A and B bind to the two path elements and i to the item index. For {3;0},
    ' A=3 and B=0, so the target path is {0;3}, and with item_count 2 the index i=0 maps to 1,
    ' putting the items in the order 2,1. {4;1} becomes {1;4}.
    document.NewSolution(False)

    Dim tree As IGH_Structure = mapper.VolatileData
    ' The output lists {0;3} before {1;4}, and AllData walks the branches in that order, giving
    ' 2,1,3.
    Assert.Equal("{0:3} {1:4}", String.Join(" ", tree.Paths.Select(Function(p) p.ToString())))
    Assert.Equal("2,1,3", String.Join(",", tree.AllData(True).Select(Function(g) g.ToString())))
  End Sub

  <Fact>
  Public Sub ValueTrackerTakesItsLimitsFromTheNumbersBesideAnEmptyItem()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As Param_Number = NumberSource(document, 4, 9)
    ' A null item is appended after 4 and 9. The recorded limits still come out as 4 and 9, so the
    ' empty item adds no value to the range.
    source.PersistentData.Append(Nothing)
    Dim tracker As New GH_ValueTracker()
    document.AddObject(tracker, False)
    tracker.AddSource(source)
    document.NewSolution(False)
    Assert.Equal(4.0, tracker.Recording.MinimumValue)
    Assert.Equal(9.0, tracker.Recording.MaximumValue)
  End Sub

  <Fact>
  Public Sub LegendPreviewBoxHoldsItsRectangle()
    Dim legend As New GH_LegendData() With {.Type = GH_LegendType.DiscreteHorizontal, .Bounds3D = New Rectangle3d(Plane.WorldXY, 10, 2)}
    legend.Names.AddRange({"low", "high"})
    legend.Colours.AddRange({Color.Blue, Color.Red})
    ' Bounds3D is a 10 by 2 rectangle on WorldXY, so once the legend has names and colours its
    ' clipping box runs from the origin to (10,2,0).
    Assert.Equal(New Point3d(10, 2, 0), legend.ClippingBox.Max)
    ' A legend without names shows nothing, so it has no box.
    Dim empty As New GH_LegendData() With {.Type = GH_LegendType.SmoothVertical, .Bounds3D = New Rectangle3d(Plane.WorldXY, 10, 2)}
    Assert.False(empty.ClippingBox.IsValid)
  End Sub

  <Fact>
  Public Sub SketchKeepsItsStrokesAndStyleThroughTheArchiveAndItsDialog()
    Dim sketch As New GH_Markup()
    sketch.CreateAttributes()
    Dim stroke As New Polyline()
    stroke.Add(0, 0, 0)
    stroke.Add(10, 5, 0)
    stroke.Add(20, 0, 0)
    sketch.Marks.Add(stroke)
    ' The cast is needed because the stroke style lives on the markup attributes' Properties,
    ' which both the dialog and the asserts read.
    Dim atts = DirectCast(sketch.Attributes, GH_MarkupAttributes)

    ' The attributes dialog edits a copy of the style; cancelling gives the old style back.
    Using dialog As New GH_MarkupAttributesDialog()
      dialog.ReadAttributes(atts)
      ' ModifiedProperties hands out a style value that is edited and then assigned back, and only
      ' WriteAttributes applies it to the attributes.
      Dim edited As GH_MarkupProperties = dialog.ModifiedProperties
      Dim oldWidth As Single = edited.Width
      edited.Width = oldWidth + 3
      edited.Colour = Color.Red
      dialog.ModifiedProperties = edited
      dialog.WriteAttributes(atts)
      Assert.Equal(oldWidth + 3, atts.Properties.Width)
      ' UndoAttributes restores the style that ReadAttributes loaded, so the width goes back to
      ' oldWidth.
      dialog.UndoAttributes(atts)
      Assert.Equal(oldWidth, atts.Properties.Width)
      ' Writing once more applies the edited style again, so the red colour is what the archive
      ' round trip below has to keep.
      dialog.WriteAttributes(atts)
    End Using

    Dim archive As New GH_IO.Serialization.GH_Archive()
    archive.AppendObject(sketch, "sketch")
    Dim copy As New GH_Markup()
    ' Attributes are created before ExtractObject so that the cast to GH_MarkupAttributes in the
    ' last assert has an object to read the stored style from.
    copy.CreateAttributes()
    archive.ExtractObject(copy, "sketch")
    Assert.Equal(1, copy.Marks.Count)
    ' The middle vertex of the single stroke comes back unchanged at (10,5,0).
    Assert.Equal(New Point3d(10, 5, 0), copy.Marks(0)(1))
    Assert.Equal(Color.Red.ToArgb(), DirectCast(copy.Attributes, GH_MarkupAttributes).Properties.Colour.ToArgb())
  End Sub

  <Fact>
  Public Sub MultiColourPickerAddsThePickedColourToItsPalette()
    Using dialog As New Grasshopper.GUI.Colours.GH_MultiColourPicker()
      ' The dialog is shown so that its controls are created and live; Find with True searches
      ' nested containers for each control name.
      dialog.Show()
      Dim picker = DirectCast(dialog.Controls.Find("ColourPicker", True).Single(), GH_ColourPicker)
      Dim palette = DirectCast(dialog.Controls.Find("lstPalette", True).Single(), Grasshopper.GUI.Colours.GH_MultiColourPalette)
      Dim add = DirectCast(dialog.Controls.Find("btnAdd", True).Single(), System.Windows.Forms.Button)
      Dim count As Integer = palette.BucketCount
      picker.Colour = Color.FromArgb(255, 200, 40, 10)
      ' Setting the picker's colour and then clicking Add appends one bucket to the palette, and
      ' the new colour is read back as the palette's last one.
      add.PerformClick()
      Assert.Equal(count + 1, palette.BucketCount)
      Dim added As Color = palette.Colours.Last()
      Assert.Equal(New Integer() {200, 40, 10}, New Integer() {added.R, added.G, added.B})
      dialog.Close()
    End Using
  End Sub

  <Fact>
  Public Sub UserObjectPropertiesGiveTheExposureOfTheirSection()
    Using dialog As New GH_UserObjectProperties()
      Dim section = DirectCast(dialog.Controls.Find("SliderSection", True).Single(), GH_Slider)
      Dim dropDown = DirectCast(dialog.Controls.Find("chkDropDown", True).Single(), System.Windows.Forms.CheckBox)
      Dim hidden = DirectCast(dialog.Controls.Find("chkHidden", True).Single(), System.Windows.Forms.CheckBox)
      section.Value = 3
      dropDown.Checked = True
      ' A section slider value of 3 gives the tertiary exposure, and the drop-down check box adds
      ' the dropdown flag to it with Or.
      Assert.Equal(GH_Exposure.tertiary Or GH_Exposure.dropdown, dialog.Exposure)
      ' Hidden wins over the section and turns the section slider off.
      hidden.Checked = True
      Assert.Equal(GH_Exposure.hidden, dialog.Exposure)
      Assert.False(section.Enabled)
    End Using
  End Sub

End Class

''' <summary>
''' The kernel's geometry pipeline and geometry cache, which read and write the host document.
''' </summary>
<Collection("Host document")>
Public Class KernelSpecialHostTests

  Private Shared Function NewHostDocument() As RhinoDoc
    ' Each test gets a new host document set as the active one, so objects added by an earlier
    ' test do not appear in its results.
    Dim doc As New RhinoDoc()
    RhinoDoc.ActiveDoc = doc
    Return doc
  End Function

  <Fact>
  Public Sub GeometryPipelineGivesTheHostObjectsPassingItsFilters()
    Dim host As RhinoDoc = NewHostDocument()
    Dim rails As Integer = host.Layers.Add("Rails", Color.Red)
    Dim posts As Integer = host.Layers.Add("Posts", Color.Blue)
    host.Objects.AddLine(New Line(0, 0, 0, 10, 0, 0), New ObjectAttributes() With {.LayerIndex = rails, .Name = "top"})
    host.Objects.AddLine(New Line(0, 5, 0, 10, 5, 0), New ObjectAttributes() With {.LayerIndex = rails, .Name = "bottom"})
    host.Objects.AddPoint(New Point3d(1, 2, 3), New ObjectAttributes() With {.LayerIndex = rails})
    host.Objects.AddLine(New Line(0, 0, 0, 0, 0, 10), New ObjectAttributes() With {.LayerIndex = posts})

    Dim document As New GH_Document() With {.Enabled = True}
    ' Both lines on Rails are curves, but only "top" matches the name pattern t*; the point fails
    ' the type filter and the post fails the layer filter.
    Dim pipeline As New GH_GeometryPipeline() With {.TypeFilter = ObjectType.Curve, .LayerFilter = "Rails", .NameFilter = "t*"}
    document.AddObject(pipeline, False)
    document.NewSolution(False)
    ' Single() fails unless exactly one host object passes the type, layer and name filters
    ' together.
    Dim curve = DirectCast(pipeline.VolatileData.AllData(True).Single(), GH_Curve)
    Assert.Equal(10.0, curve.Value.GetLength(), 6)

    ' Points and curves of the layer, one branch per type.
    pipeline.TypeFilter = ObjectType.Curve Or ObjectType.Point
    ' With the name pattern opened to *, the unnamed point and both named lines pass, and the
    ' expire makes the next solution read the host again.
    pipeline.NameFilter = "*"
    pipeline.GroupByType = True
    pipeline.ExpireSolution(False)
    document.NewSolution(False)
    Dim tree As IGH_Structure = pipeline.VolatileData
    Assert.Equal("{0:0} {0:1}", String.Join(" ", tree.Paths.Select(Function(p) p.ToString())))
    Assert.Equal(1, tree.Branch(0).Count)
    ' GroupByType puts the single point on the first branch and the two curves on the second.
    Assert.Equal(2, tree.Branch(1).Count)
  End Sub

  <Fact>
  Public Sub GeometryPipelineDropsTheObjectsOfARenamedSublayer()
    Dim host As RhinoDoc = NewHostDocument()
    ' AddPath creates the parent layer and its child layer from the full path and returns the
    ' child's index, which the line is then placed on.
    Dim rails As Integer = host.Layers.AddPath("Site::Rails")
    host.Objects.AddLine(New Line(0, 0, 0, 10, 0, 0), New ObjectAttributes() With {.LayerIndex = rails})

    Dim document As New GH_Document() With {.Enabled = True}
    Dim pipeline As New GH_GeometryPipeline() With {.TypeFilter = ObjectType.Curve, .LayerFilter = "Site::Rails"}
    document.AddObject(pipeline, False)
    document.NewSolution(False)
    Assert.Single(pipeline.VolatileData.AllData(True))

    ' The renamed layer's full path no longer passes the filter.
    Dim parent As Guid = host.Layers.FindIndex(rails).ParentLayerId
    ' Modify renames the child in place and keeps its parent, so its full path becomes Site::Posts
    ' and no longer matches the layer filter.
    host.Layers.Modify(New Layer() With {.Name = "Posts", .ParentLayerId = parent, .IsVisible = True}, rails, True)
    document.NewSolution(False)
    Assert.Empty(pipeline.VolatileData.AllData(True))
    document.RemoveObject(pipeline, False)
  End Sub

  <Fact>
  Public Sub GeometryCacheBakesItsDataAndPullsItBack()
    Dim host As RhinoDoc = NewHostDocument()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim curves As New Param_Curve()
    curves.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(4, 0, 0))), New GH_Path(2))
    ' Both curves go on branch {2}, with lengths 4 and 7 in that order.
    curves.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 7, 0))), New GH_Path(2))
    document.AddObject(curves, False)
    ' A new cache is unnamed and gives an error until it is named.
    Dim writer As New GH_GeometryCache()
    document.AddObject(writer, False)
    writer.AddSource(curves)
    document.NewSolution(False)
    Assert.NotEmpty(writer.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    writer.NickName = "Walls"
    writer.ExpireSolution(False)
    ' After naming, the writer is expired and given the same source again before the solution that
    ' fills its data for writing.
    writer.AddSource(curves)
    document.NewSolution(False)

    writer.WriteGeometryCache()
    Assert.Equal(2, host.Objects.Count)
    ' Each item is baked as its own host object. The last object's user string under the key built
    ' from the cache name records its branch and item index, {2}(1) for the second curve.
    Assert.Equal("{2}(1)", host.Objects.Last().Attributes.GetUserString("Cache(Walls)"))

    ' A second cache of the same name, without sources, pulls the objects back in place.
    Dim reader As New GH_GeometryCache()
    document.AddObject(reader, False)
    reader.NickName = "Walls"
    ' ReadGeometryCache pulls in the host objects tagged with the name Walls. After the expire and
    ' the solution, they come back on {2} in their recorded order, with lengths 4 then 7.
    reader.ReadGeometryCache()
    reader.ExpireSolution(False)
    document.NewSolution(False)
    Dim pulled As IGH_Structure = reader.VolatileData
    Assert.Equal("{2}", pulled.Paths.Single().ToString())
    Assert.Equal("4,7", String.Join(",", pulled.AllData(True).Select(Function(g) DirectCast(g, GH_Curve).Value.GetLength().ToString())))

    ' Writing again after an item is gone replaces the first object and deletes the second.
    curves.PersistentData.Clear()
    curves.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(3, 0, 0))), New GH_Path(2))
    curves.ExpireSolution(False)
    document.NewSolution(False)
    writer.WriteGeometryCache()
    ' Only objects not flagged IsDeleted count as live, which shows that after the second write
    ' one curve remains, now 3 long.
    Dim live = host.Objects.Where(Function(o) Not o.IsDeleted).ToList()
    Assert.Single(live)
    Assert.Equal(3.0, DirectCast(live(0).Geometry, Curve).GetLength(), 6)
  End Sub

End Class
