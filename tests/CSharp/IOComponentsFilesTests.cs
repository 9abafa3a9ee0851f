/*
 * Builds small Grasshopper documents to check the file, render-content, view, picker and gradient
 * components. Each test places components through the shared document helpers, sets or wires their
 * inputs, runs NewSolution and then checks runtime messages, output values or files on disk.
 * Export wraps a quad in a block definition and feeds it to the exporter, optionally with an
 * options component added to the same document. Folder gives each test its own temporary
 * directory, which the test deletes recursively in a finally block. Several tests change one input
 * on a solved component and solve again, so later assertions check that second solution.
 */
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The file components of part 032 (IOComponents.gha): the model exporter's formats and options,
  /// the model and block import, material, texture and environment files, point coordinates from
  /// text, the custom invert texture, views zoomed to geometry, the value picker and the contextual
  /// file path, and display colour gradients, placed in a document and solved.
  /// </summary>
  public class IOComponentsFilesTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    /// <summary>
    /// Component ids passed to Place, PlaceAll or the component server to create the components
    /// under test.
    /// </summary>
    const string ModelBlockDefinition = "{eacece94-a2fa-4c51-9461-2baa582bc403}";
    const string ExportBlockDefinition = "{72030d3d-12fc-4f1f-8565-c924781eef67}";
    const string ExportOptionsSTL = "{8B0EECF8-4025-4C8C-8B5C-3ABE07079EB2}";
    const string ExportOptionsACAD = "{C2F0607A-B6EA-4037-9A36-64EE8956415F}";
    const string ImportModel = "{4CB37955-A5A7-4251-8675-AA136CF9B84D}";
    const string ImportBlockDefinition = "{c4e64c79-9e77-410c-96f5-877928c65850}";
    const string ExportMaterial = "{A3688F05-3107-473D-99CB-E77C75A54F73}";
    const string ImportMaterial = "{722DD73F-2B6A-494E-B361-1118BF63B9E2}";
    const string ExportTexture = "{027b6e09-76ad-4ff0-a1ac-9be8fda0337a}";
    const string ImportTexture = "{FA9D5393-AE6F-4CDE-B131-045F036CDA7D}";
    const string ImportEnvironment = "{EFE1CFE1-A7D1-4AD5-BDC7-9532F5EDB0F5}";
    const string SingleColourTexture = "{A8C9EC12-7762-44C9-8DC1-7B42C3EFF757}";
    const string InvertTexture = "{A6DAA591-5929-410D-AF8F-F8EE5A07B4C9}";
    const string TextureEvaluator = "{9834dbb0-5d3c-4c50-ae4f-2b52097b949d}";
    const string ImportCoordinates = "{B8A66384-FC66-4574-A8A9-AD18E610D623}";
    const string ModelView = "{17f44ecd-76b0-4074-87f0-d96aa62a13ac}";
    const string ZoomExtents = "{218d6810-99a9-4e39-89a1-a11560cfdbc5}";

    /// <summary>
    /// Turns an output parameter name into the index that the Values helper takes.
    /// </summary>
    static int Output(IGH_Component c, string name) => c.Params.IndexOfOutputParam(name);

    /// <summary>
    /// Builds a single quad face 2 by 3 units in the XY plane, with vertices added counterclockwise
    /// from the origin. The PLY checks count its four vertices and one face, and its corner (2, 3,
    /// 0) is the bounding-box maximum checked after import.
    /// </summary>
    static Mesh Quad()
    {
      var mesh = new Mesh();
      mesh.Vertices.Add(0, 0, 0); mesh.Vertices.Add(2, 0, 0); mesh.Vertices.Add(2, 3, 0); mesh.Vertices.Add(0, 3, 0);
      mesh.Faces.AddFace(0, 1, 2, 3);
      return mesh;
    }

    /// <summary>A block definition of a quad, wired into the export component writing the file (with the options wired, when given).</summary>
    static IGH_Component Export(string path, IGH_Component options = null)
    {
      // The exporter takes a block definition rather than loose geometry, so the quad is first put
      // in one named Part. Every export test reads back that block's objects.
      var block = Place(ModelBlockDefinition);
      Set(block, Input(block, "Objects"), new GH_Mesh(Quad()));
      Set(block, Input(block, "Name"), "Part");
      // Passing the block's document puts the exporter in that same document, so one NewSolution
      // solves both.
      var export = PlaceAll(ExportBlockDefinition, block.OnPingDocument());
      Wire(export, "Block Definition", block);
      Set(export, Input(export, "File Path"), path);
      // Overwrite and Export are both true, so each call writes its file even if the path is
      // already taken.
      Set(export, Input(export, "Overwrite"), true);
      Set(export, Input(export, "Export"), true);
      if (options != null)
      {
        // The options component joins the block's document before it is wired, so it is solved
        // along with the exporter. With no options, as in the PLY and 3dm cases, the extension
        // alone is enough.
        block.OnPingDocument().AddObject(options, false);
        Wire(export, "Options", options);
      }
      export.OnPingDocument().NewSolution(false);
      return export;
    }

    static string Folder()
    {
      // A fresh GUID in "N" format (32 hex digits, no dashes) keeps each call's folder apart from
      // any other.
      var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "io-files-" + System.Guid.NewGuid().ToString("N"));
      System.IO.Directory.CreateDirectory(folder);
      return folder;
    }

    [Fact]
    public void ExporterWritesPlyAndStlWithItsOptionsAndRefusesAFormatNoPlugInWrites()
    {
      var folder = Folder();
      try
      {
        var ply = System.IO.Path.Combine(folder, "part.ply");
        var c = Export(ply);
        // The result is an ASCII PLY of the quad. The header declares four vertices, and the face
        // line is the count 4 followed by indices 0 1 2 3, in the order Quad added them.
        Assert.Equal("", Problems(c));
        var text = System.IO.File.ReadAllText(ply);
        Assert.StartsWith("ply\nformat ascii 1.0\n", text);
        Assert.Contains("element vertex 4\n", text);
        Assert.Contains("\n4 0 1 2 3\n", text);

        // The STL options component asks for text instead of the binary form.
        var stlOptions = Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid(ExportOptionsSTL)) as IGH_Component;
        // Setting input 0 to false turns the binary form off; an ASCII STL starts with the keyword
        // solid, which the check below reads.
        Set(stlOptions, 0, false);
        var stl = System.IO.Path.Combine(folder, "part.stl");
        c = Export(stl, stlOptions);
        Assert.Equal("", Problems(c));
        Assert.True((bool)Values(c, Output(c, "Exported")).Single());
        Assert.StartsWith("solid ", System.IO.File.ReadAllText(stl));

        // Drawing options for a format the host has no writer of.
        var dwg = System.IO.Path.Combine(folder, "part.dwg");
        // ACAD options paired with a .dwg path produce an error, and the File.Exists check shows
        // that nothing reached disk.
        c = Export(dwg, Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid(ExportOptionsACAD)) as IGH_Component);
        Assert.Contains("'.dwg' file extension is not supported for the provided options.", Messages(c, GH_RuntimeMessageLevel.Error));
        Assert.False(System.IO.File.Exists(dwg));
      }
      finally { System.IO.Directory.Delete(folder, true); }
    }

    [Fact]
    public void ModelFileIsExportedAndImportedAsContentAndAsABlock()
    {
      var folder = Folder();
      try
      {
        // The same Export helper writes a 3dm file, which is then read back twice: once as loose
        // content and once as a block.
        var file = System.IO.Path.Combine(folder, "part.3dm");
        var export = Export(file);
        Assert.Equal("", Problems(export));
        Assert.True((bool)Values(export, Output(export, "Exported")).Single());

        var model = PlaceAll(ImportModel);
        Set(model, Input(model, "File Path"), file);
        Set(model, Input(model, "Import"), true);
        model.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(model));
        // AllData(true) skips null items. The single ModelObject must be the quad mesh, so its box
        // maximum is the Quad corner (2, 3, 0).
        var objects = model.Params.Output[Output(model, "Objects")].VolatileData.AllData(true).Cast<Grasshopper.Rhinoceros.Model.ModelObject>().ToArray();
        Assert.Equal(Rhino.DocObjects.ObjectType.Mesh, objects.Single().ObjectType);
        Assert.Equal(new Point3d(2, 3, 0), objects.Single().BoundingBox.Max);

        var block = PlaceAll(ImportBlockDefinition);
        Set(block, Input(block, "File Path"), file);
        Set(block, Input(block, "Import"), true);
        block.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(block));
        var definition = (Grasshopper.Rhinoceros.Model.ModelInstanceDefinition)block.Params.Output[0].VolatileData.AllData(true).Single();
        // The imported definition is named part, after the file part.3dm, and not Part, the name
        // the block had before export; it holds the one quad.
        Assert.Equal("part", definition.Name.ToString());
        Assert.Single(definition.Objects);

        // A file that is not there is an error.
        Set(model, Input(model, "File Path"), System.IO.Path.Combine(folder, "none.3dm"));
        // Only the path changes and Import stays true, so this solution is an import attempt on a
        // missing file.
        model.OnPingDocument().NewSolution(false);
        Assert.Contains("'none.3dm' does not exist", Messages(model, GH_RuntimeMessageLevel.Error));
      }
      finally { System.IO.Directory.Delete(folder, true); }
    }

    [Fact]
    public void MaterialTextureAndEnvironmentFilesAreWrittenAndReadBack()
    {
      var folder = Folder();
      try
      {
        // A basic material with a tan diffuse colour is named Sand, so the round trip can be
        // checked by name alone.
        var material = Rhino.Render.RenderMaterial.CreateBasicMaterial(new Rhino.DocObjects.Material { DiffuseColor = System.Drawing.Color.Tan });
        material.Name = "Sand";
        var rmtl = System.IO.Path.Combine(folder, "sand.rmtl");
        var save = PlaceAll(ExportMaterial);
        Set(save, Input(save, "Material"), new Grasshopper.Rhinoceros.Render.ModelRenderMaterial(material));
        Set(save, Input(save, "File Path"), rmtl);
        Set(save, Input(save, "Export"), true);
        save.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(save));
        // Unlike the model import, the loader gets no Import toggle; a path is enough for it to
        // produce the material.
        var load = PlaceAll(ImportMaterial);
        Set(load, Input(load, "File Path"), rmtl);
        load.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(load));
        var loaded = (Grasshopper.Rhinoceros.Render.ModelRenderMaterial)load.Params.Output[0].VolatileData.AllData(true).Single();
        Assert.Equal("Sand", loaded.Name.ToString());

        // A material file is no environment; a material is not written under another extension.
        var environment = PlaceAll(ImportEnvironment);
        // Input 0 takes the path. The same environment importer is pointed at the .renv file
        // further down.
        Set(environment, 0, rmtl);
        environment.OnPingDocument().NewSolution(false);
        Assert.Contains("is not a valid render environment file", Messages(environment, GH_RuntimeMessageLevel.Error));
        // Only the path changes and Export is still true, so the extension check is what stops
        // this write.
        Set(save, Input(save, "File Path"), System.IO.Path.Combine(folder, "sand.txt"));
        save.OnPingDocument().NewSolution(false);
        Assert.Contains("is not using an .RMTL file extension", Messages(save, GH_RuntimeMessageLevel.Error));

        var texture = PlaceAll(SingleColourTexture);
        Set(texture, Input(texture, "Name"), "Red");
        Set(texture, Input(texture, "Colour"), new GH_Colour(System.Drawing.Color.Red));
        var rtex = System.IO.Path.Combine(folder, "red.rtex");
        // The texture exporter is placed in the texture's document and wired to it, so the texture
        // is made and saved in one solution. The loader must return its name, Red.
        var saveTexture = PlaceAll(ExportTexture, texture.OnPingDocument());
        Wire(saveTexture, "Texture", texture);
        Set(saveTexture, Input(saveTexture, "File Path"), rtex);
        Set(saveTexture, Input(saveTexture, "Export"), true);
        texture.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(saveTexture));
        var loadTexture = PlaceAll(ImportTexture);
        Set(loadTexture, 0, rtex);
        loadTexture.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(loadTexture));
        var loadedTexture = (Grasshopper.Rhinoceros.Render.ModelRenderTexture)loadTexture.Params.Output[0].VolatileData.AllData(true).Single();
        Assert.Equal("Red", loadedTexture.Name.ToString());

        // RhinoCommon writes the environment file directly, with no exporter component, and
        // SaveToFile returning true guards the rest. The importer placed earlier is then given
        // this path.
        var basic = Rhino.Render.RenderEnvironment.NewBasicEnvironment(null);
        basic.Name = "Studio";
        var renv = System.IO.Path.Combine(folder, "studio.renv");
        Assert.True(basic.SaveToFile(renv, Rhino.Render.RenderContent.EmbedFilesChoice.NeverEmbed));
        Set(environment, 0, renv);
        environment.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(environment));
        var loadedEnvironment = (Grasshopper.Rhinoceros.Render.ModelRenderEnvironment)environment.Params.Output[0].VolatileData.AllData(true).Single();
        Assert.Equal("Studio", loadedEnvironment.Name.ToString());
      }
      finally { System.IO.Directory.Delete(folder, true); }
    }

    [Fact]
    public void ATextureFileWithoutANameIsImportedNamedAfterItsFile()
    {
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tiles-" + System.Guid.NewGuid().ToString("N") + ".rtex");
      // A checker texture is made from its content type, given no name, and saved without embedded
      // files. Both importers are expected to name the result after the file, e.g. tiles- followed
      // by 32 hex digits.
      Assert.True(Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.Texture2DCheckerTextureType).SaveToFile(file, Rhino.Render.RenderContent.EmbedFilesChoice.NeverEmbed));
      try
      {
        // The file is no image, so the texture keeps its own size.
        var name = System.IO.Path.GetFileNameWithoutExtension(file);
        var texture = Solve(ImportTexture, file);
        Assert.Equal("", Problems(texture));
        Assert.Equal(name, ((Grasshopper.Rhinoceros.Render.ModelRenderTexture)texture.Params.Output[0].VolatileData.AllData(true).Single()).Name.ToString());
        // The material importer accepts the same .rtex file and also names the material after the
        // file.
        var material = Solve(ImportMaterial, file);
        Assert.Equal("", Problems(material));
        Assert.Equal(name, ((Grasshopper.Rhinoceros.Render.ModelRenderMaterial)material.Params.Output[0].VolatileData.AllData(true).Single()).Name.ToString());
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void InvertTextureInvertsTheColoursOfItsBaseTexture()
    {
      var texture = PlaceAll(SingleColourTexture);
      Set(texture, Input(texture, "Name"), "Blue");
      Set(texture, Input(texture, "Colour"), new GH_Colour(System.Drawing.Color.FromArgb(255, 51, 102, 204)));
      // Chain: colour texture into the invert texture into the evaluator, all in one document and
      // solved by one NewSolution.
      var invert = PlaceAll(InvertTexture, texture.OnPingDocument());
      Wire(invert, "Texture", texture);
      var evaluate = PlaceAll(TextureEvaluator, texture.OnPingDocument());
      Wire(evaluate, "Texture", invert);
      Set(evaluate, Input(evaluate, "UVW"), new Point3d(0.5, 0.5, 0));
      texture.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(invert) + Problems(evaluate));
      double Channel(string name) => System.Convert.ToDouble(Values(evaluate, Output(evaluate, name)).Single());
      // Worked numbers: (51, 102, 204) is (0.2, 0.4, 0.8) in unit channels, so inverting gives
      // (0.8, 0.6, 0.2), checked to two decimals.
      Assert.Equal(0.8, Channel("Red"), 2);
      Assert.Equal(0.6, Channel("Green"), 2);
      Assert.Equal(0.2, Channel("Blue"), 2);
    }

    [Fact]
    public void CoordinatesAreReadFromATextFileSkippingComments()
    {
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "coords-" + System.Guid.NewGuid().ToString("N") + ".txt");
      // The file mixes a header comment, an empty line, an indented comment, a row missing its y
      // value and a line with no separator.
      System.IO.File.WriteAllText(file, "# id;z;x;y\n1;5;1.5;2\n\n  # skipped\n2;6;3\nno separator here\n");
      try
      {
        // The values after the path are: separator ;, comment prefix #, and column indices 2, 3, 1
        // for x, y and z, counted from 0. Row 1;5;1.5;2 gives (1.5, 2, 5). Row 2;6;3 has no column
        // 3, and y comes out 0, giving (3, 0, 6). The blank, comment and separator-less lines add
        // no point.
        var c = Solve(ImportCoordinates, file, ";", "#", 2, 3, 1);
        Assert.Equal("", Problems(c));
        Assert.Equal(new[] { new Point3d(1.5, 2, 5), new Point3d(3, 0, 6) }, Values(c, 0).Cast<Point3d>().ToArray());
        // Input 1 is the separator. An empty string is refused with an error on the next solution.
        Set(c, 1, "");
        c.OnPingDocument().NewSolution(false);
        Assert.Contains("Separator may not be zero-length", Messages(c, GH_RuntimeMessageLevel.Error));
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void ViewIsPlacedAndZoomedToTheExtentsOfGeometry()
    {
      // A parallel view looking down from 10 units above the origin.
      var view = PlaceAll(ModelView);
      Set(view, Input(view, "Title"), "Plan");
      Set(view, Input(view, "Perspective"), false);
      Set(view, Input(view, "Location"), new Plane(new Point3d(0, 0, 10), Vector3d.XAxis, Vector3d.YAxis));
      Set(view, Input(view, "Target"), 10.0);
      var zoom = PlaceAll(ZoomExtents, view.OnPingDocument());
      Wire(zoom, "View", view);
      // The extents box runs from (4, 6, 0) to (8, 8, 1): its centre is (6, 7), its width along X
      // is 4 and its height along Y is 2, the numbers checked below.
      Set(zoom, Input(zoom, "Extents"), new GH_Box(new Box(new BoundingBox(new Point3d(4, 6, 0), new Point3d(8, 8, 1)))));
      view.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(view) + Problems(zoom));
      Assert.Equal("Plan", Values(view, Output(view, "Title")).Single().ToString());
      Assert.False((bool)Values(view, Output(view, "Perspective")).Single());

      // The camera moves over the centre of the box, and the frame takes in its width.
      var zoomed = (Grasshopper.Rhinoceros.Display.ModelView)zoom.Params.Output[0].VolatileData.AllData(true).Single();
      var info = zoomed.ToViewportInfo();
      Assert.Equal(6.0, info.CameraLocation.X, 9);
      Assert.Equal(7.0, info.CameraLocation.Y, 9);
      // The frame is checked only as a lower bound, 4 by 2 less a 1e-9 tolerance, not as an exact
      // size.
      Assert.True(info.FrustumWidth >= 4.0 - 1e-9 && info.FrustumHeight >= 2.0 - 1e-9);
      // The zoomed view keeps the title of the view it was wired from.
      Assert.Equal("Plan", zoomed.Title);
    }

    [Fact]
    public void ViewExtentsGiveTheFrameTheirAspect()
    {
      var view = PlaceAll(ModelView);
      // X spans 36 and Y spans 24, an aspect of 1.5. The screen port height must therefore equal
      // its width divided by 1.5 and rounded; e.g. a width of 900 gives 600.
      Set(view, Input(view, "X Extents"), new Interval(-18, 18));
      Set(view, Input(view, "Y Extents"), new Interval(-12, 12));
      view.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(view));
      var port = ((Grasshopper.Rhinoceros.Display.ModelView)view.Params.Output[0].VolatileData.AllData(true).Single()).ToViewportInfo().ScreenPort;
      Assert.Equal(System.Math.Round(port.Width / 1.5), port.Height);
    }

    [Fact]
    public void PickedAndContextualValuesFlowOutOfTheirParameters()
    {
      var doc = new GH_Document { Enabled = true };
      var source = new Grasshopper.Kernel.Parameters.Param_GenericObject();
      // oak appears twice so the test can show that the menu lists it once, while both copies flow
      // once it is picked.
      foreach (var text in new[] { "oak", "ash", "oak" }) source.PersistentData.Append(new GH_String(text));
      var picker = (Grasshopper.Special.ValuePicker)Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid("AFB12752-3ACB-4ACF-8102-16982A69CDAE"));
      doc.AddObject(source, false);
      doc.AddObject(picker, false);
      // AddSource wires the picker to the source; the first NewSolution gives the picker the
      // values its menu lists.
      picker.AddSource(source);
      doc.NewSolution(false);
      // Nothing is picked yet: the menu offers each distinct value once.
      Assert.Equal(0, picker.VolatileData.DataCount);
      using (var menu = new System.Windows.Forms.ContextMenuStrip())
      {
        picker.AppendAdditionalMenuItems(menu);
        // Menu entries are filtered by text, leaving only the value items. Clicking the first,
        // oak, picks that value for the next solution.
        var items = menu.Items.OfType<System.Windows.Forms.ToolStripMenuItem>().Where(x => x.Text == "oak" || x.Text == "ash").ToArray();
        Assert.Equal(new[] { "oak", "ash" }, items.Select(x => x.Text).ToArray());
        items[0].PerformClick();
      }
      doc.NewSolution(false);
      // Picking oak lets both oak items from the source through, in order, and drops ash.
      Assert.Equal(new[] { "oak", "oak" }, picker.VolatileData.AllData(true).Select(x => x.ToString()).ToArray());

      // The player assigns the file it asked for; without an assignment nothing flows.
      var path = (IOComponents.Contextual.GetFilePathParameter)Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid("E83DD8B2-42AA-41E6-9254-882CDDEC0A2E"));
      doc.AddObject(path, false);
      doc.NewSolution(false);
      Assert.Equal(0, path.VolatileData.DataCount);
      // Contextual data arrives as an object array; one string becomes one path item after the
      // next solution.
      path.AssignContextualData(new object[] { "/data/site.txt" });
      doc.NewSolution(false);
      Assert.Equal("/data/site.txt", path.VolatileData.AllData(true).Single().ToString());
      // Clears the assignment, so the parameter no longer holds the path once the test ends.
      path.ClearContextualData();
    }

    [Fact]
    public void DisplayGradientSpreadsItsStopsOverTheUnitRangeAndWarnsOnBadTypeOrRepeat()
    {
      var red = PlaceAll("{f0d3ee56-9425-4417-a39e-1b08327ef6a4}");
      Set(red, Input(red, "Colour"), new GH_Colour(System.Drawing.Color.Red));
      Set(red, Input(red, "Position"), 0.2);
      var blue = PlaceAll("{f0d3ee56-9425-4417-a39e-1b08327ef6a4}", red.OnPingDocument());
      Set(blue, Input(blue, "Colour"), new GH_Colour(System.Drawing.Color.Blue));
      Set(blue, Input(blue, "Position"), 0.8);
      var gradient = PlaceAll("{298e0adf-625a-4207-9d0f-c22212480c4c}", red.OnPingDocument());
      // Blue is wired before red, yet the output lists red first, so the stops come out ordered by
      // position.
      Wire(gradient, "Colours", blue);
      Wire(gradient, "Colours", red);
      Set(gradient, Input(gradient, "Type"), 2);
      Set(gradient, Input(gradient, "Repeat"), 3.0);
      red.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(red) + Problems(blue) + Problems(gradient));
      // A wrapped linear gradient repeating three times, red at the start and blue at the end.
      Assert.Equal(2, System.Convert.ToInt32(Values(gradient, Output(gradient, "Type")).Single()));
      Assert.Equal(3.0, System.Convert.ToDouble(Values(gradient, Output(gradient, "Repeat")).Single()));
      var stops = Values(gradient, Output(gradient, "Colours")).Cast<Rhino.Display.ColorStop>().ToArray();
      // Stops at 0.2 and 0.8 are stretched to fill 0 to 1, as (p - 0.2) / 0.6: 0.2 becomes 0 and
      // 0.8 becomes 1.
      Assert.Equal(new[] { 0.0, 1.0 }, stops.Select(x => x.Position).ToArray());
      Assert.Equal(new[] { System.Drawing.Color.Red.ToArgb(), System.Drawing.Color.Blue.ToArgb() }, stops.Select(x => x.Color.ToArgb()).ToArray());

      // Type 7 lies outside 0 to 4 and repeat 0.5 is below 1. Each gives its own warning, not an
      // error, in the same solution.
      Set(gradient, Input(gradient, "Type"), 7);
      Set(gradient, Input(gradient, "Repeat"), 0.5);
      red.OnPingDocument().NewSolution(false);
      Assert.Contains("Valid gradient type range is [0, 4].", Messages(gradient, GH_RuntimeMessageLevel.Warning));
      Assert.Contains("Valid repeat range is [1.0, ∞).", Messages(gradient, GH_RuntimeMessageLevel.Warning));
    }

    [Fact]
    public void DisplayGradientTypeAloneSetsOrClearsTheWrapping()
    {
      var wrapped = PlaceAll("{298e0adf-625a-4207-9d0f-c22212480c4c}");
      Set(wrapped, Input(wrapped, "Type"), 4);
      Set(wrapped, Input(wrapped, "Repeat"), 3.0);
      var reflected = PlaceAll("{298e0adf-625a-4207-9d0f-c22212480c4c}", wrapped.OnPingDocument());
      // reflected takes wrapped's gradient and overrides only its type, so the repeat of 3.0 set
      // upstream passes through. fresh has no gradient input and gets only a type.
      Wire(reflected, "Gradient", wrapped);
      Set(reflected, Input(reflected, "Type"), 1);
      var fresh = PlaceAll("{298e0adf-625a-4207-9d0f-c22212480c4c}", wrapped.OnPingDocument());
      Set(fresh, Input(fresh, "Type"), 2);
      wrapped.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(reflected) + Problems(fresh));
      Assert.Equal(1, System.Convert.ToInt32(Values(reflected, Output(reflected, "Type")).Single()));
      Assert.Equal(3.0, System.Convert.ToDouble(Values(reflected, Output(reflected, "Repeat")).Single()));
      Assert.Equal(2, System.Convert.ToInt32(Values(fresh, Output(fresh, "Type")).Single()));
    }
  }
}
