/*
 * Places model, render, query, bake and export components in Grasshopper documents through the
 * ComponentDocument helpers, solves them on concrete inputs, and checks their outputs, their
 * messages and any effect on a Rhino model. Tests that read or write a model make a new RhinoDoc,
 * mostly setting it as the active document, and assert against it afterwards. Several components
 * are often chained in one document and solved with a single NewSolution call, so all wiring is
 * done before solving. Helpers build the repeated set-ups: Wire feeds a filter in through a
 * generic parameter, Baking and Export add their menu-added trigger input, and BakedBlockInstance
 * chains block definition, instance and model object.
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
  /// The model and IO components of part 032 (IOComponents.gha), placed in a document and solved
  /// on real inputs.
  /// </summary>
  public class IOComponentsTests
  {
    /// <summary>
    /// Component ids that Place, PlaceAll and Solve are given to pick a component; they stay opaque
    /// strings here.
    /// </summary>
    const string PointCloudClosestPoint = "{6E7F413C-7D1A-45BB-B337-90C3376F6A0B}";
    const string ReducePointCloud = "{c64901d0-c4ad-4d2a-b389-6f7c6fbe318d}";
    const string AndFilter = "{7f3681b2-84bb-4da1-ba7a-c19bce165595}";
    const string NotFilter = "{D7F090C3-F5C5-42FF-801B-19A4C2CD9274}";
    const string DraftingScale = "{accca90f-6fb7-4c68-b8f4-dcfa3a68dd6c}";
    const string MeshTextureCoordinates = "{2b4b1caa-1b57-4a0a-b543-6de92acff851}";
    const string ModelObject = "{d7071c97-bc7f-4966-beba-b7110064eebf}";
    const string ModelBlockDefinition = "{eacece94-a2fa-4c51-9461-2baa582bc403}";
    const string ExportBlockDefinition = "{72030d3d-12fc-4f1f-8565-c924781eef67}";
    const string SimpleBitmapTexture = "{A02D6F38-A481-4B01-8626-4AAF0817DD6D}";
    const string QueryModelLayers = "{1778F81A-DBAB-422C-9D84-98A5F6D260FB}";
    const string BakeContent = "{1FAE4C7A-D84A-4F04-8400-179E13193381}";
    const string GridTexture = "{a0bd7fd9-b461-48ac-b282-9b93a6eaf35c}";
    const string QueryModelObjects = "{5120229F-167B-48A3-A8F9-21111D9FE4C0}";
    const string QueryInstalledFonts = "{c6d7093d-90a1-4cad-9533-c066222b322b}";
    const string ModelBlockInstance = "{6354d626-df14-488d-885d-ed51b2efe97f}";
    const string QueryModelBlockDefinitions = "{960a32ab-3e64-4075-855d-df701ee924e7}";
    const string ExplodeObject = "{f0574152-cab4-49e4-8b48-f02326970625}";
    const string TextureMappingAdjustment = "{EA944EAC-3F50-46A5-BBD3-F0D158D644D5}";
    const string HDRTexture = "{0973c859-a1f5-4d09-8895-052d57458bb6}";
    const string MaskTexture = "{ea823004-27f3-4733-9143-64e5a7633dc7}";

    /// <summary>
    /// Wraps the points in a PointCloud in the order given, so a point's argument position is the
    /// index the closest-point component reports.
    /// </summary>
    static PointCloud Cloud(params Point3d[] points) => new PointCloud(points);

    [Fact]
    public void PointCloudsFindTheClosestPointOfACloud()
    {
      // Worked case: from (6,0,0) the cloud points lie at distances 6, 1 and about 3.16, so the
      // nearest is index 1 at (5,0,0), one unit away; outputs 0, 1 and 2 hold the point, the index
      // and the distance, the last checked to 12 decimal places.
      var cloud = Cloud(new Point3d(0, 0, 0), new Point3d(5, 0, 0), new Point3d(9, 1, 0));
      var c = Solve(PointCloudClosestPoint, new Point3d(6, 0, 0), new GH_PointCloud(cloud));
      Assert.Equal(new Point3d(5, 0, 0), (Point3d)Values(c, 0).Single());
      Assert.Equal(1, (int)Values(c, 1).Single());
      Assert.Equal(1.0, (double)Values(c, 2).Single(), 12);
    }
  
    /// <summary>A parameter holding the filter, wired into input i of the component.</summary>
    static void Wire(IGH_Component component, int input, GH_Predicate filter)
    {
      // The filter rides in as persistent data of a standalone generic parameter, which is added
      // to the component's own document so the solution that solves the component also supplies
      // it.
      var source = new Grasshopper.Kernel.Parameters.Param_GenericObject();
      source.PersistentData.Append(filter);
      component.OnPingDocument().AddObject(source, false);
      component.Params.Input[input].AddSource(source);
    }

    [Fact]
    public void FilteringCombinesAndNegatesFilters()
    {
      // The And filter gets x > 2 on input 0 and x < 5 on input 1, and its output feeds a Not
      // filter in the same document, so one NewSolution computes both; 3 lies inside the range and
      // 6 outside, while Not flips each answer, letting 1 pass.
      var and = Place(AndFilter);
      Wire(and, 0, new GH_Predicate(x => System.Convert.ToDouble(x) > 2, "{0} > 2"));
      Wire(and, 1, new GH_Predicate(x => System.Convert.ToDouble(x) < 5, "{0} < 5"));
      var not = Place(NotFilter, and.OnPingDocument());
      not.Params.Input[0].AddSource(and.Params.Output[0]);
      and.OnPingDocument().NewSolution(false);
      var both = (GH_Predicate)and.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.True(both.Invoke(3.0));
      Assert.False(both.Invoke(6.0));
      var neither = (GH_Predicate)not.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.False(neither.Invoke(3.0));
      Assert.True(neither.Invoke(1.0));
    }

    [Fact]
    public void DraftingSetsTheScalesOfTheActiveDocument()
    {
      // A fresh RhinoDoc is made active so the scales the component sets can be read back from doc
      // in the assertions.
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // A zero hatch scale is ignored; the linetype scale is set; outputs read the document back.
      var c = Solve(DraftingScale, true, null, null, 0.0, 2.5);
      // The inputs after the id are true, two nulls, 0.0 and 2.5; the joined error and warning
      // texts must be empty, so ignoring the zero hatch scale raises no message either.
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.True((bool)Values(c, 0).Single());
      Assert.Equal(2.5, doc.Linetypes.LinetypeScale, 12);
      Assert.Equal(2.5, (double)Values(c, 4).Single(), 12);
      // The hatch output must equal whatever the document holds, and that value staying positive
      // shows the 0.0 input left it unchanged.
      Assert.Equal(doc.ModelSpaceHatchScale, (double)Values(c, 3).Single(), 12);
      Assert.True(doc.ModelSpaceHatchScale > 0);
    }

    [Fact]
    public void RenderGivesAMeshItsTextureCoordinatesCyclically()
    {
      // Five vertices along x with three coordinates given, so vertex i takes coordinate i mod 3.
      var mesh = new Mesh();
      for (int i = 0; i < 5; i++) mesh.Vertices.Add(i, 0, 0);
      var c = Solve(MeshTextureCoordinates, new GH_Mesh(mesh), new object[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0) });
      // Each coordinate (X, Y) is encoded as X + 2Y, mapping (0,0), (1,0) and (0,1) to 0, 1 and 2;
      // five vertices cycling through three give 0, 1, 2, 0, 1.
      var uv = Values(c, 1).Cast<Point3d>().Select(p => p.X + 2 * p.Y).ToArray();
      Assert.Equal(new[] { 0.0, 1.0, 2.0, 0.0, 1.0 }, uv);
      // The upstream mesh keeps its own (empty) coordinates.
      Assert.Equal(0, mesh.TextureCoordinates.Count);
    }
  
    [Fact]
    public void ObjectsMakeAModelObjectFromGeometryAndAName()
    {
      // The second input takes the geometry and the third the name; output 2 gives the name back.
      var c = Solve(ModelObject, null, new GH_Curve(new LineCurve(new Point3d(0, 0, 0), new Point3d(4, 0, 0))), "Beam");
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.IsType<Grasshopper.Rhinoceros.Model.ModelObject>(c.Params.Output[0].VolatileData.AllData(true).Single());
      Assert.Equal("Beam", Values(c, 2).Single().ToString());
      // An invalid name stops the solution with a warning.
      var bad = Solve(ModelObject, null, new GH_Curve(new LineCurve(new Point3d(0, 0, 0), new Point3d(4, 0, 0))), "bad\nname");
      // Only the embedded newline differs from the valid call above, so it is what the name check
      // rejects; the warning text is matched in part.
      Assert.Contains("is not a valid object name", Messages(bad, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(bad, 0));
    }

    [Fact]
    public void QueriesListTheLayersOfTheModelMatchingAName()
    {
      var query = Place(QueryModelLayers);
      // A new model becomes the document the definitions work on.
      var doc = new Rhino.RhinoDoc();
      // Four layers are added and Wall Old is then deleted, so the pattern Wall* matches only
      // Walls and Wall Details: Roof fails the prefix and the deleted layer is skipped.
      foreach (var name in new[] { "Walls", "Roof", "Wall Details", "Wall Old" })
        doc.Layers.Add(name, System.Drawing.Color.Black);
      doc.Layers.Delete(doc.Layers.FindName("Wall Old").Index, true);
      // Input 0 takes the name pattern, with * acting as a wildcard.
      Set(query, 0, "Wall*");
      query.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(query, GH_RuntimeMessageLevel.Error) + Messages(query, GH_RuntimeMessageLevel.Warning));
      var layers = query.Params.Output[0].VolatileData.AllData(true).Cast<Grasshopper.Rhinoceros.ModelContent>().Select(x => x.Path.ToString()).ToArray();
      // The expected order is the order the layers were added in; each entry is the Path of a
      // ModelContent output item.
      Assert.Equal(new[] { "Walls", "Wall Details" }, layers);
    }

    [Fact]
    public void QueriesListTheInstalledFontsMatchingAFamilyAndKind()
    {
      // Regular upright faces of the families matching the name; no installed font is single-stroke.
      var c = Solve(QueryInstalledFonts, "DejaVu Sans*");
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      var fonts = c.Params.Output[0].VolatileData.AllData(true).Cast<Grasshopper.Rhinoceros.ModelFont>().ToArray();
      // Relies on at least one DejaVu Sans family being installed where the tests run; otherwise
      // NotEmpty fails before the face filters are checked.
      Assert.NotEmpty(fonts);
      Assert.All(fonts, f => Assert.StartsWith("DejaVu Sans", f.FamilyName));
      Assert.All(fonts, f => Assert.False(f.Value.Bold || f.Value.Italic));
      // Setting input 5 to true and solving again empties output 0, matching the note that no
      // installed face is single-stroke.
      Set(c, 5, true);
      c.OnPingDocument().NewSolution(false);
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void RenderMakesABitmapTextureFromAnImageFile()
    {
      // A GUID in N format (32 hex digits, no hyphens) keeps the temporary file name unique
      // between runs.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "oak-" + System.Guid.NewGuid().ToString("N") + ".png");
      // The using statement disposes the 4 by 2 bitmap right after saving, before the component
      // reads the PNG.
      using (var image = new System.Drawing.Bitmap(4, 2)) image.Save(file, System.Drawing.Imaging.ImageFormat.Png);
      try
      {
        // Without a name, the texture is named after its file.
        var c = Solve(SimpleBitmapTexture, null, null, file);
        // Both inputs ahead of the path are null here; output 1 must then equal the file name
        // without its .png extension and output 2 the full path.
        Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
        Assert.IsType<Grasshopper.Rhinoceros.Render.ModelRenderTexture>(c.Params.Output[0].VolatileData.AllData(true).Single());
        Assert.Equal(System.IO.Path.GetFileNameWithoutExtension(file), Values(c, 1).Single().ToString());
        Assert.Equal(file, Values(c, 2).Single().ToString());
        // A file of another format is refused.
        c = Solve(SimpleBitmapTexture, null, "Oak", System.IO.Path.ChangeExtension(file, ".txt"));
        // The .txt sibling path is never written; the error text is matched in part and output 0
        // stays empty.
        Assert.Contains("is not the correct format", Messages(c, GH_RuntimeMessageLevel.Error));
        Assert.Empty(Values(c, 0));
      }
      finally { System.IO.File.Delete(file); }
    }

    [Fact]
    public void RenderTexturesKeepTheColoursGivenToTheirSlots()
    {
      // Only Name and Colour 1 are set; inputs and outputs are looked up by name rather than by
      // position.
      var c = Place(GridTexture);
      Set(c, Input(c, "Name"), "Tiles");
      Set(c, Input(c, "Colour 1"), new GH_Colour(System.Drawing.Color.Red));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      var slot = (Grasshopper.Rhinoceros.Render.ModelTextureSlot)Values(c, c.Params.IndexOfOutputParam("Colour 1")).Single();
      // Colours are compared through ToArgb because System.Drawing.Color equality also compares
      // whether a colour is a named one, so Color.Red would not equal the same value built from
      // ARGB.
      Assert.Equal(System.Drawing.Color.Red.ToArgb(), slot.Color.Value.AsSystemColor().ToArgb());
      // The texture carries the slot on to the next component.
      var next = Place(GridTexture, c.OnPingDocument());
      next.Params.Input[Input(next, "Texture")].AddSource(c.Params.Output[0]);
      c.OnPingDocument().NewSolution(false);
      var passed = (Grasshopper.Rhinoceros.Render.ModelTextureSlot)Values(next, next.Params.IndexOfOutputParam("Colour 1")).Single();
      Assert.Equal(System.Drawing.Color.Red.ToArgb(), passed.Color.Value.AsSystemColor().ToArgb());
    }

    [Fact]
    public void RenderComponentsTakeATextureAloneThatHasNoMappingOrProjectionFields()
    {
      // The mapping adjustment and the HDR texture pass it through; the mask texture masks it.
      var checker = (Rhino.Render.RenderTexture)Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.Texture2DCheckerTextureType);
      foreach (var id in new[] { TextureMappingAdjustment, HDRTexture, MaskTexture })
      {
        var c = PlaceAll(id);
        Set(c, 0, new Grasshopper.Rhinoceros.Render.ModelRenderTexture(checker));
        c.OnPingDocument().NewSolution(false);
        // Problems must be empty and output 0 must hold exactly one item for each of the three
        // components.
        Assert.Equal("", Problems(c));
        Assert.Single(Values(c, 0));
      }
    }

    [Fact]
    public void QueriesListTheObjectsOfTheModel()
    {
      // Two named curves in a fresh active model; with no input set, the query must return both.
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      doc.Objects.AddCurve(new LineCurve(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), new Rhino.DocObjects.ObjectAttributes { Name = "A" });
      doc.Objects.AddCurve(new LineCurve(new Point3d(0, 0, 0), new Point3d(2, 0, 0)), new Rhino.DocObjects.ObjectAttributes { Name = "B" });
      var query = Place(QueryModelObjects);
      query.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(query, GH_RuntimeMessageLevel.Error) + Messages(query, GH_RuntimeMessageLevel.Warning));
      var objects = query.Params.Output[query.Params.IndexOfOutputParam("Objects")].VolatileData;
      // Names are sorted before comparing because the query's object order is not what the test
      // checks.
      var names = objects.AllData(true).Cast<Grasshopper.Rhinoceros.Model.ModelObject>().Select(x => x.Name.ToString()).OrderBy(x => x).ToArray();
      Assert.Equal(new[] { "A", "B" }, names);
      // One branch, at the item the component wrote in its first iteration.
      Assert.Equal(new Grasshopper.Kernel.Data.GH_Path(0, 0), objects.Paths.Single());
    }

    [Fact]
    public void QueryOfSelectedObjectsTakesAnObjectSelectedNotPersistently()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      doc.Objects.AddCurve(new LineCurve(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), new Rhino.DocObjects.ObjectAttributes { Name = "A" });
      var b = doc.Objects.AddCurve(new LineCurve(new Point3d(0, 0, 0), new Point3d(2, 0, 0)), new Rhino.DocObjects.ObjectAttributes { Name = "B" });
      // The fourth argument false selects B without persistent selection; the call returning true
      // shows B is now selected.
      Assert.True(doc.Objects.Select(b, true, true, false, false, false, false));
      // Query Model Objects, whose Selected input keeps only the selected objects.
      var query = Place("{3ED98048-ED09-41EF-B378-74C60C8D3E9A}");
      // With Selected set to true the query must leave out A, which was never selected.
      Set(query, Input(query, "Selected"), true);
      query.OnPingDocument().NewSolution(false);
      var objects = query.Params.Output[query.Params.IndexOfOutputParam("Objects")].VolatileData;
      Assert.Equal(new[] { "B" }, objects.AllData(true).Cast<Grasshopper.Rhinoceros.Model.ModelObject>().Select(x => x.Name.ToString()));
    }

    [Fact]
    public void QueriedTextDotsAndHatchesKeepTheirGeometryInTheModelObject()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // A text dot at (1,2,0) and a hatch filling a closed 2 by 2 square, each named, are the
      // model's only objects.
      doc.Objects.AddTextDot("Dot", new Point3d(1, 2, 0), new Rhino.DocObjects.ObjectAttributes { Name = "A" });
      var square = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0), new Point3d(0, 2, 0), new Point3d(0, 0, 0) });
      // Hatch.Create yields a single hatch here, with pattern index 0, rotation 0, scale 1 and
      // tolerance 0.001.
      doc.Objects.AddHatch(Hatch.Create(square, 0, 0, 1, 0.001).Single(), new Rhino.DocObjects.ObjectAttributes { Name = "B" });
      var query = Place(QueryModelObjects);
      var obj = Place(ModelObject, query.OnPingDocument());
      // Qualified because this class's own Wire hides the imported helper of that name; the
      // query's Objects output feeds the Model Object component's first input.
      ComponentDocument.Wire(obj, obj.Params.Input[0].Name, query, query.Params.IndexOfOutputParam("Objects"));
      query.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(query) + Problems(obj));
      var geometry = obj.Params.Output[1].VolatileData.AllData(true).ToArray();
      Assert.Equal(2, geometry.Length);
      Assert.Equal("Dot", geometry.OfType<GH_TextDot>().Single().Value.Text);
      // The hatch's outer boundary is the square, four sides of 2, so its length is 8, checked to
      // 9 decimal places.
      Assert.Equal(8.0, geometry.OfType<GH_Hatch>().Single().Value.Get3dCurves(true).Single().GetLength(), 9);
    }

    [Fact]
    public void BakeAddsASolvedCurveToTheModelWithItsAttributes()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // Geometry goes in input 1 and the name in input 2, the same positions the earlier Model
      // Object test passes to Solve.
      var obj = Place(ModelObject);
      Set(obj, 1, new GH_Curve(new LineCurve(new Point3d(0, 0, 0), new Point3d(4, 0, 0))));
      Set(obj, 2, "Beam");
      var bake = Place(BakeContent, obj.OnPingDocument());
      bake.Params.Input[0].AddSource(obj.Params.Output[0]);
      // The Bake input is added from the component's menu (without it, its button bakes).
      var zui = (IGH_VariableParameterComponent)bake;
      // Index 1 serves both for CreateParameter and for the insertion position, placing Bake
      // directly after the content input.
      bake.Params.RegisterInputParam(zui.CreateParameter(GH_ParameterSide.Input, 1), 1);
      Set(bake, Input(bake, "Bake"), true);
      obj.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(bake, GH_RuntimeMessageLevel.Error) + Messages(bake, GH_RuntimeMessageLevel.Warning));
      // Single holds because the fresh document has no object besides the baked curve.
      var baked = doc.Objects.Single();
      Assert.Equal("Beam", baked.Attributes.Name);
      Assert.Equal(4.0, ((Curve)baked.Geometry).GetLength(), 12);
      // The output is the content as it now stands in the model.
      var content = (Grasshopper.Rhinoceros.Model.ModelObject)bake.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.Equal(baked.Id, content.Id);
    }

    /// <summary>A Bake Content component with its Bake input (added from its menu) set, baking what the source gives.</summary>
    static IGH_Component Baking(IGH_Component source)
    {
      // Placed in the source's document so one solution runs both; the Bake input is registered
      // before Set looks it up by name, and input 0 is then fed by the source's first output.
      var bake = Place(BakeContent, source.OnPingDocument());
      var zui = (IGH_VariableParameterComponent)bake;
      bake.Params.RegisterInputParam(zui.CreateParameter(GH_ParameterSide.Input, 1), 1);
      Set(bake, Input(bake, "Bake"), true);
      bake.Params.Input[0].AddSource(source.Params.Output[0]);
      return bake;
    }

    [Fact]
    public void ModelObjectTakesALineAsACurveAndBakesIt()
    {
      // A GH_Line rather than a curve goes into Geometry; the baked object still reads as a Curve,
      // of length 3 from (0,0,0) to (3,0,0).
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      var obj = Place(ModelObject);
      Set(obj, Input(obj, "Geometry"), new GH_Line(new Line(new Point3d(0, 0, 0), new Point3d(3, 0, 0))));
      var bake = Baking(obj);
      obj.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(obj) + Problems(bake));
      Assert.Equal(3.0, ((Curve)doc.Objects.Single().Geometry).GetLength(), 12);
    }

    [Fact]
    public void BakeOfABlockInstanceAddsItsDefinitionAndTheInstance()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // Chain: block definition Part holding a point at (1,2,3), an instance of it moved 5 along
      // x, a Model Object built from that instance, then Bake Content; one solution of the shared
      // document runs it all.
      var block = Place(ModelBlockDefinition);
      Set(block, Input(block, "Objects"), new GH_Point(new Point3d(1, 2, 3)));
      Set(block, Input(block, "Name"), "Part");
      var instance = Place(ModelBlockInstance, block.OnPingDocument());
      ComponentDocument.Wire(instance, "Block Definition", block);
      Set(instance, Input(instance, "Transform"), new GH_Transform(Transform.Translation(5, 0, 0)));
      var obj = Place(ModelObject, block.OnPingDocument());
      ComponentDocument.Wire(obj, "Geometry", instance);
      var bake = Baking(obj);
      block.OnPingDocument().NewSolution(false);

      Assert.Equal("", Problems(bake));
      // The definition is found by name and keeps its point untransformed at (1,2,3); the
      // translation lives only on the instance reference.
      var definition = doc.InstanceDefinitions.Find("Part");
      Assert.Equal(new Point3d(1, 2, 3), ((Point)definition.GetObjects().Single().Geometry).Location);
      // Single shows the definition's point is not listed among the model's objects, leaving only
      // the instance, whose parent id and transform are checked.
      var reference = (InstanceReferenceGeometry)doc.Objects.Single().Geometry;
      Assert.Equal(definition.Id, reference.ParentIdefId);
      Assert.Equal(Transform.Translation(5, 0, 0), reference.Xform);
    }

    /// <summary>The block "Part" (a point at 1,2,3) and an instance of it moved by 5 along x, baked into a new active document.</summary>
    static IGH_Component BakedBlockInstance()
    {
      // Builds the same chain as the block bake test in a new active document but does not solve;
      // callers place further components and then call NewSolution.
      Rhino.RhinoDoc.ActiveDoc = new Rhino.RhinoDoc();
      var block = Place(ModelBlockDefinition);
      Set(block, Input(block, "Objects"), new GH_Point(new Point3d(1, 2, 3)));
      Set(block, Input(block, "Name"), "Part");
      var instance = Place(ModelBlockInstance, block.OnPingDocument());
      ComponentDocument.Wire(instance, "Block Definition", block);
      Set(instance, Input(instance, "Transform"), new GH_Transform(Transform.Translation(5, 0, 0)));
      var obj = Place(ModelObject, block.OnPingDocument());
      ComponentDocument.Wire(obj, "Geometry", instance);
      return Baking(obj);
    }

    [Fact]
    public void QueryOfBlockDefinitionsListsABakedBlockWithItsObjects()
    {
      var bake = BakedBlockInstance();
      // The query is placed in the bake component's document before the single solution runs.
      var query = Place(QueryModelBlockDefinitions, bake.OnPingDocument());
      bake.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(bake) + Problems(query));
      var definition = (Grasshopper.Rhinoceros.Model.ModelInstanceDefinition)Values(query, 0).Single();
      Assert.Equal("Part", definition.Name.ToString());
      // The definition read back is named Part and holds the one point.
      Assert.Single(definition.Objects);
    }

    [Fact]
    public void ExplodeObjectGivesTheObjectsOfABakedBlockWhereTheInstancePlacesThem()
    {
      var bake = BakedBlockInstance();
      // Explode reads the baked instance from the bake output through its Object input.
      var explode = Place(ExplodeObject, bake.OnPingDocument());
      ComponentDocument.Wire(explode, "Object", bake);
      bake.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(bake) + Problems(explode));
      var part = (IGH_PreviewData)Values(explode, 0).Single();
      // The block's point (1,2,3) moved by (5,0,0) lands at (6,2,3); a point's clipping box
      // collapses to that point, so its centre is the placed location.
      Assert.Equal(new Point3d(6, 2, 3), part.ClippingBox.Center);
    }

    /// <summary>A block definition of the mesh, wired into the export component writing the file.</summary>
    static IGH_Component Export(Mesh mesh, string path, bool overwrite)
    {
      // Wraps the mesh in a block definition named Part and solves at once, so the returned
      // component already holds the export outcome; tests read output 2 as whether a file was
      // written.
      var block = Place(ModelBlockDefinition);
      Set(block, Input(block, "Objects"), new GH_Mesh(mesh));
      Set(block, Input(block, "Name"), "Part");
      var export = Place(ExportBlockDefinition, block.OnPingDocument());
      export.Params.Input[0].AddSource(block.Params.Output[0]);
      Set(export, Input(export, "File Path"), path);
      Set(export, Input(export, "Overwrite"), overwrite);
      // The Export input is added from the component's menu (without it, its button exports).
      var zui = (IGH_VariableParameterComponent)export;
      // The Export input is created and registered at index 4, and only then can Set find it by
      // name.
      export.Params.RegisterInputParam(zui.CreateParameter(GH_ParameterSide.Input, 4), 4);
      Set(export, Input(export, "Export"), true);
      export.OnPingDocument().NewSolution(false);
      return export;
    }

    [Fact]
    public void ExportWritesABlockDefinitionAsObjAndStlFiles()
    {
      var mesh = new Mesh();
      // One quad 2 by 3 in the XY plane, vertices in counter-clockwise order.
      mesh.Vertices.Add(0, 0, 0); mesh.Vertices.Add(2, 0, 0); mesh.Vertices.Add(2, 3, 0); mesh.Vertices.Add(0, 3, 0);
      mesh.Faces.AddFace(0, 1, 2, 3);
      // A unique temporary folder, deleted recursively in the finally block whatever the
      // assertions do.
      var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "io-export-" + System.Guid.NewGuid().ToString("N"));
      System.IO.Directory.CreateDirectory(folder);
      try
      {
        var obj = System.IO.Path.Combine(folder, "part.obj");
        var c = Export(mesh, obj, false);
        Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
        Assert.True((bool)Values(c, 2).Single());
        var lines = System.IO.File.ReadAllLines(obj);
        var vertices = lines.Where(l => l.StartsWith("v ")).Select(l => l.Substring(2)).ToArray();
        // OBJ vertex lines keep the mesh's vertex order, and the single face line uses 1-based
        // indices, so vertices 0 to 3 appear as 1 2 3 4 in one quad.
        Assert.Equal(new[] { "0 0 0", "2 0 0", "2 3 0", "0 3 0" }, vertices);
        Assert.Equal(new[] { "f 1 2 3 4" }, lines.Where(l => l.StartsWith("f ")).ToArray());

        // An existing file is kept unless Overwrite is set.
        c = Export(mesh, obj, false);
        // The second export to the same path with Overwrite false leaves the file, warns and
        // reports false.
        Assert.Contains("already exists", Messages(c, GH_RuntimeMessageLevel.Warning));
        Assert.False((bool)Values(c, 2).Single());

        // STL is written in millimetres, a quad as two triangles (binary: 80-byte header, count).
        var stl = System.IO.Path.Combine(folder, "part.stl");
        c = Export(mesh, stl, true);
        Assert.True((bool)Values(c, 2).Single());
        var bytes = System.IO.File.ReadAllBytes(stl);
        // Binary STL: the triangle count is a 32-bit unsigned integer at byte 80, here 2; each
        // triangle takes 50 bytes (normal and three vertices as twelve 4-byte floats, plus a
        // 2-byte attribute), so the file is 84 + 2 × 50 = 184 bytes.
        Assert.Equal(2u, System.BitConverter.ToUInt32(bytes, 80));
        Assert.Equal(84 + 2 * 50, bytes.Length);

        // An extension no exporter writes is an error.
        c = Export(mesh, System.IO.Path.Combine(folder, "part.xyz"), true);
        // The error message names the extension that has no exporter.
        Assert.Contains("'.xyz' file extension is not supported", Messages(c, GH_RuntimeMessageLevel.Error));
      }
      finally { System.IO.Directory.Delete(folder, true); }
    }
  }
}
