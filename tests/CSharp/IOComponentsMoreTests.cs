/*
 * Solves light, material, dimension, hatch, section-style, patch and render-query components in a
 * Grasshopper document and checks their outputs and runtime messages. Messages are checked both on
 * a component and on its single inputs. Range errors appear on the input that failed. Inputs are
 * set by parameter name and solved with NewSolution(false), or passed in parameter order through
 * Solve. Several tests chain two components with Wire or AddSource, so the downstream one reads
 * the upstream result in the same solution. Others change one input and solve again to see a
 * rejection. Hatch pattern files live in a temporary folder that the finally block deletes.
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
  /// More model components of part 032 (IOComponents.gha): lights, render settings, materials and
  /// the render queries, placed in a document and solved on real inputs.
  /// </summary>
  public class IOComponentsMoreTests
  {
    /// <summary>
    /// Component identifiers for Place, PlaceAll and Solve; the tests refer to components only by
    /// these.
    /// </summary>
    const string Sun = "{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}";
    const string Spotlight = "{d0d871b2-d974-4f35-9d31-d584cf2e7493}";
    const string MaterialShader = "{7062df7c-7f0e-484b-9354-902a8762499a}";
    const string QueryRenderMaterials = "{B4804676-05F8-4EDD-80AC-7C7227066A6B}";
    const string AngularDimensionFromPoints = "{20a1c36b-4ee3-449f-a910-ef50b4adddf7}";
    const string RadialDimension = "{eba95904-9ef5-40f8-8590-079055192299}";
    const string AlignedDimension = "{76c87974-75f6-40b1-a6f6-3ced07a6c903}";
    const string ImportHatchPattern = "{E8220404-E41F-4845-B733-DB281B49E73B}";
    const string ExportHatchPattern = "{C20ABB6A-C8DA-48AE-9ED8-285BC09E00FF}";
    const string ObjectSectionStyle = "{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}";
    const string ModelHatchLine = "{3ed4d673-02f6-48f7-aa81-69587f83e201}";
    const string Hatch = "{3BBD57F0-D6D7-4863-AB2B-D094015B286C}";
    const string ModelHatchPattern = "{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}";
    const string PlasticMaterial = "{0a1233c1-fc67-4d95-a35e-0405ac70ab16}";
    const string ContinuousPatch = "{078E89E9-61EC-4812-BD9A-9B552CF22349}";

    static object Output(IGH_Component c, string name) => Values(c, c.Params.IndexOfOutputParam(name)).Single();
    /// <summary>
    /// Reads error messages attached to one input parameter rather than to the component. This is
    /// where the range checks of the sun and spotlight report.
    /// </summary>
    static string InputErrors(IGH_Component c, string name) => Messages(c.Params.Input[Input(c, name)], GH_RuntimeMessageLevel.Error);

    [Fact]
    public void RenderMakesASunFromAnEarthLocation()
    {
      var c = PlaceAll(Sun);
      Set(c, Input(c, "Latitude"), 45.0);
      // Longitude and North are periodic: 190° is 170°W, 370° is 10°.
      Set(c, Input(c, "Longitude"), 190.0);
      Set(c, Input(c, "North"), 370.0);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.IsType<Grasshopper.Rhinoceros.Render.ModelRenderSun>(Values(c, 0).Single());
      // A latitude of 45 lies in range and comes back unchanged, unlike the wrapped longitude and
      // north.
      Assert.Equal(45.0, (double)Output(c, "Latitude"), 9);
      // 190 − 360 = −170: the output reports the wrapped angle, not the value given.
      Assert.Equal(-170.0, (double)Output(c, "Longitude"), 9);
      Assert.Equal(10.0, (double)Output(c, "North"), 9);
    }

    [Fact]
    public void RenderReportsSunAndLightValuesOutOfTheirRanges()
    {
      var sun = PlaceAll(Sun);
      // A latitude of 100 lies beyond 90, and a negative intensity is out of range, so the two
      // errors can be checked on separate inputs.
      Set(sun, Input(sun, "Latitude"), 100.0);
      Set(sun, Input(sun, "Intensity"), -1.0);
      sun.OnPingDocument().NewSolution(false);
      Assert.Contains("Latitude is out of range", InputErrors(sun, "Latitude"));
      Assert.Contains("Intensity is out of range", InputErrors(sun, "Intensity"));

      // The spotlight reports a negative intensity and stores none.
      var spot = PlaceAll(Spotlight);
      Set(spot, Input(spot, "Location"), new Point3d(0, 0, 5));
      Set(spot, Input(spot, "Target"), new Point3d(0, 0, 0));
      Set(spot, Input(spot, "Intensity"), -2.0);
      spot.OnPingDocument().NewSolution(false);
      Assert.Contains("Intensity is out of range", InputErrors(spot, "Intensity"));
      // The rejected intensity leaves 0 on the output, while the valid location still passes
      // through.
      Assert.Equal(0.0, (double)Output(spot, "Intensity"), 12);
      Assert.Equal(new Point3d(0, 0, 5), (Point3d)Output(spot, "Location"));
    }

    [Fact]
    public void MaterialsMakeANamedMaterialFromAShader()
    {
      var shader = new GH_Material(System.Drawing.Color.Red);
      // Solve takes values in input order. The first input is left null, the name is "Brick" and
      // the shader comes third. Output 1 carries the name back.
      var c = Solve(MaterialShader, null, "Brick", shader);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.IsType<Grasshopper.Rhinoceros.Render.ModelRenderMaterial>(Values(c, 0).Single());
      Assert.Equal("Brick", Values(c, 1).Single().ToString());
      // A shader alone has no name to give the new material.
      c = Solve(MaterialShader, null, null, shader);
      // Without a name the component only warns and produces no material.
      Assert.Contains("Assign a 'Name'", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void AnnotationsDimensionTheAngleBetweenPointsAndTheRadiusOfACircle()
    {
      // A lies 10 units along +X from the centre and B 10 units along +Y, so the angle between
      // them is 90°.
      var c = PlaceAll(AngularDimensionFromPoints);
      Set(c, Input(c, "Center"), new Point3d(1, 1, 0));
      Set(c, Input(c, "Point A"), new Point3d(11, 1, 0));
      Set(c, Input(c, "Point B"), new Point3d(1, 11, 0));
      Set(c, Input(c, "Dimension Location"), new Point3d(5, 5, 0));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      var angular = (AngularDimension)Values(c, 0).Single();
      Assert.Equal(90.0, angular.AngleDegrees, 9);
      Assert.Equal(new Point3d(1, 1, 0), angular.Plane.Origin);

      var r = PlaceAll(RadialDimension);
      // A circle of radius 3 about (2, 0, 0). The point (2, 3, 0) lies on it, so the radius is 3
      // and the plane origin keeps X = 2.
      Set(r, Input(r, "Curve"), new GH_Curve(new ArcCurve(new Circle(new Point3d(2, 0, 0), 3.0))));
      Set(r, Input(r, "Curve Point"), new Point3d(2, 3, 0));
      Set(r, Input(r, "Dimension Location"), new Point3d(2, 8, 0));
      r.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(r, GH_RuntimeMessageLevel.Error) + Messages(r, GH_RuntimeMessageLevel.Warning));
      var radial = (Rhino.Geometry.RadialDimension)Values(r, 0).Single();
      Assert.Equal(3.0, radial.NumericValue, 6);
      Assert.Equal(2.0, radial.Plane.Origin.X, 6);
    }

    [Fact]
    public void AnnotationsAlignedDimensionKeepsItsPlaneWhenOnlyItsTextIsSet()
    {
      // A dimension standing in a vertical plane.
      var a = PlaceAll(AlignedDimension);
      // The plane's X axis is world X and its Y axis is world Z, so its normal is X × Z = −Y. The
      // downstream component must keep this normal.
      Set(a, Input(a, "Plane"), new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis));
      Set(a, Input(a, "Point A"), new Point3d(0, 0, 0));
      Set(a, Input(a, "Point B"), new Point3d(5, 0, 0));
      Set(a, Input(a, "Offset"), 2.0);
      // A second aligned-dimension component, placed in the same document and fed by the first. It
      // sets only the text override, so its plane must come from the upstream dimension.
      var text = PlaceAll(AlignedDimension, a.OnPingDocument());
      Wire(text, "Aligned Dimension", a);
      Set(text, Input(text, "Text Override"), "Wall");
      a.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(text, GH_RuntimeMessageLevel.Error) + Messages(text, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(-Vector3d.YAxis, ((Plane)Output(text, "Plane")).ZAxis);
    }

    [Fact]
    public void AnnotationsRadiusDimensionBecomesADiameterDimensionWithItsText()
    {
      var r = PlaceAll(RadialDimension);
      Set(r, Input(r, "Curve"), new GH_Curve(new ArcCurve(new Circle(new Point3d(2, 0, 0), 3.0))));
      Set(r, Input(r, "Curve Point"), new Point3d(2, 3, 0));
      // The override keeps "<>" literally in PlainText after the conversion.
      Set(r, Input(r, "Text Override"), "Hole <>");
      var d = PlaceAll(RadialDimension, r.OnPingDocument());
      Wire(d, "Radial Dimension", r);
      // Switching the type to diameter turns the radius of 3 into a measured value of 2 × 3 = 6.
      Set(d, Input(d, "Dimension Type"), (int)AnnotationType.Diameter);
      r.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(d, GH_RuntimeMessageLevel.Error) + Messages(d, GH_RuntimeMessageLevel.Warning));
      var diameter = (Rhino.Geometry.RadialDimension)Values(d, 0).Single();
      Assert.True(diameter.IsDiameterDimension);
      Assert.Equal(6.0, diameter.NumericValue, 6);
      Assert.Equal("Hole <>", diameter.PlainText);
    }

    [Fact]
    public void DraftingImportsAndExportsHatchPatternFiles()
    {
      // A GUID in "N" format (32 hex digits without hyphens) gives each run its own folder.
      var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "io-hatch-" + System.Guid.NewGuid().ToString("N"));
      System.IO.Directory.CreateDirectory(folder);
      try
      {
        var source = System.IO.Path.Combine(folder, "source.pat");
        // In a pattern file a line starting with "*" opens a pattern named by the text before the
        // comma. Grid has two line rows, at 0° and 90°, and Diagonal has one.
        System.IO.File.WriteAllLines(source, new[] { "*Grid, Square grid", "0, 0,0, 0,1", "90, 0,0, 0,1", "*Diagonal, Lines at 45", "45, 0,0, 0,0.5" });
        var import = Solve(ImportHatchPattern, source);
        Assert.Equal("", Messages(import, GH_RuntimeMessageLevel.Error) + Messages(import, GH_RuntimeMessageLevel.Warning));
        // AllData(true) skips empty items, so only the parsed patterns are cast.
        var patterns = import.Params.Output[0].VolatileData.AllData(true).Cast<Grasshopper.Rhinoceros.Drafting.ModelHatchPattern>().ToArray();
        Assert.Equal(new[] { "Grid", "Diagonal" }, patterns.Select(x => x.Name.ToString()).ToArray());

        // The patterns go out to another file when Export is set; an existing file is kept.
        var target = System.IO.Path.Combine(folder, "target.pat");
        var export = PlaceAll(ExportHatchPattern);
        import = Place(ImportHatchPattern, export.OnPingDocument());
        Set(import, 0, source);
        export.Params.Input[Input(export, "Hatch Patterns")].AddSource(import.Params.Output[0]);
        Set(export, Input(export, "File Path"), target);
        // Export set to true is what makes the component write during this solution.
        Set(export, Input(export, "Export"), true);
        export.OnPingDocument().NewSolution(false);
        Assert.Equal("", Messages(export, GH_RuntimeMessageLevel.Error) + Messages(export, GH_RuntimeMessageLevel.Warning));
        var written = Rhino.DocObjects.HatchPattern.ReadFromFile(target, true);
        Assert.Equal(new[] { "Grid", "Diagonal" }, written.Select(x => x.Name).ToArray());
        Assert.Equal(2, written[0].HatchLineCount);
        // Setting the same path again and solving makes the component write to the file it has
        // just created.
        Set(export, Input(export, "File Path"), target);
        export.OnPingDocument().NewSolution(false);
        Assert.Contains("already exists", Messages(export, GH_RuntimeMessageLevel.Warning));

        // A path to a file that was never written gives an error on import.
        Assert.Contains("file is missing", Messages(Solve(ImportHatchPattern, System.IO.Path.Combine(folder, "none.pat")), GH_RuntimeMessageLevel.Error));
      }
      finally { System.IO.Directory.Delete(folder, true); }
    }

    [Fact]
    public void DraftingMakesAHatchLineFromADirectionInThePlane()
    {
      var c = Place(ModelHatchLine);
      // The start has Z = 7, and the output puts it at Z = 0 as (1, 2, 0).
      Set(c, Input(c, "Start"), new Point3d(1, 2, 7));
      Set(c, Input(c, "Direction"), new Vector3d(0, -3, 4));
      Set(c, Input(c, "Offset"), 0.5);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(new Point3d(1, 2, 0), (Point3d)Output(c, "Start"));
      // The angle runs from +X around +Z: straight down in the plane is three quarters of a turn.
      var direction = (Vector3d)Output(c, "Direction");
      // (0, −3, 4) loses its Z part and becomes (0, −3), which normalised is (0, −1).
      Assert.Equal(0.0, direction.X, 9);
      Assert.Equal(-1.0, direction.Y, 9);
      // A zero offset would stack every repetition of the line.
      Set(c, Input(c, "Offset"), 0.0);
      c.OnPingDocument().NewSolution(false);
      // Solving again with a zero offset replaces the result with an error.
      Assert.Contains("Offset value must not equal zero", Messages(c, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void DraftingHatchesAPlanarBoundary()
    {
      // A 4 × 2 rectangle in the world XY plane, so its hatch must enclose an area of 8.
      var boundary = new PlaneSurface(Plane.WorldXY, new Interval(0, 4), new Interval(0, 2));
      var c = Place(Hatch);
      Set(c, Input(c, "Boundary"), new GH_Surface(boundary));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      var hatch = (Rhino.Geometry.Hatch)Values(c, 0).Single();
      // The first curve of Get3dCurves(true) is the outer boundary. Its area matches the 4 × 2
      // rectangle.
      Assert.Equal(8.0, AreaMassProperties.Compute(hatch.Get3dCurves(true)[0]).Area, 9);
    }

    [Fact]
    public void ObjectsTakeTheirSectionStyleFromTheGivenSource()
    {
      var c = PlaceAll(ObjectSectionStyle);
      // The number 3 maps to FromSectioner, which the output reports as its integer value.
      Set(c, Input(c, "Source"), 3);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal((int)Rhino.DocObjects.ObjectSectionAttributesSource.FromSectioner, System.Convert.ToInt32(Output(c, "Source")));
      // A number naming no source is refused.
      Set(c, Input(c, "Source"), 7);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("'7' is not a valid drafting section style source value", Messages(c, GH_RuntimeMessageLevel.Error));
      // The rejected value leaves the first output empty, besides the error.
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void ContinuousPatchPassesOverAnEmptyConstraint()
    {
      var c = Place(ContinuousPatch);
      var corners = new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0) };
      Set(c, Input(c, "Edges"), Enumerable.Range(0, 4).Select(i => (object)new LineCurve(corners[i], corners[(i + 1) % 4])).ToArray());
      // An upstream item that failed reaches the constraints as an empty item.
      var source = new Grasshopper.Kernel.Parameters.Param_Geometry();
      source.PersistentData.Append(new GH_Point(new Point3d(5, 5, 0)));
      // A null appended to persistent data gives the empty item that the constraints must skip.
      source.PersistentData.Append(null);
      // The source parameter joins the document so that it takes part in the solution feeding the
      // patch.
      c.OnPingDocument().AddObject(source, false);
      c.Params.Input[Input(c, "Constraints")].AddSource(source);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // The patch is still built from the edges and the one valid point.
      Assert.IsAssignableFrom<Brep>(Output(c, "Patch"));
    }

    [Fact]
    public void QueriesListTheRenderMaterialsAndFollowTheirDeletion()
    {
      var doc = new Rhino.RhinoDoc();
      // The query reads the active Rhino document, so the new document is made active before any
      // solution.
      Rhino.RhinoDoc.ActiveDoc = doc;
      foreach (var name in new[] { "Oak", "Pine", "Steel" })
      {
        var material = Rhino.Render.RenderMaterial.CreateBasicMaterial(new Rhino.DocObjects.Material());
        material.Name = name;
        // Three named basic materials, listed by the query in the order they were added.
        doc.RenderMaterials.Add(material);
      }
      var query = Place(QueryRenderMaterials);
      var gh = query.OnPingDocument();
      gh.NewSolution(false);
      Assert.Equal("", Messages(query, GH_RuntimeMessageLevel.Error) + Messages(query, GH_RuntimeMessageLevel.Warning));
      // A local function that reads the query's output again after each solution.
      string[] Names() => query.Params.Output[0].VolatileData.AllData(true).Cast<Grasshopper.Rhinoceros.Render.ModelRenderMaterial>().Select(x => x.Name.ToString()).ToArray();
      Assert.Equal(new[] { "Oak", "Pine", "Steel" }, Names());

      // Deleting a material expires the query (a disabled document expires at once).
      gh.Enabled = false;
      doc.RenderMaterials.Remove(doc.RenderMaterials.Single(m => m.Name == "Pine"));
      // Blank is the phase of an expired component. It shows that removing Pine expired the query
      // without a new solution.
      Assert.Equal(GH_SolutionPhase.Blank, query.Phase);
      gh.Enabled = true;
      // After enabling the document and solving again, the list no longer holds Pine.
      gh.NewSolution(false);
      Assert.Equal(new[] { "Oak", "Steel" }, Names());
    }

    [Fact]
    public void DraftingHatchPatternTakesAScalingStyleAlone()
    {
      var c = PlaceAll(ModelHatchPattern);
      Set(c, Input(c, "Hatch Pattern"), new Grasshopper.Rhinoceros.Drafting.ModelHatchPattern(new Grasshopper.Rhinoceros.Drafting.ModelHatchPattern.Attributes { Name = "Grid" }));
      // Only the scaling style is set next to the pattern. Its value of 1 comes back with no
      // problems reported.
      Set(c, Input(c, "Scaling Style"), 1);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(1, System.Convert.ToInt32(Output(c, "Scaling Style")));
    }

    [Fact]
    public void MaterialsGivePlasticItsClarity()
    {
      var c = PlaceAll(PlasticMaterial);
      Set(c, Input(c, "Name"), "Cup");
      Set(c, Input(c, "Clarity"), 0.25);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      var material = ((Grasshopper.Rhinoceros.Render.ModelRenderMaterial)Values(c, 0).Single()).ToAttributes().RenderMaterial;
      // The clarity lands in the render material's "clarity-amount" field. Reading it back as 0.25
      // shows that the input reached that field.
      Assert.Equal(0.25, (double)material.Fields.GetField("clarity-amount").ValueAsObject(), 9);
    }
  }
}
