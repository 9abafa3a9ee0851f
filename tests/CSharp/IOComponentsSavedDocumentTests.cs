/*
 * Tests model, render and file components of the IOComponents assembly by building a Grasshopper
 * document in code, solving it and then checking the copy that Opened returns for that component.
 * The helpers Place, PlaceAll, Set, Wire, Input, Output, Problems, Messages and Values come from
 * ComponentDocument through the static using. The tests that bake or run commands open a
 * CommandsTests.Session and check its host document s.Doc. Tests that need a model without a
 * session create a RhinoDoc and make it the active document. Files written to the temporary folder
 * get unique names and are deleted in finally blocks.
 */
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The model and IO components of part 032 in documents read back from their saved form, as the
  /// editor has them after opening a file: their inputs are rebuilt from the file.
  /// </summary>
  [Collection("Host commands")]
  public class IOComponentsSavedDocumentTests
  {
    /// <summary>
    /// Component identifiers passed to Place and PlaceAll; the tests look up each placed
    /// component's inputs and outputs by name rather than by position.
    /// </summary>
    const string ModelLayerComponent = "{b4610792-5911-4b2e-b564-724d9b5b1494}";
    const string ContentIdentity = "{F03F9435-810E-4AFA-8A9B-ED4132554730}";
    const string ModelObjectComponent = "{d7071c97-bc7f-4966-beba-b7110064eebf}";
    const string BakeContent = "{1FAE4C7A-D84A-4F04-8400-179E13193381}";
    const string QueryModelLayers = "{1778F81A-DBAB-422C-9D84-98A5F6D260FB}";
    const string QueryModelObjects = "{5120229F-167B-48A3-A8F9-21111D9FE4C0}";
    const string UserText = "{3da3fd40-b2fb-483c-8d1a-1b557eba66cd}";
    const string ConvertUnits = "{A3A15B59-10F5-4625-8086-7D36F90E7C3C}";
    const string ModelAnnotationStyle = "{62f8596e-ad64-4012-91d4-9fde13b96442}";
    const string ModelBlockDefinition = "{eacece94-a2fa-4c51-9461-2baa582bc403}";
    const string ExportBlockDefinition = "{72030d3d-12fc-4f1f-8565-c924781eef67}";
    const string ImportModel = "{4CB37955-A5A7-4251-8675-AA136CF9B84D}";
    /// <summary>
    /// Also parsed with new System.Guid for ComponentServer.EmitObject, because the Content Viewer
    /// test builds its document by hand.
    /// </summary>
    const string ContentViewer = "{cb8a2956-f62c-47d7-8fc2-046f58a54c18}";
    const string DataOutput = "{DCD23728-8E0E-4241-94B3-7CC3985031DD}";
    const string DataSignal = "{CDEB9D41-399A-4447-BAEA-E520CA743E9F}";
    const string ObjectRenderMaterial = "{2846E179-728A-4146-B0CE-A33E7D591873}";
    const string GlassMaterial = "{d702665d-e5ef-4eb0-bae2-5ae97e437cf0}";
    const string PhysicalSkyTexture = "{816e5250-e64b-460c-bbfb-a8dfc7d447ba}";
    const string PrintWidth = "{52a53903-46bf-42c2-818f-c23344fc53c5}";
    const string RenderAttributes = "{6c814c77-ec1b-44d6-bf5a-e637d4b34256}";
    const string CheckerTexture = "{e7a2e1e0-779f-4b43-bc99-04b102d31ec4}";
    const string TextureEvaluator = "{9834dbb0-5d3c-4c50-ae4f-2b52097b949d}";
    const string SaveTextureImage = "{e5533f6d-ccd4-409f-b53c-53c1599a9564}";
    const string ExportTexture = "{027b6e09-76ad-4ff0-a1ac-9be8fda0337a}";
    const string ImportTexture = "{FA9D5393-AE6F-4CDE-B131-045F036CDA7D}";

    /// <summary>A Bake Content component with its Bake input added and set, baking what the source gives.</summary>
    static IGH_Component Baking(IGH_Component source)
    {
      // The bake component goes into the same document as source, so the wire below connects two
      // objects of one document.
      var bake = Place(BakeContent, source.OnPingDocument());
      // The cast throws InvalidCastException if the component cannot create parameters, so a
      // change to the bake component's type shows up here first.
      var zui = (IGH_VariableParameterComponent)bake;
      // The Bake input has to be created and registered at index 1 before Input can find it by
      // name on the next line.
      bake.Params.RegisterInputParam(zui.CreateParameter(GH_ParameterSide.Input, 1), 1);
      Set(bake, Input(bake, "Bake"), true);
      Wire(bake, "Content", source);
      return bake;
    }

    /// <summary>
    /// Each test below builds its document from scratch and is independent of the others.
    /// </summary>
    [Fact]
    public void BakeOfASavedDocumentPutsNamedColouredPointsOnTheirLayerAndTheHostExportsThem()
    {
      // Disposing the session at the end of the using block ends the host session that holds s.Doc
      // and runs the commands.
      using (var s = new CommandsTests.Session())
      {
        var layer = Place(ModelLayerComponent);
        Set(layer, Input(layer, "Name"), "IO_Layer_A");
        var obj = Place(ModelObjectComponent, layer.OnPingDocument());
        Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3), new Point3d(4, 5, 6));
        Set(obj, Input(obj, "Name"), "PtA", "PtB");
        Wire(obj, "Layer", layer);
        // The colour parameter is added and wired by hand: its two persistent colours pair by
        // index with the two points, so PtA gets Red and PtB gets Blue.
        var colours = new Grasshopper.Kernel.Parameters.Param_Colour();
        colours.PersistentData.AppendRange(new[] { new GH_Colour(System.Drawing.Color.Red), new GH_Colour(System.Drawing.Color.Blue) });
        obj.OnPingDocument().AddObject(colours, false);
        obj.Params.Input[Input(obj, "Display")].AddSource(colours);
        var bake = Baking(obj);

        // An empty string from Problems is how these tests express a solved component with no
        // runtime messages.
        Assert.Equal("", Problems(Opened(Solved(obj.OnPingDocument()), bake)));
        // Ordering by name puts PtA before PtB, which lines up the baked objects with Red then
        // Blue in the next assertion.
        var baked = s.Doc.Objects.OrderBy(x => x.Attributes.Name).ToArray();
        Assert.Equal(new[] { System.Drawing.Color.Red.ToArgb(), System.Drawing.Color.Blue.ToArgb() }, baked.Select(x => x.Attributes.ObjectColor.ToArgb()));

        // The "N" format gives 32 hex digits without hyphens, so each run writes a file name no
        // other run uses.
        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "baked-" + System.Guid.NewGuid().ToString("N") + ".3dm");
        try
        {
          // The leading dash runs Export in its scripted form, taking the file name from the
          // command line instead of a dialog.
          s.Run("-Export " + file);
          var model = Rhino.FileIO.File3dm.Read(file);
          // Single throws unless the exported model has exactly one layer named IO_Layer_A, so a
          // missing or duplicated layer fails here.
          var index = model.AllLayers.Single(x => x.Name == "IO_Layer_A").Index;
          var points = model.Objects.OrderBy(x => x.Attributes.Name).ToArray();
          Assert.Equal(new[] { "PtA", "PtB" }, points.Select(x => x.Attributes.Name));
          // The cast to Point fails the test if a baked object is not a point.
          Assert.Equal(new[] { new Point3d(1, 2, 3), new Point3d(4, 5, 6) }, points.Select(x => ((Point)x.Geometry).Location));
          Assert.All(points, x => Assert.Equal(index, x.Attributes.LayerIndex));
        }
        finally { System.IO.File.Delete(file); }
      }
    }

    /// <summary>
    /// Baking and block export are both done from one solved document, checking that the coloured
    /// layer keeps its name in both files.
    /// </summary>
    [Fact]
    public void BakeAndBlockExportOfASavedDocumentKeepTheNameOfAColouredLayer()
    {
      using (var s = new CommandsTests.Session())
      {
        var layer = Place(ModelLayerComponent);
        Set(layer, Input(layer, "Name"), "IO_Layer_A");
        // The Display Colour is what sets this test apart from the first: the layer's name must
        // survive alongside it.
        Set(layer, Input(layer, "Display Colour"), new GH_Colour(System.Drawing.Color.Green));
        var obj = Place(ModelObjectComponent, layer.OnPingDocument());
        Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3), new Point3d(4, 5, 6));
        Set(obj, Input(obj, "Name"), "PtA", "PtB");
        Wire(obj, "Layer", layer);
        var bake = Baking(obj);
        var block = Place(ModelBlockDefinition, layer.OnPingDocument());
        Wire(block, "Objects", obj);
        Set(block, Input(block, "Name"), "Part");
        // Two separate temporary files keep the block export and the host's export apart, and both
        // are deleted in the finally block.
        var export = PlaceAll(ExportBlockDefinition, layer.OnPingDocument());
        Wire(export, "Block Definition", block);
        var blockFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "block-" + System.Guid.NewGuid().ToString("N") + ".3dm");
        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "baked-" + System.Guid.NewGuid().ToString("N") + ".3dm");
        Set(export, Input(export, "File Path"), blockFile);
        Set(export, Input(export, "Export"), true);
        try
        {
          // One solved document serves both Opened calls, so the bake and the export come from the
          // same solution.
          var opened = Solved(layer.OnPingDocument());
          // Concatenating both Problems strings reports a message from either component in a
          // single assertion.
          Assert.Equal("", Problems(Opened(opened, bake)) + Problems(Opened(opened, export)));
          s.Run("-Export " + file);
          var model = Rhino.FileIO.File3dm.Read(file);
          var index = model.AllLayers.Single(x => x.Name == "IO_Layer_A").Index;
          // Names are sorted before comparing because the order of objects in the file is not
          // relied on.
          Assert.Equal(new[] { "PtA", "PtB" }, model.Objects.Select(x => x.Attributes.Name).OrderBy(x => x));
          Assert.All(model.Objects, x => Assert.Equal(index, x.Attributes.LayerIndex));
          var blockModel = Rhino.FileIO.File3dm.Read(blockFile);
          Assert.Equal(new[] { "PtA", "PtB" }, blockModel.Objects.Select(x => x.Attributes.Name).OrderBy(x => x));
          // The block's objects stay on their layer, though the exporter deletes the file's default layer before it.
          Assert.All(blockModel.Objects, x => Assert.Equal("IO_Layer_A", blockModel.AllLayers.FindIndex(x.Attributes.LayerIndex)?.Name));
        }
        finally { System.IO.File.Delete(file); System.IO.File.Delete(blockFile); }
      }
    }

    /// <summary>
    /// The glass material reaches the object through the Render Attributes component, and the bake
    /// must carry it into the host document.
    /// </summary>
    [Fact]
    public void BakeOfASavedDocumentGivesThePointItsRenderMaterial()
    {
      using (var s = new CommandsTests.Session())
      {
        var glass = PlaceAll(GlassMaterial);
        Set(glass, Input(glass, "Name"), "IO_Glass");
        var render = PlaceAll(RenderAttributes, glass.OnPingDocument());
        Wire(render, "Object Material", glass);
        var obj = Place(ModelObjectComponent, glass.OnPingDocument());
        Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3));
        Wire(obj, "Render", render);
        var bake = Baking(obj);

        Assert.Equal("", Problems(Opened(Solved(obj.OnPingDocument()), bake)));
        var attributes = s.Doc.Objects.Single().Attributes;
        // MaterialFromObject means the object uses its own material index rather than its layer's
        // material.
        Assert.Equal(Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject, attributes.MaterialSource);
        var material = s.Doc.Materials[attributes.MaterialIndex];
        Assert.Equal("IO_Glass", material.Name);
        // The plain material links to the render material through RenderMaterialInstanceId; both
        // must carry the glass name.
        Assert.Equal("IO_Glass", s.Doc.RenderMaterials.Find(material.RenderMaterialInstanceId).Name);
      }
    }

    [Fact]
    public void BakeOfASavedDocumentUpdatesTheMaterialItTracks()
    {
      using (var s = new CommandsTests.Session())
      {
        // The material passes through Content Identity, which adds the "wood" tag, before reaching
        // the object.
        var glass = PlaceAll(GlassMaterial);
        Set(glass, Input(glass, "Name"), "IO_Glass");
        var identity = PlaceAll(ContentIdentity, glass.OnPingDocument());
        Wire(identity, "Content", glass);
        Set(identity, Input(identity, "Tags"), "wood");
        var render = PlaceAll(RenderAttributes, glass.OnPingDocument());
        Wire(render, "Object Material", identity);
        var obj = Place(ModelObjectComponent, glass.OnPingDocument());
        Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3));
        Wire(obj, "Render", render);
        var bake = Baking(obj);
        var opened = Solved(glass.OnPingDocument());
        // Single also asserts that exactly one render material exists after the first solution.
        Assert.Equal("wood", s.Doc.RenderMaterials.Single().Tags);
        // Baked again (Update) without the tags: the material the bake tracks is replaced, not left with its old tags.
        var untagged = Opened(opened, identity);
        // Set with no values empties the Tags input.
        Set(untagged, Input(untagged, "Tags"));
        // Only after re-solving the document does the bake below see the input without tags.
        opened.NewSolution(false);
        Assert.Equal("", Problems(Opened(opened, bake)));
        // Single again proves the second bake replaced the tracked material instead of adding
        // another beside it.
        var material = s.Doc.RenderMaterials.Single();
        Assert.Equal("IO_Glass", material.Name);
        Assert.True(string.IsNullOrEmpty(material.Tags), material.Tags);
        // The baked object's material must point at the replacing render material's Id, not at one
        // that no longer exists.
        Assert.Equal(material.Id, s.Doc.Materials[s.Doc.Objects.Single().Attributes.MaterialIndex].RenderMaterialInstanceId);
      }
    }

    [Fact]
    public void ModelObjectOfASavedDocumentWarnsOfAnInvalidName()
    {
      // No session is opened here, since nothing is baked.
      var obj = Place(ModelObjectComponent);
      Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3));
      Set(obj, Input(obj, "Name"), "bad{name}");
      var opened = Opened(Solved(obj.OnPingDocument()), obj);
      // Braces make the name invalid; the component warns rather than failing with an error.
      Assert.Contains("'bad{name}' is not a valid object name", Messages(opened, GH_RuntimeMessageLevel.Warning));
      // With the name rejected, output 0 holds no value.
      Assert.Empty(Values(opened, 0));
    }

    [Fact]
    public void QueriesOfASavedDocumentListTheModelsLayerAndPoints()
    {
      // The query components read the active document, so a new RhinoDoc with two points is made
      // active before solving.
      var model = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = model;
      model.Objects.AddPoint(new Point3d(1, 2, 3));
      model.Objects.AddPoint(new Point3d(4, 5, 6));
      var layers = Place(QueryModelLayers);
      var objects = Place(QueryModelObjects, layers.OnPingDocument());
      var opened = Solved(layers.OnPingDocument());

      // AllData(true) skips nulls in the output tree, leaving only the layer contents found.
      var found = Opened(opened, layers).Params.Output[0].VolatileData.AllData(true).Cast<ModelContent>();
      // Layer paths are compared in the model's own order, whereas object ids below are sorted on
      // both sides.
      Assert.Equal(model.Layers.Select(x => x.FullPath), found.Select(x => x.Path.ToString()));
      var points = Opened(opened, objects).Params.Output[0].VolatileData.AllData(true).Cast<ModelObject>();
      Assert.Equal(model.Objects.Select(x => x.Id).OrderBy(x => x), points.Select(x => x.Id.Value).OrderBy(x => x));
    }

    [Fact]
    public void UserTextOfASavedDocumentIsSetOnABakedObjectAndReadBack()
    {
      // The baked object lands in this active document, because no session supplies s.Doc here.
      var model = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = model;
      var obj = Place(ModelObjectComponent);
      Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3));
      var set = Place(UserText, obj.OnPingDocument());
      Wire(set, "Content", obj);
      Set(set, Input(set, "Keys"), "fire");
      Set(set, Input(set, "Values"), "F30");
      // This second User Text component has no Keys or Values set, so it reports the keys and
      // values it finds on its content.
      var get = Place(UserText, obj.OnPingDocument());
      // Data flows from the object, through the setter, into the bake, and the reader takes the
      // baked content.
      Wire(get, "Content", Baking(set));

      var opened = Solved(obj.OnPingDocument());
      // The key reaches the host object's attributes as user text.
      Assert.Equal("F30", model.Objects.Single().Attributes.GetUserString("fire"));
      Assert.Equal("fire", Output(Opened(opened, get), "Keys"));
      Assert.Equal("F30", Output(Opened(opened, get), "Values"));
    }

    [Fact]
    public void ConvertUnitsOfASavedDocumentTurnsMillimetresIntoMetres()
    {
      var c = PlaceAll(ConvertUnits);
      // A value of 1000 in millimetres should give 1 in metres, compared to nine decimal places
      // below.
      Set(c, Input(c, "Data"), 1000.0);
      Set(c, Input(c, "Source"), new ModelUnitSystem(ModelUnitSystem.Value.Millimeters));
      Set(c, Input(c, "Target"), new ModelUnitSystem(ModelUnitSystem.Value.Meters));
      var opened = Opened(Solved(c.OnPingDocument()), c);
      Assert.Equal("", Problems(opened));
      Assert.Equal(1.0, (double)Values(opened, 0).Single(), 9);
    }

    [Fact]
    public void AnnotationStyleOfASavedDocumentIsBuiltFromItsNameAndScale()
    {
      var style = Place(ModelAnnotationStyle);
      Set(style, Input(style, "Name"), "Metric");
      Set(style, Input(style, "Scale"), 2.0);
      var opened = Opened(Solved(style.OnPingDocument()), style);
      Assert.Equal("", Problems(opened));
      // The cast fails the test if the output item is not an annotation style.
      var result = (Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle)opened.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.Equal("Metric", result.Name.ToString());
      Assert.Equal(2.0, result.DimensionScale.Value, 9);
    }

    [Fact]
    public void ExporterOfASavedDocumentWritesAModelFileAnotherReadsBack()
    {
      // The exported file is shared by two documents: one writes it and the other reads it.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "exported-" + System.Guid.NewGuid().ToString("N") + ".3dm");
      try
      {
        var block = Place(ModelBlockDefinition);
        Set(block, Input(block, "Objects"), new GH_Point(new Point3d(1, 2, 3)));
        Set(block, Input(block, "Name"), "Part");
        var export = PlaceAll(ExportBlockDefinition, block.OnPingDocument());
        Wire(export, "Block Definition", block);
        Set(export, Input(export, "File Path"), file);
        Set(export, Input(export, "Export"), true);
        // The export runs because its Export input is set to true before solving.
        Assert.Equal("", Problems(Opened(Solved(block.OnPingDocument()), export)));

        // The import component is placed without a document argument, so it lives apart from the
        // exporter's document.
        var import = PlaceAll(ImportModel);
        Set(import, Input(import, "File Path"), file);
        Set(import, Input(import, "Import"), true);
        var opened = Opened(Solved(import.OnPingDocument()), import);
        Assert.Equal("", Problems(opened));
        var objects = opened.Params.Output[opened.Params.IndexOfOutputParam("Objects")].VolatileData.AllData(true).Cast<ModelObject>();
        // A point's bounding box collapses to that point, so its Min equals the point stored in
        // the block.
        Assert.Equal(new Point3d(1, 2, 3), objects.Single().BoundingBox.Min);
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void ImportContentOfASavedDocumentSaysItsFileIsNotImportedYet()
    {
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "model-" + System.Guid.NewGuid().ToString("N") + ".3dm");
      try
      {
        // The file is written with RhinoCommon directly, as a version 8 file, so the component has
        // a real model to find.
        var model = new Rhino.FileIO.File3dm();
        model.Objects.AddPoint(new Point3d(1, 2, 3));
        Assert.True(model.Write(file, 8));
        var import = Place(ImportModel);
        Set(import, Input(import, "File Path"), file);
        // The message is of the Blank level: the solution ran to its end, none of it in a dialog.
        var opened = System.Threading.Tasks.Task.Run(() => Opened(Solved(import.OnPingDocument()), import));
        Assert.True(opened.Wait(System.TimeSpan.FromSeconds(60)));
        var message = $"File '{file}' is not imported.{System.Environment.NewLine}Use the 'Import' button to effectively import";
        Assert.Equal(message, Messages(opened.Result, GH_RuntimeMessageLevel.Blank));
        // The component's overall level is Blank, so no warning or error was added beside the
        // message.
        Assert.Equal(GH_RuntimeMessageLevel.Blank, opened.Result.RuntimeMessageLevel);
        // A new solution clears it with the others before saying it again.
        opened.Result.ExpireSolution(false);
        // Re-solving after expiring the component must yield the message exactly once more, not a
        // repeated copy.
        opened.Result.OnPingDocument().NewSolution(false);
        Assert.Equal(message, Messages(opened.Result, GH_RuntimeMessageLevel.Blank));
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void ContentViewerOfASavedDocumentShowsItsNumber()
    {
      var doc = new GH_Document();
      // The viewer is emitted from its Guid and wired with AddSource, so its source is a number
      // parameter holding 2.5.
      var viewer = (IOComponents.ContentViewers.ContentViewer)Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid(ContentViewer));
      var source = new Grasshopper.Kernel.Parameters.Param_Number();
      source.PersistentData.Append(new GH_Number(2.5));
      doc.AddObject(source, false);
      doc.AddObject(viewer, false);
      viewer.AddSource(source);
      // FindObject looks the viewer up by its InstanceGuid in the solved document; the cast fails
      // if the type differs.
      var opened = (IOComponents.ContentViewers.ContentViewer)Solved(doc).FindObject(viewer.InstanceGuid, true);
      Assert.Contains("2.5", opened.Message);
    }

    [Fact]
    public void DataOutputAndSignalOfASavedDocumentPassTheirData()
    {
      // GetTempFileName creates an empty file that the Data Output component writes into.
      var file = System.IO.Path.GetTempFileName();
      try
      {
        var output = Place(DataOutput);
        // The nickname "A" should appear as the Name of the first Tree chunk in the written
        // archive.
        output.Params.Input[0].NickName = "A";
        Set(output, 0, 1.5, 2.5);
        // Destination is set by reflection because it is not part of IGH_Component.
        output.GetType().GetProperty("Destination").SetValue(output, file);
        var signal = Place(DataSignal, output.OnPingDocument());
        Set(signal, Input(signal, "Pass"), true);
        Set(signal, Input(signal, "Stream 0"), 7.0);

        var opened = Solved(output.OnPingDocument());
        Assert.Equal("", Problems(Opened(opened, output)));
        var archive = new GH_IO.Serialization.GH_Archive();
        // Deserialize_Binary returns false if the file is not a Grasshopper binary archive.
        Assert.True(archive.Deserialize_Binary(System.IO.File.ReadAllBytes(file)));
        Assert.Equal("A", archive.GetRootNode.FindChunk("Data").FindChunk("Tree", 0).GetString("Name"));

        // The signal lets the stream through in the solution it schedules, which runs on the
        // user-interface thread: this test's thread stands for it, as the host's main thread does.
        Rhino.RhinoApp.UseCurrentThreadAsUiThread();
        var passed = Opened(opened, signal);
        // Polling up to 500 times with 20 ms sleeps waits about 10 seconds, while RhinoApp.Wait
        // lets the scheduled solution run before output 1 is read.
        for (int i = 0; i < 500 && Values(passed, 1).Count == 0; i++) { System.Threading.Thread.Sleep(20); Rhino.RhinoApp.Wait(); }
        Assert.Equal(new object[] { 7.0 }, Values(passed, 1).ToArray());
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void RenderMaterialOfASavedDocumentTakesItsSource()
    {
      var c = PlaceAll(ObjectRenderMaterial);
      // A Source of 0 should come out as the MaterialFromLayer value asserted below.
      Set(c, Input(c, "Source"), 0);
      var opened = Opened(Solved(c.OnPingDocument()), c);
      Assert.Equal("", Problems(opened));
      Assert.Equal((int)Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer, System.Convert.ToInt32(Output(opened, "Source")));
      // IsAssignableFrom also accepts a type derived from ObjectRenderMaterial.
      Assert.IsAssignableFrom<Grasshopper.Rhinoceros.Render.ObjectRenderMaterial>(opened.Params.Output[0].VolatileData.AllData(true).Single());
    }

    [Fact]
    public void GlassMaterialOfASavedDocumentKeepsItsColour()
    {
      var c = PlaceAll(GlassMaterial);
      Set(c, Input(c, "Name"), "Red Glass");
      Set(c, Input(c, "Colour"), new GH_Colour(System.Drawing.Color.Red));
      var opened = Opened(Solved(c.OnPingDocument()), c);
      Assert.Equal("", Problems(opened));
      Assert.Equal(System.Drawing.Color.Red.ToArgb(), ((System.Drawing.Color)Output(opened, "Colour")).ToArgb());
      var material = (Grasshopper.Rhinoceros.Render.ModelRenderMaterial)opened.Params.Output[0].VolatileData.AllData(true).Single();
      // The material's type id identifies it as the host's Glass material type.
      Assert.Equal(Rhino.Render.ContentUuids.GlassMaterialType, material.ToAttributes().RenderMaterial.TypeId);
    }
  
    [Fact]
    public void PhysicalSkyTextureOfASavedDocumentTellsItsSunSize()
    {
      var c = PlaceAll(PhysicalSkyTexture);
      Set(c, Input(c, "Name"), "Sky");
      Set(c, Input(c, "Sun Size"), 2.5);
      var opened = Opened(Solved(c.OnPingDocument()), c);
      Assert.Equal("", Problems(opened));
      Assert.Equal(2.5, System.Convert.ToDouble(Output(opened, "Sun Size")), 6);
      // Use Document Sun is never set in this test, yet its output is expected to be true.
      Assert.Equal(true, Output(opened, "Use Document Sun"));
    }
  
    /// <summary>A Checker texture of red and blue cells.</summary>
    static IGH_Component RedBlueChecker()
    {
      // Each call places the checker in a document of its own; callers add their other components
      // to that document.
      var checker = PlaceAll(CheckerTexture);
      Set(checker, Input(checker, "Name"), "IO_Checker");
      Set(checker, Input(checker, "Colour 1"), new GH_Colour(System.Drawing.Color.Red));
      Set(checker, Input(checker, "Colour 2"), new GH_Colour(System.Drawing.Color.Blue));
      return checker;
    }

    /// <summary>
    /// Expected colours in the order of the two UVW points each test samples.
    /// </summary>
    static readonly int[] RedThenBlue = { System.Drawing.Color.Red.ToArgb(), System.Drawing.Color.Blue.ToArgb() };

    /// <summary>The colours a solved Texture Evaluator gives, as ARGB values.</summary>
    static int[] Colours(IGH_Component evaluate)
    {
      // Cast throws if an item of the Colour output is not a System.Drawing.Color, failing the
      // calling test.
      return Values(evaluate, evaluate.Params.IndexOfOutputParam("Colour")).Cast<System.Drawing.Color>().Select(x => x.ToArgb()).ToArray();
    }

    [Fact]
    public void CheckerTextureOfASavedDocumentIsEvaluatedAndSavedAsAnImage()
    {
      var checker = RedBlueChecker();
      var evaluate = PlaceAll(TextureEvaluator, checker.OnPingDocument());
      Wire(evaluate, "Texture", checker);
      // Two points sampled on one row, one in each colour's cell.
      Set(evaluate, Input(evaluate, "UVW"), new Point3d(0.1, 0.1, 0), new Point3d(0.6, 0.1, 0));
      var save = PlaceAll(SaveTextureImage, checker.OnPingDocument());
      Wire(save, "Texture", checker);
      // The image goes to a unique PNG file that the finally block deletes.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "checker-" + System.Guid.NewGuid().ToString("N") + ".png");
      Set(save, Input(save, "File Path"), file);
      Set(save, Input(save, "Width"), 64);
      Set(save, Input(save, "Height"), 48);
      Set(save, Input(save, "Export"), true);
      try
      {
        var opened = Solved(checker.OnPingDocument());
        Assert.Equal("", Problems(Opened(opened, evaluate)) + Problems(Opened(opened, save)));
        // The cells are half a unit wide: (0.1, 0.1) lies in the first colour's cell, (0.6, 0.1) in the second's.
        Assert.Equal(RedThenBlue, Colours(Opened(opened, evaluate)));
        using (var image = new System.Drawing.Bitmap(file))
        {
          // The saved image has the Width and Height inputs as its size.
          Assert.Equal(new System.Drawing.Size(64, 48), image.Size);
          // v runs upwards: the bottom left corner is the first colour, the bottom right the second.
          Assert.Equal(System.Drawing.Color.Red.ToArgb(), image.GetPixel(0, 47).ToArgb());
          // Pixel (63, 47) is the last column of the last row in a 64 by 48 image.
          Assert.Equal(System.Drawing.Color.Blue.ToArgb(), image.GetPixel(63, 47).ToArgb());
        }
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void CheckerTextureExportedByASavedDocumentIsImportedByAnotherAsAChecker()
    {
      // The .rtex file is written by one document and read by another, so the texture makes its
      // round trip through the file alone.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "checker-" + System.Guid.NewGuid().ToString("N") + ".rtex");
      try
      {
        var checker = RedBlueChecker();
        var export = PlaceAll(ExportTexture, checker.OnPingDocument());
        Wire(export, "Texture", checker);
        Set(export, Input(export, "File Path"), file);
        Set(export, Input(export, "Export"), true);
        // The export is checked in its own solution before the importing document exists.
        Assert.Equal("", Problems(Opened(Solved(checker.OnPingDocument()), export)));

        var import = PlaceAll(ImportTexture);
        Set(import, Input(import, "File Path"), file);
        var evaluate = PlaceAll(TextureEvaluator, import.OnPingDocument());
        Wire(evaluate, "Texture", import);
        Set(evaluate, Input(evaluate, "UVW"), new Point3d(0.1, 0.1, 0), new Point3d(0.6, 0.1, 0));
        var opened = Opened(Solved(import.OnPingDocument()), evaluate);
        Assert.Equal("", Problems(opened));
        // The imported texture gives the same red and blue at the same points, so it still behaves
        // as the same checker.
        Assert.Equal(RedThenBlue, Colours(opened));
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void ImportTextureOfASavedDocumentReadsAnImageFileAsATextureNamedAfterIt()
    {
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "brick-" + System.Guid.NewGuid().ToString("N") + ".png");
      // Left half red and right half blue: FillRectangle paints columns 20 to 39 over the red
      // background.
      using (var image = new System.Drawing.Bitmap(40, 20))
      {
        using (var g = System.Drawing.Graphics.FromImage(image)) { g.Clear(System.Drawing.Color.Red); g.FillRectangle(System.Drawing.Brushes.Blue, 20, 0, 20, 20); }
        image.Save(file, System.Drawing.Imaging.ImageFormat.Png);
      }
      try
      {
        var import = PlaceAll(ImportTexture);
        Set(import, Input(import, "File Path"), file);
        var evaluate = PlaceAll(TextureEvaluator, import.OnPingDocument());
        Wire(evaluate, "Texture", import);
        // At v = 0.5, u = 0.25 maps to about column 10 (red) and u = 0.75 to about column 30
        // (blue) of the 40 pixel wide image.
        Set(evaluate, Input(evaluate, "UVW"), new Point3d(0.25, 0.5, 0), new Point3d(0.75, 0.5, 0));
        var opened = Solved(import.OnPingDocument());
        Assert.Equal("", Problems(Opened(opened, import)) + Problems(Opened(opened, evaluate)));
        var texture = (Grasshopper.Rhinoceros.Render.ModelRenderTexture)Opened(opened, import).Params.Output[0].VolatileData.AllData(true).Single();
        // The texture takes its name from the file name without the .png extension.
        Assert.Equal(System.IO.Path.GetFileNameWithoutExtension(file), texture.Name.ToString());
        Assert.Equal(RedThenBlue, Colours(Opened(opened, evaluate)));
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void PrintWidthInputOfASavedDocumentNamesItsTypeWhenEmpty()
    {
      var c = PlaceAll(PrintWidth);
      // The Width input is left with no data, the case in which its description names the type.
      var width = Opened(Solved(c.OnPingDocument()), c).Params.Input[Input(c, "Width")];
      // The input's tooltip and its Set Multiple menu item name the type.
      Assert.Equal("Empty Print Width list", ((IGH_InstanceDescription)width).InstanceDescription);
    }
  }
}
