/*
 * Places the components of CurveComponents.gha in Grasshopper documents and checks their outputs
 * and runtime messages on concrete inputs, mostly through the ComponentDocument helpers: Solve
 * places a component, stores one value or list per input index (skipping nulls) and solves, and
 * Values reads an output back as plain values. Some tests wire several components together, save
 * the document to a file and reopen it through Solved and Opened, so the assertions see what a
 * reopened file computes. Others press context-menu items and answer the dialogs they open with a
 * WinForms timer or an Eto headless Showing handler, opening an editor window first when none
 * exists. A few call library types directly, some of them through reflection.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The curve components of parts 010 and 040 (CurveComponents.gha), placed in a document and
  /// solved on real inputs.
  /// </summary>
  public class CurveComponentsTests
  {
    /// <summary>
    /// Component ids as the component server registers them; Cache and CacheAccess are written
    /// without braces, which new Guid accepts as well.
    /// </summary>
    const string CircleCNR = "{D114323A-E6EE-4164-946B-E4CA0CE15EFA}";
    const string CirclePR = "{807B86E3-BE8D-4970-92B5-F8CDCB45B06B}";
    const string Discontinuity = "{269EAA85-9997-4d77-A9BA-4C58CB45C9D3}";
    const string Shatter = "{2AD2A4D4-3DE1-42f6-A4B8-F71835F35710}";
    const string SubCurve = "{429CBBA9-55EE-4e84-98EA-876C44DB879A}";
    const string Offset = "{1A38D325-98DE-455c-93F1-BCA431BC1243}";
    const string Spectral = "{C80A29C5-D1A0-4AA4-B3B6-31F039D443BE}";
    const string PointOrder = "{0AD9F1AB-2204-45BB-B282-474469E2FA7B}";
    const string FilletEdge = "{4B87EB13-F87C-4FF1-AE0E-6C9F1F2AECBD}";
    const string CurvePointAt = "{7F6A9D34-0470-4bb7-AADD-07496BCBE572}";
    const string Cache = "fe6ffbec-78e6-494a-ae7e-3f2c04d6fc12";
    const string CacheAccess = "E875EDEA-33ED-4015-A075-C2A63A8FC567";
    const string CageMorph = "{4C4F3756-0500-4114-B76C-3F8097C95DFD}";
    const string CageMorphHost = "{22B30609-8B3E-43E5-8A41-E32FCB8A9715}";
    const string MorphObjects = "{8C48182C-5909-4784-8FEE-0416DDB0191C}";
    const string ShrinkWrap = "{af684a85-eb3c-4d62-8931-cc2820855100}";
    const string Make2D = "{96E40F6B-BA46-4102-BF15-EBF90471F4A0}";
    const string CurvePlane = "{B7C12ED1-B09A-4e15-996F-3FA9F3F16B1C}";
    const string LinePlane = "{75D0442C-1AA3-47cf-BD94-457B42C16E9F}";
    const string Clamp = "{116df248-630e-4045-8c81-58693d1ff3a4}";
    const string Interpolate = "{2B2A4145-3DFF-41d4-A8DE-1EA9D29EEF33}";
    const string Circle3Pt = "{47886835-E3FF-4516-A3ED-1B419F055464}";
    const string TangentsEx = "{D6D68C93-D00F-4cd5-BA89-903C7F6BE64C}";
    const string TangentsIn = "{E0168047-C46A-48c6-8595-2FB3D8574F23}";
    const string BezierSpan = "{30CE59CE-22A1-49ee-9E21-E6D16B3684A8}";

    /// <summary>
    /// A straight curve from the origin to (10,0,0), shared by several tests; it is only read,
    /// never changed.
    /// </summary>
    static readonly LineCurve Line10 = new LineCurve(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
    // BiArc is used directly: the library must be loaded by the component server first.
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    [Fact]
    public void PrimitivesMakeACircleFromCentreNormalAndRadius()
    {
      // The sign of the radius is dropped.
      var c = Solve(CircleCNR, new Point3d(1, 2, 3), new Vector3d(0, 0, 2), -2.0);
      // Values returns each item's ScriptVariable, so a circle output comes back as a Circle
      // struct.
      var circle = (Circle)Values(c, 0).Single();
      Assert.Equal(2.0, circle.Radius, 12);
      Assert.Equal(new Point3d(1, 2, 3), circle.Center);
      // The normal (0,0,2) comes out unitized, and the radius -2 comes out as 2.
      Assert.Equal(1.0, circle.Normal.Z, 12);
    }

    [Fact]
    public void AnalysisFindsTheCornersOfAPolyline()
    {
      var polyline = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0), new Point3d(4, 2, 0) });
      // Level 1 reports the polyline's kinks; the two ends are included, giving all four vertices.
      var c = Solve(Discontinuity, polyline, 1);
      Assert.Equal(new object[] { new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0), new Point3d(4, 2, 0) }, Values(c, 0).ToArray());
      // A level out of range is clamped, with a warning.
      var clamped = Solve(Discontinuity, polyline, 7);
      Assert.Equal(4, Values(clamped, 0).Count);
      Assert.Contains("Invalid discontinuity level", Messages(clamped, GH_RuntimeMessageLevel.Warning));
    }

    [Fact]
    public void DivisionShattersACurveAtItsParameters()
    {
      var d = Line10.Domain;
      // ParameterAt takes normalized values: 0.5 and 0.2 fall at lengths 5 and 2, while 1.5 lies
      // past the end and is dropped. Cutting at 2 and 5 gives pieces of 2, 3 and 5 in curve order.
      var c = Solve(Shatter, Line10, new object[] { d.ParameterAt(0.5), d.ParameterAt(0.2), d.ParameterAt(1.5) });
      // Parameters outside the domain are ignored; the pieces come in order.
      Assert.Equal(new[] { 2.0, 3.0, 5.0 }, Values(c, 0).Cast<Curve>().Select(s => System.Math.Round(s.GetLength(), 9)).ToArray());
    }

    [Fact]
    public void SplinesAndUtilitiesCutAndOffsetCurves()
    {
      var d = Line10.Domain;
      // The sub-interval from normalized 0.2 to 0.5 spans lengths 2 to 5, so the piece is 3 long
      // and starts at (2,0,0).
      var sub = Solve(SubCurve, Line10, new Interval(d.ParameterAt(0.2), d.ParameterAt(0.5)));
      var piece = (Curve)Values(sub, 0).Single();
      Assert.Equal(3.0, piece.GetLength(), 9);
      Assert.Equal(new Point3d(2, 0, 0), piece.PointAtStart);
      // Half of a circle keeps the circle's points at the same parameters.
      var half = (Curve)Values(Solve(SubCurve, new Circle(Plane.WorldXY, 2.0), new Interval(0, Math.PI)), 0).Single();
      Assert.Equal(new Interval(0, Math.PI), half.Domain);
      Assert.Equal(0.0, half.PointAt(Math.PI / 2).DistanceTo(new Point3d(0, 2, 0)), 9);
      Assert.Equal(0.0, half.PointAtEnd.DistanceTo(new Point3d(-2, 0, 0)), 9);
      // So does a piece of a cubic spline across its knots.
      var spline = NurbsCurve.Create(false, 3, new[] { new Point3d(0, 0, 0), new Point3d(1, 2, 0), new Point3d(3, -1, 1), new Point3d(4, 2, 0), new Point3d(6, 0, 0) });
      var span = (Curve)Values(Solve(SubCurve, spline, new Interval(0.5, 1.5)), 0).Single();
      foreach (double t in new[] { 0.5, 1.0, 1.2, 1.5 }) Assert.Equal(0.0, span.PointAt(t).DistanceTo(spline.PointAt(t)), 9);

      // Offset inputs are curve, distance, plane and the corner style as an integer; distance 2 in
      // World XY puts Line10 at Y = -2.
      var offset = Solve(Offset, Line10, 2.0, Plane.WorldXY, 1);
      var moved = (Curve)Values(offset, 0).Single();
      Assert.Equal(new Point3d(0, -2, 0), moved.PointAtStart);
      Assert.Equal(new Point3d(10, -2, 0), moved.PointAtEnd);

      // A curve in no plane needs a plane to be offset in.
      var bent = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 1), new Point3d(0, 1, 3) });
      // Passing null leaves the plane input empty; the polyline rises in Z so it has no plane of
      // its own, and the component gives no output and an error.
      var failed = Solve(Offset, bent, 2.0, null, 1);
      Assert.Empty(Values(failed, 0));
      Assert.Contains("Offset plane must be provided", Messages(failed, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void OffsetOfACircleInASavedDocumentRunsOutsideIt()
    {
      // Circle (radius 2 on World XY) wired into Offset Curve (distance 1): a closed curve of radius 3.
      var document = new GH_Document();
      // Input 0 of Circle takes the plane and input 1 the radius.
      var circle = Place(CirclePR, document);
      Set(circle, 0, Plane.WorldXY);
      Set(circle, 1, 2.0);
      var offset = Place(Offset, document);
      // Offset takes its curve from the circle's output through a wire instead of stored data.
      offset.Params.Input[0].AddSource(circle.Params.Output[0]);
      Set(offset, 1, 1.0);
      Set(offset, 3, 1);
      // Solved saves the document to a .ghx file, reopens and solves it; Opened finds the reopened
      // Offset by its instance id.
      var moved = (Curve)Values(Opened(Solved(document), offset), 0).Single();
      Assert.True(moved.IsClosed);
      // Sixteen points spread evenly over the parameter domain all lie 3 from the origin, which is
      // the radius 2 plus the offset 1.
      for (int i = 0; i < 16; i++) Assert.Equal(3.0, moved.PointAt(moved.Domain.ParameterAt(i / 16.0)).DistanceTo(Point3d.Origin), 3);
    }

    [Fact]
    public void ColourSpectrumGivesTheColourOfAWavelength()
    {
      // A wavelength of 650 gives a colour whose red channel leads; 450 gives one led by blue.
      var red = Solve(Spectral, 650, 20);
      var colour = (Color)Values(red, 0).Single();
      Assert.True(colour.R > colour.G && colour.R > colour.B);
      var blue = (Color)Values(Solve(Spectral, 450, 20), 0).Single();
      Assert.True(blue.B > blue.R && blue.B > blue.G);
      // Output 1 of the same solution is a curve.
      Assert.IsAssignableFrom<Curve>(Values(red, 1).Single());
    }

    [Fact]
    public void DimensionsShowThePointOrder()
    {
      // Casting the array to object stops it being expanded into the params of Solve, so all three
      // points go into input 0 as one list.
      var c = Solve(PointOrder, (object)new object[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 3, 0) });
      // The preview clipping box spans exactly the points.
      var box = ((IGH_PreviewObject)c).ClippingBox;
      Assert.Equal(new Point3d(0, 0, 0), box.Min);
      Assert.Equal(new Point3d(4, 3, 0), box.Max);
    }

    [Fact]
    public void FilletsMergeRepeatedEdgesAndPassTheShapeOnWhenNoFilletIsMade()
    {
      var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)));
      // Inputs are the box, two integer settings, the edge indices and one radius per edge; edge 3
      // is listed twice, which is reported as a remark.
      var c = Solve(FilletEdge, box, 0, 0, new object[] { 3, 5, 3 }, new object[] { 1.0, 2.0, 4.0 });
      Assert.Contains("Edges may only be filleted once.", Messages(c, GH_RuntimeMessageLevel.Remark));
      // A radius of 4 takes the whole width of the box's faces, so no fillet is made: the shape comes out as it went in.
      Assert.Contains("Fillet edge operation failed.", Messages(c, GH_RuntimeMessageLevel.Warning));
      // The failed fillet leaves the box with its six faces as the single output.
      Assert.Equal(6, ((Brep)Values(c, 0).Single()).Faces.Count);
    }

    [Fact]
    public void PointOnCurveFollowsItsFractionAndShowsAGumballPerCurve()
    {
      var document = new GH_Document();
      var curves = new Param_Curve();
      // A free curve parameter holds both curves as stored data and feeds the point parameter
      // through a wire.
      curves.SetPersistentData(new object[] { Line10, new LineCurve(new Point3d(0, 5, 0), new Point3d(0, 9, 0)) });
      document.AddObject(curves, false);
      // Point On Curve is a parameter, not a component, so it is emitted as IGH_Param and added by
      // itself.
      var param = (IGH_Param)Grasshopper.Instances.ComponentServer.EmitObject(new Guid(CurvePointAt));
      document.Enabled = true;
      document.AddObject(param, false);
      param.AddSource(curves);
      document.NewSolution(false);
      var points = param.VolatileData.AllData(true).Select(g => (Point3d)g.ScriptVariable()).ToArray();
      // Before any state is loaded the points sit halfway along each curve: x = 5 on Line10 and y
      // = 7 on the curve from y = 5 to y = 9.
      Assert.Equal(5.0, points[0].X, 6);
      Assert.Equal(7.0, points[1].Y, 6);

      // A saved state sets the fraction; the next solution uses it.
      ((IGH_StateAwareObject)param).LoadState("0.25");
      // With the fraction at 0.25 the first point moves to x = 2.5.
      document.NewSolution(false);
      Assert.Equal(2.5, ((Point3d)param.VolatileData.AllData(true).First().ScriptVariable()).X, 6);

      // Selecting the parameter shows one gumball on each curve.
      param.Attributes.Selected = true;
      // GumballCount is read by reflection from the parameter's attributes, since the property is
      // not part of a public interface.
      Assert.Equal(2, (int)param.Attributes.GetType().GetProperty("GumballCount").GetValue(param.Attributes));
    }

    [Fact]
    public void CacheKeepsDataUnderAKeyForCacheAccess()
    {
      var document = new GH_Document();
      // Cache input 0 is the key and input 1 the data; its output 0 lists the keys and output 1 is
      // wired into Cache Access input 0, whose input 1 names the key to read.
      var cache = Place(Cache, document);
      var access = Place(CacheAccess, document);
      Set(cache, 0, "a");
      Set(cache, 1, 1, 2, 3);
      access.Params.Input[0].AddSource(cache.Params.Output[1]);
      Set(access, 1, "a");
      document.NewSolution(false);
      Assert.Equal(new object[] { "a" }, Values(cache, 0).ToArray());
      // Items come back in the order they were stored.
      Assert.Equal(new object[] { 1, 2, 3 }, Values(access, 0).ToArray());

      // An unknown key gives nothing, without an error.
      Set(access, 1, "b");
      document.NewSolution(false);
      Assert.Empty(Values(access, 0));
      // With no error messages Messages joins nothing and returns the empty string.
      Assert.Equal("", Messages(access, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void CacheAccessOfASavedDocumentGivesEveryItemOfAKeyBesideAKeyWithNoData()
    {
      var document = new GH_Document();
      var cache = Place(Cache, document);
      var access = Place(CacheAccess, document);
      Set(cache, 0, "k1");
      Set(cache, 1, 1, 2, 3);
      access.Params.Input[0].AddSource(cache.Params.Output[1]);
      // The tree the first key gives is not overwritten by the null of the key with no data.
      Set(access, 1, "k1", "nokey");
      // The reopened document's Cache Access is the one inspected, so the stored keys and wiring
      // must survive the file round trip.
      var opened = Opened(Solved(document), access);
      Assert.Equal(new object[] { 1, 2, 3 }, Values(opened, 0).ToArray());
    }

    /// <summary>
    /// The subdivision callback asks for a split while a cell's x width is above 0.3: width 1
    /// splits to 0.5, which splits to 0.25, which stops.
    /// </summary>
    static bool SplitLargeCells(Interval x, Interval y) { return x.Length > 0.3; }

    [Fact]
    public void HilbertCurveVisitsNeighbouringCellsInTurn()
    {
      // The Hilbert type is found in the assembly that holds the components, reached through the
      // type of a placed component.
      var type = Place(CircleCNR).GetType().Assembly.GetType("Hilbert.HilbertCurve");
      // The nested delegate type is built over the private static SplitLargeCells, so the library
      // calls back into this class.
      var split = Delegate.CreateDelegate(type.GetNestedType("SubdivisionDelegate"), typeof(CurveComponentsTests).GetMethod(nameof(SplitLargeCells), BindingFlags.NonPublic | BindingFlags.Static));
      var hilbert = type.GetMethod("Hilbert", new[] { typeof(Interval), typeof(Interval), split.GetType() });
      // Activator.CreateInstance with true allows a non-public constructor; the method returns the
      // visited cell centres.
      var points = (System.Collections.Generic.List<Point3d>)hilbert.Invoke(Activator.CreateInstance(type, true), new object[] { new Interval(0, 1), new Interval(0, 1), split });
      // Two subdivisions: 16 cell centres, each next to the one before.
      Assert.Equal(16, points.Distinct().Count());
      // Cells of 0.25 give centres 0.125 to 0.875 on a 4 by 4 grid, and each step moves one cell,
      // exactly 0.25.
      for (int i = 1; i < points.Count; i++) Assert.Equal(0.25, points[i].DistanceTo(points[i - 1]), 12);
      Assert.Equal(new Point3d(0.125, 0.125, 0), points[0]);
      Assert.Equal(new Point3d(0.875, 0.125, 0), points[15]);
      // A domain of no width is refused.
      var refused = Assert.Throws<TargetInvocationException>(() => hilbert.Invoke(Activator.CreateInstance(type, true), new object[] { new Interval(1, 1), new Interval(0, 1), split }));
      Assert.IsType<InvalidOperationException>(refused.InnerException);
    }

    [Fact]
    public void CageMorphCarriesAMeshInsideItsCage()
    {
      var cage = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)), 1, 1, 1);
      // The cage is triangulated before morphing; target is the same cage scaled by 2 about the
      // origin.
      cage.Faces.ConvertQuadsToTriangles();
      var target = cage.DuplicateMesh();
      target.Transform(Transform.Scale(Point3d.Origin, 2));
      var inside = new Mesh();
      inside.Vertices.Add(1, 1, 1);
      inside.Vertices.Add(3, 1, 1);
      inside.Vertices.Add(2, 3, 2);
      inside.Faces.AddFace(0, 1, 2);
      var c = Solve(CageMorph, inside, cage, target);
      // Scaling the cage scales what it holds.
      var morphed = ((Mesh)Values(c, 0).Single()).Vertices.ToPoint3dArray();
      // Scaling by 2 about the origin maps vertex (1,1,1) to (2,2,2) and (2,3,2) to (4,6,4).
      Assert.Equal(0.0, morphed[0].DistanceTo(new Point3d(2, 2, 2)), 6);
      Assert.Equal(0.0, morphed[2].DistanceTo(new Point3d(4, 6, 4)), 6);
    }

    [Fact]
    public void HostCageMorphsCarryMeshesAndCurvesInsideTheirCage()
    {
      var cage = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)), 1, 1, 1);
      var target = cage.DuplicateMesh();
      target.Transform(Transform.Scale(Point3d.Origin, 2));
      var inside = new Mesh();
      inside.Vertices.Add(1, 1, 1);
      inside.Vertices.Add(3, 1, 1);
      inside.Vertices.Add(2, 3, 2);
      inside.Faces.AddFace(0, 1, 2);
      // A triangulated copy of the cage serves as reference for MorphObjects, while CageMorphHost
      // gets the quad cage and triangulates it itself.
      var triangles = cage.DuplicateMesh();
      triangles.Faces.ConvertQuadsToTriangles();

      // The component triangulates the reference cage; the target lines up with it vertex by vertex.
      var m = Solve(CageMorphHost, inside, cage, target);
      var morphed = ((Mesh)Values(m, 0).Single()).Vertices.ToPoint3dArray();
      Assert.Equal(0.0, morphed[2].DistanceTo(new Point3d(4, 6, 4)), 6);

      // Curves go through the host's cage morph; meshes keep their weights.
      var g = Solve(MorphObjects, new object[] { new LineCurve(new Point3d(1, 1, 1), new Point3d(3, 2, 1)), inside }, triangles, target);
      var values = Values(g, 0);
      var line = Assert.IsType<LineCurve>(values[0]);
      Assert.Equal(0.0, line.PointAtEnd.DistanceTo(new Point3d(6, 4, 2)), 6);
      Assert.Equal(0.0, ((Mesh)values[1]).Vertices.ToPoint3dArray()[0].DistanceTo(new Point3d(2, 2, 2)), 6);
    }
  
    [Fact]
    public void ShrinkWrapWrapsPointsAndCurvesInOneMesh()
    {
      // The eight corners of a 2-unit cube plus the cube's centre; the centre lies inside the
      // hull.
      var corners = new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)).GetCorners().Cast<object>().Append(new Point3d(1, 1, 1)).ToArray();
      var wrap = (Mesh)Values(Solve(ShrinkWrap, (object)corners), 0).Single();
      Assert.Equal(new Point3d(2, 2, 2), wrap.GetBoundingBox(true).Max);
      // The wrap's largest corner is the cube's, and the interior point does not become a vertex.
      Assert.DoesNotContain(new Point3d(1, 1, 1), wrap.Vertices.ToPoint3dArray());
      // An offset grows the wrap outward.
      var grown = (Mesh)Values(Solve(ShrinkWrap, (object)corners, null, 0.5), 0).Single();
      Assert.True(grown.GetBoundingBox(true).Min.X < -0.1);
      // A curve is first turned into a thin capped pipe.
      var pipe = (Mesh)Values(Solve(ShrinkWrap, Line10), 0).Single();
      var box = pipe.GetBoundingBox(true);
      // The pipe runs the full length of Line10 in X and is thin: its Y extent is above zero but
      // under 0.1.
      Assert.Equal(0.0, box.Min.X, 6);
      Assert.Equal(10.0, box.Max.X, 6);
      Assert.InRange(box.Max.Y, 1e-6, 0.1);
    }

    [Fact]
    public void ShrinkWrapMeshesWithTheSettingsChosenInItsSettingsDialog()
    {
      var corners = new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)).GetCorners().Cast<object>().ToArray();
      var c = Solve(ShrinkWrap, (object)corners);
      // Input 7 is the mesher settings parameter whose menu offers the custom settings dialog.
      var settings = c.Params.Input[7];
      var menu = new System.Windows.Forms.ContextMenuStrip();
      settings.AppendMenuItems(menu);
      var item = menu.Items.OfType<System.Windows.Forms.ToolStripMenuItem>().Single(m => m.Text == "Set Custom Mesher Settings");
      // The user ticks Simple Planes in the dialog the menu opens, and accepts it.
      int answered = 0;
      using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
      {
        timer.Tick += (s, e) =>
        {
          foreach (var dialog in System.Windows.Forms.Application.OpenForms.OfType<Grasshopper.GUI.GH_MeshingParameterDialog>().Where(f => f.Visible).ToList())
          {
            answered++;
            Descendants(dialog).OfType<System.Windows.Forms.CheckBox>().Single(b => b.Name == "SimplePlanes").Checked = true;
            Descendants(dialog).OfType<System.Windows.Forms.Button>().Single(b => b.DialogResult == System.Windows.Forms.DialogResult.OK).PerformClick();
          }
        };
        timer.Start();
        item.PerformClick();
      }
      // A count of one shows the dialog opened once and was answered once.
      Assert.Equal(1, answered);
      // The chosen settings are what the solution read, and the wrap was made again with them.
      var used = (Grasshopper.Rhinoceros.ModelMeshingParameters)settings.VolatileData.AllData(true).Single();
      Assert.True(used.ToMeshingParameters(null).SimplePlanes);
      Assert.Equal(new Point3d(2, 2, 2), ((Mesh)Values(c, 0).Single()).GetBoundingBox(true).Max);
    }

    /// <summary>
    /// Vector3d is a struct, so Unitize changes only the local copies; the assertion then compares
    /// unit vectors within 1e-9.
    /// </summary>
    static void SameDirection(Vector3d expected, Vector3d actual)
    {
      expected.Unitize();
      actual.Unitize();
      Assert.True((expected - actual).Length < 1e-9, $"{expected} != {actual}");
    }

    [Fact]
    public void BiArcJoinsTwoPointsWithTwoTangentArcs()
    {
      // The start tangent leaves at 45 degrees while the end tangent lies along the chord.
      Point3d a = new Point3d(0, 0, 0), b = new Point3d(10, 0, 0);
      Vector3d ta = new Vector3d(1, 1, 0), tb = new Vector3d(1, 0, 0);
      // Solve returns both arcs and their joined curve through out parameters.
      Assert.True(CurveComponents.BiArc.Solve(a, ta, b, tb, out var arc0, out var arc1, out var curve));
      Assert.True(arc0.IsValid && arc1.IsValid);
      Assert.Equal(0.0, arc0.StartPoint.DistanceTo(a), 9);
      Assert.Equal(0.0, arc1.EndPoint.DistanceTo(b), 9);
      Assert.Equal(0.0, arc0.EndPoint.DistanceTo(arc1.StartPoint), 9);
      SameDirection(ta, arc0.TangentAt(arc0.AngleDomain.T0));
      // The arcs meet at one point, and the tangent at the end of the first matches the tangent at
      // the start of the second.
      SameDirection(arc0.TangentAt(arc0.AngleDomain.T1), arc1.TangentAt(arc1.AngleDomain.T0));
      SameDirection(tb, arc1.TangentAt(arc1.AngleDomain.T1));
      Assert.IsType<PolyCurve>(curve);
      Assert.Equal(0.0, curve.PointAtEnd.DistanceTo(b), 9);
    }

    [Fact]
    public void BiArcWithoutAStartTangentIsOneArcFromTheEndTangentRunningForwards()
    {
      Point3d a = new Point3d(0, 0, 0), b = new Point3d(10, 0, 0);
      Vector3d tb = new Vector3d(0, -1, 0);
      // With a zero start tangent the first arc is left invalid and the whole path is the second
      // arc.
      Assert.True(CurveComponents.BiArc.Solve(a, Vector3d.Zero, b, tb, out var arc0, out var arc1, out var curve));
      Assert.False(arc0.IsValid);
      // A half circle over the chord that ends heading down along tb.
      Assert.Equal(5.0, arc1.Radius, 9);
      Assert.Equal(0.0, arc1.StartPoint.DistanceTo(a), 9);
      SameDirection(tb, arc1.TangentAt(arc1.AngleDomain.T1));
      Assert.Equal(0.0, curve.PointAtStart.DistanceTo(a), 9);
      Assert.Equal(0.0, curve.PointAtEnd.DistanceTo(b), 9);
      // Without either tangent there is nothing to solve.
      Assert.False(CurveComponents.BiArc.Solve(a, Vector3d.Zero, b, Vector3d.Zero, out _, out _, out curve));
      Assert.Null(curve);
    }

    [Fact]
    public void BiArcWithBothTangentsAlongTheChordIsTheStraightLine()
    {
      Point3d a = new Point3d(0, 0, 0), b = new Point3d(10, 0, 0);
      var t = new Vector3d(1, 0, 0);
      // When both tangents run along the chord the result is a LineCurve instead of a PolyCurve.
      Assert.True(CurveComponents.BiArc.Solve(a, t, b, t, out _, out _, out var curve));
      var line = Assert.IsType<LineCurve>(curve);
      Assert.Equal(0.0, line.PointAtStart.DistanceTo(a), 9);
      Assert.Equal(0.0, line.PointAtEnd.DistanceTo(b), 9);
    }

    [Fact]
    public void BezierSpanArrivesAtItsEndAlongTheEndTangent()
    {
      // Inputs are start point, start tangent, end point, end tangent: up at the start and down at
      // the end.
      var c = Solve(BezierSpan, new Point3d(0, 0, 0), new Vector3d(0, 3, 0), new Point3d(10, 0, 0), new Vector3d(0, -3, 0));
      var span = (Curve)Values(c, 0).Single();
      Assert.True(span.TangentAtStart * new Vector3d(0, 1, 0) > 0.999);
      Assert.True(span.TangentAtEnd * new Vector3d(0, -1, 0) > 0.999);
      // The span leaves upward and comes back downward, so its midpoint lies above the chord.
      Assert.True(span.PointAt(span.Domain.Mid).Y > 0);
    }

    [Fact]
    public void TangentLinesRefuseACircleBelowThePlaneOfTheOther()
    {
      foreach (var id in new[] { TangentsEx, TangentsIn })
      {
        // The second circle lies in a plane parallel to the first but 2 units lower, which both
        // tangent components refuse with the same error.
        var below = Solve(id, new Circle(Plane.WorldXY, 1), new Circle(new Point3d(5, 0, -2), 1));
        Assert.Empty(Values(below, 0));
        Assert.Equal("Input circles must be co-planar", Messages(below, GH_RuntimeMessageLevel.Error));
      }
    }

    [Fact]
    public void CageMorphsCarryAPointOnTheCageWithTheCage()
    {
      var cage = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)), 1, 1, 1);
      cage.Faces.ConvertQuadsToTriangles();
      var target = cage.DuplicateMesh();
      target.Transform(Transform.Scale(Point3d.Origin, 2));
      // Each vertex lies on a different face of the cage.
      var onCage = new Mesh();
      // The three vertices lie on the top (z = 4), the x = 4 side and the y = 0 side of the cage,
      // so each is doubled about the origin.
      onCage.Vertices.Add(1, 1, 4);
      onCage.Vertices.Add(4, 3, 1);
      onCage.Vertices.Add(2, 0, 3);
      onCage.Faces.AddFace(0, 1, 2);
      var expected = new[] { new Point3d(2, 2, 8), new Point3d(8, 6, 2), new Point3d(4, 0, 6) };

      // Both CageMorph and MorphObjects must map the points on the cage to the same doubled
      // positions.
      var serial = ((Mesh)Values(Solve(CageMorph, onCage, cage, target), 0).Single()).Vertices.ToPoint3dArray();
      var objects = ((Mesh)Values(Solve(MorphObjects, onCage, cage, target), 0).Single()).Vertices.ToPoint3dArray();
      for (int i = 0; i < expected.Length; i++)
      {
        Assert.Equal(0.0, serial[i].DistanceTo(expected[i]), 6);
        Assert.Equal(0.0, objects[i].DistanceTo(expected[i]), 6);
      }
    }

    /// <summary>
    /// Walks the control tree depth first, yielding each control before its own children.
    /// </summary>
    static System.Collections.Generic.IEnumerable<System.Windows.Forms.Control> Descendants(System.Windows.Forms.Control root)
    {
      foreach (System.Windows.Forms.Control child in root.Controls)
      {
        yield return child;
        foreach (var grandchild in Descendants(child)) yield return grandchild;
      }
    }

    [Fact]
    public void Make2DDrawsTheViewOnceSwitchedToAutomatic()
    {
      // A parallel camera above (1,1) looking down -Z with Y up gives a top view of the scene.
      var top = new Rhino.DocObjects.ViewportInfo { IsParallelProjection = true };
      top.SetCameraLocation(new Point3d(1, 1, 10));
      top.SetCameraDirection(-Vector3d.ZAxis);
      top.SetCameraUp(Vector3d.YAxis);
      var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)));
      var line = new LineCurve(new Point3d(5, 0, 5), new Point3d(5, 3, 5));
      // Input 0 is one list of box, line and point; input 1 is left as it is; input 2 gets the
      // viewport.
      var c = Solve(Make2D, new object[] { box, line, new Point3d(1, 1, 1) }, null, top);
      // A new Make2D waits for a trigger.
      Assert.Empty(Values(c, 0));
      var menu = new System.Windows.Forms.ContextMenuStrip();
      c.AppendMenuItems(menu);
      // Clicking Automatic on a freshly built menu switches the component to compute, which fills
      // the outputs.
      menu.Items.OfType<System.Windows.Forms.ToolStripMenuItem>().Single(m => m.Text == "Automatic").PerformClick();
      // Seen from the top, the box's upright edges vanish; the rest lie flat on the world plane.
      var curves = Values(c, 0).Cast<Curve>().ToList();
      // Eight crease curves come from the box and one wire from the line; the box's upright edges
      // project to points and are dropped.
      Assert.Equal(9, curves.Count);
      Assert.All(curves, k => Assert.Equal(0.0, k.PointAtStart.Z, 9));
      Assert.Equal(new object[] { 1, "Wire" }, new[] { Values(c, 1).Last(), Values(c, 2).Last() });
      // The line from (5,0,5) to (5,3,5) projects to a curve of length 3, the last of the outputs.
      Assert.Equal(3.0, curves.Last().GetLength(), 9);
      Assert.All(Values(c, 2).Take(8), d => Assert.Equal("Crease", d));
      Assert.Empty(Values(c, 3));
      Assert.Contains("not supported for hidden line drawings", Messages(c, GH_RuntimeMessageLevel.Warning));
    }

    [Fact]
    public void TheLibraryIsListedAndItsComponentsFillTheirRibbonTabs()
    {
      // The server's record of the library that holds the circle component.
      var library = Grasshopper.Instances.ComponentServer.FindAssemblyByObject(new Guid(CircleCNR));
      Assert.Equal("CurveComponents.gha", System.IO.Path.GetFileName(library.Location));
      Assert.Equal("Curve Components", library.Name);
      // FindObjects gives a proxy for each object the library registers; MorphObjects must be
      // listed under the Transform category.
      var proxies = Grasshopper.Instances.ComponentServer.FindObjects(library.Id);
      Assert.Contains(proxies, p => p.Guid == new Guid(MorphObjects) && p.Desc.Category == "Transform");
      // The transform library's info (part 040) is built into the same file, whose library is the curve one; its icon comes from its own resources.
      var transform = (GH_AssemblyInfo)Activator.CreateInstance(library.Assembly.GetType("CurveComponentsInfo"));
      Assert.Equal("Transform Components", transform.Name);
      Assert.Equal(new Size(24, 24), transform.Icon.Size);
      // The editor's ribbon shows the library's visible components under their tab and panel; hidden ones stay out.
      using (var ribbon = new Grasshopper.GUI.Ribbon.GH_Ribbon())
      {
        // PopulateRibbon builds tabs and panels from the loaded proxies; Items lists the ids shown
        // in one named panel.
        ribbon.PopulateRibbon();
        Guid[] Items(string tab, string panel) => ribbon.Tabs.Single(t => t.NameFull == tab).Panels.Single(p => p.Name == panel).AllItems.Select(i => i.Proxy.Guid).ToArray();
        Assert.Contains(new Guid(MorphObjects), Items("Transform", "Morph"));
        // CageMorph is registered but hidden, so it has no ribbon entry.
        Assert.DoesNotContain(new Guid(CageMorph), Items("Transform", "Morph"));
        Assert.Contains(new Guid(Discontinuity), Items("Curve", "Analysis"));
        Assert.Contains(new Guid(Clamp), Items("Maths", "Util"));
      }
    }

    [Fact]
    public void IntersectionsFindWhereCurvesAndLinesCrossAPlane()
    {
      // A circle crossing the plane at its seam gives that point once.
      var circle = new ArcCurve(new Circle(Plane.WorldXY, 2));
      // The ZX plane contains the X axis, so it cuts the radius-2 circle at (2,0,0), the circle's
      // seam, and at (-2,0,0).
      var c = Solve(CurvePlane, circle, Plane.WorldZX);
      var points = Values(c, 0).Cast<Point3d>().OrderBy(p => p.X).ToArray();
      Assert.Equal(2, points.Length);
      Assert.Equal(0.0, points[0].DistanceTo(new Point3d(-2, 0, 0)), 6);
      Assert.Equal(0.0, points[1].DistanceTo(new Point3d(2, 0, 0)), 6);
      // Output 1 holds one curve parameter per crossing.
      Assert.Equal(2, Values(c, 1).Count);
      // A curve that misses the plane gives nothing.
      Assert.Empty(Values(Solve(CurvePlane, Line10, new Plane(new Point3d(0, 0, 5), Vector3d.ZAxis)), 0));

      // The line is taken as infinite; its parameter and the plane's uv come out too.
      var raised = Plane.WorldXY;
      raised.Origin = new Point3d(0, 0, 3);
      // The vertical line through (1,2) meets the plane raised to z = 3 at (1,2,3); its parameter
      // is 3 because the line rises 1 per unit parameter, and the plane's uv is (1,2).
      var l = Solve(LinePlane, new Line(new Point3d(1, 2, 0), new Point3d(1, 2, 1)), raised);
      Assert.Equal(new Point3d(1, 2, 3), Values(l, 0).Single());
      Assert.Equal(3.0, (double)Values(l, 1).Single(), 9);
      Assert.Equal(new Point3d(1, 2, 0), Values(l, 2).Single());
      // A line parallel to the plane has no crossing.
      Assert.Empty(Values(Solve(LinePlane, new Line(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), Plane.WorldXY), 0));
    }

    [Fact]
    public void CurvePlaneOfASavedDocumentGivesTheEndsOfAnEdgeLyingOnThePlane()
    {
      // The polyline's first edge lies on the plane: one overlap, given by its two ends.
      var c = Place(CurvePlane);
      // The first edge lies in World XY; the second edge starts on the plane at (4,0,0) and rises,
      // so the overlap runs from (0,0,0) to (4,0,0).
      Set(c, 0, new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 3, 1) }));
      Set(c, 1, Plane.WorldXY);
      var points = Values(Opened(Solved(c.OnPingDocument()), c), 0).Cast<Point3d>().ToArray();
      Assert.Equal(2, points.Length);
      Assert.Equal(0.0, points[0].DistanceTo(new Point3d(0, 0, 0)), 6);
      Assert.Equal(0.0, points[1].DistanceTo(new Point3d(4, 0, 0)), 6);
    }

    [Fact]
    public void ClampRestrictsNumbersPointsAndTextAndRefusesOtherItems()
    {
      var domain = new Interval(0, 2.5);
      // Each value is clamped into 0 to 2.5 and keeps its kind: the double 7.0 becomes 2.5, while
      // the integer 7 comes out as the integer 2.
      Assert.Equal(2.5, Values(Solve(Clamp, 7.0, domain), 0).Single());
      Assert.Equal(2, Values(Solve(Clamp, 7, domain), 0).Single());
      // A point is clamped coordinate by coordinate: (-1,1,9) becomes (0,1,2.5).
      Assert.Equal(new Point3d(0, 1, 2.5), Values(Solve(Clamp, new Point3d(-1, 1, 9), domain), 0).Single());
      // Text that parses as a number is clamped like one: "12" gives 2.5.
      Assert.Equal(2.5, Values(Solve(Clamp, "12", domain), 0).Single());
      // Text that is no number, and items of no numeric kind, are errors.
      var text = Solve(Clamp, "twelve", domain);
      Assert.Empty(Values(text, 0));
      Assert.Contains("Could not cast the text value to a number", Messages(text, GH_RuntimeMessageLevel.Error));
      var boolean = Solve(Clamp, true, domain);
      Assert.Empty(Values(boolean, 0));
      Assert.Contains("Operation can not be performed on this item", Messages(boolean, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void CacheIsExportedToAGhcacheFileAndImportedBack()
    {
      // EtoPlatform.Start is called before any of the Eto file dialogs below is raised.
      EtoPlatform.Start();
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cache-" + Guid.NewGuid().ToString("N") + ".ghcache");
      var document = new GH_Document();
      var cache = Place(Cache, document);
      Set(cache, 0, "a");
      Set(cache, 1, 1.5, 2.5);
      document.NewSolution(false);
      // The file dialogs are owned by the editor's window.
      bool ownEditor = OpenEditor();
      // Every Eto file dialog shown while this handler is attached is answered with the temp file
      // and OK, so Export and Import both use the same path.
      EventHandler<Eto.Headless.ShowingEventArgs> pick = (sender, e) =>
      {
        if (e.Widget is Eto.Forms.FileDialog) { e.Handler.Set("FileName", file); e.Result = Eto.Forms.DialogResult.Ok; }
      };
      Eto.Headless.HeadlessPlatform.Showing += pick;
      try
      {
        // Each press builds a fresh menu from the cache and clicks the item with exactly this
        // text.
        void Click(string text)
        {
          var menu = new System.Windows.Forms.ContextMenuStrip();
          cache.AppendMenuItems(menu);
          menu.Items.OfType<System.Windows.Forms.ToolStripMenuItem>().Single(m => m.Text == text).PerformClick();
        }
        Click("Export...");
        // The export created the file, holding key a with 1.5 and 2.5.
        Assert.True(System.IO.File.Exists(file));
        // Another key is stored after the export; clearing drops both, importing brings back what was written.
        Set(cache, 0, "b");
        document.NewSolution(false);
        // Clear Cache drops both a and b; Import then reads back only a from the file.
        Click("Clear Cache");
        Click("Import...");
        // The import solves again, which stores the input's key "b" anew beside the imported "a".
        Assert.Equal(new object[] { "a", "b" }, Values(cache, 0).ToArray());
        var access = Place(CacheAccess, document);
        access.Params.Input[0].AddSource(cache.Params.Output[1]);
        Set(access, 1, "a");
        document.NewSolution(false);
        // A new Cache Access wired to the cache reads the imported key a and gets the exported
        // values.
        Assert.Equal(new object[] { 1.5, 2.5 }, Values(access, 0).ToArray());
      }
      finally
      {
        // The handler is detached in finally so dialogs raised later are not answered; the editor
        // is closed only if OpenEditor created it.
        Eto.Headless.HeadlessPlatform.Showing -= pick;
        if (ownEditor) CloseEditor();
        System.IO.File.Delete(file);
      }
    }

    [Fact]
    public void DimensionsBakeAsHostAnnotationsOrAsTheirLinesAndTexts()
    {
      // A headless host document receives the baked objects and is disposed at the end.
      using (var doc = Rhino.RhinoDoc.CreateHeadless(null))
      {
        // A linear dimension measures the points along its reference line, and bakes as the host's own dimension.
        var linear = new DimensionComponents.LinearDimension(new Point3d(0, 0, 0), new Point3d(4, 3, 0), new Line(new Point3d(0, -1, 0), new Point3d(1, -1, 0)), "{0:0.##} ({1:0.##})", 0.5);
        // BakeGeometry reports success and returns the new object's id through out.
        Assert.True(linear.BakeGeometry(doc, null, out Guid id));
        var native = (Rhino.Geometry.LinearDimension)doc.Objects.FindId(id).Geometry;
        Assert.Equal(4.0, native.NumericValue, 9);
        Assert.Equal("4 (5)", native.TextFormula);

        // A serial dimension has no host counterpart: it bakes as its ticks, baseline and labels, each measured from the first point.
        var before = doc.Objects.Count();
        // Points at x = 0, 5 and 3 on a line along X are measured from the first point, giving
        // labels 0, 5 and 3.
        var serial = new DimensionComponents.SerialDimension(new Line(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), new[] { new Point3d(0, 1, 0), new Point3d(5, 1, 0), new Point3d(3, 1, 0) }, "{0}", 1);
        Assert.True(serial.BakeGeometry(doc, null, out id));
        var added = doc.Objects.Skip(before).Select(o => o.Geometry).ToList();
        // Four lines: one tick per point plus the baseline.
        Assert.Equal(4, added.OfType<LineCurve>().Count());
        // Sorting the label texts makes the check independent of the order the labels were added.
        Assert.Equal(new[] { "0", "3", "5" }, added.OfType<TextEntity>().Select(t => t.PlainText).OrderBy(t => t).ToArray());
        // Nothing to measure gives nothing to bake.
        Assert.False(new DimensionComponents.SerialDimension(new Line(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), new Point3d[0], "{0}", 1).BakeGeometry(doc, null, out _));
      }
    }

    [Fact]
    public void ColourSpacesConvertToAndFromRgb()
    {
      var red = Color.FromArgb(255, 0, 0);
      var lab = new CurveComponents.Colours.LabColour(red);
      // Pure red has the standard CIELAB values of about L 53.2, a 80.1 and b 67.2; the ranges
      // allow for rounding.
      Assert.InRange(lab.L, 53.0, 53.5);
      Assert.InRange(lab.A, 79.5, 80.5);
      Assert.InRange(lab.B, 66.5, 67.5);
      var hsv = new CurveComponents.Colours.HsvColour(red);
      Assert.Equal(new[] { 0.0, 1.0, 1.0 }, new[] { hsv.H, hsv.S, hsv.V });
      var cmyk = new CurveComponents.Colours.CmykColour(red);
      Assert.Equal(new[] { 0.0, 1.0, 1.0, 0.0 }, new[] { cmyk.C, cmyk.M, cmyk.Y, cmyk.K });
      // Every space gives the colour back (channels are truncated to whole values, so within one).
      var olive = Color.FromArgb(128, 120, 140, 30);
      // Each colour space is built from the same colour, and the last entry chains Lab to LCh to
      // XYZ and back to Lab before converting.
      foreach (var colour in new CurveComponents.Colours.IColour[] { new CurveComponents.Colours.LabColour(olive), new CurveComponents.Colours.LchColour(olive), new CurveComponents.Colours.XyzColour(olive), new CurveComponents.Colours.HsvColour(olive), new CurveComponents.Colours.CmykColour(olive), new CurveComponents.Colours.LabColour(olive).ToLchColour().ToXyzColour().ToLabColour() })
      {
        var back = colour.ToGdiColor();
        Assert.Equal(128, back.A);
        // The three channel differences summed must stay within 2, so truncation can lose at most
        // a unit on two channels.
        Assert.InRange(Math.Abs(back.R - 120) + Math.Abs(back.G - 140) + Math.Abs(back.B - 30), 0, 2);
      }
    }

    /// <summary>Opens the editor window (not shown) unless one is open; true when this opened it.</summary>
    static bool OpenEditor()
    {
      // An editor that already exists is left alone, and false tells the caller not to close it.
      if (Grasshopper.Instances.IsDocumentEditor) return false;
      Grasshopper.Instances.SetDocumentEditor(new Grasshopper.GUI.GH_DocumentEditor());
      // Reading Handle forces the window handle to be created; the result is true once it exists.
      return Grasshopper.Instances.DocumentEditor.Handle != IntPtr.Zero;
    }

    /// <summary>Closes the editor that OpenEditor opened; no canvas is left behind.</summary>
    static void CloseEditor()
    {
      // RunHeadless drops the editor, after which no active canvas may remain.
      Grasshopper.Instances.RunHeadless();
      Assert.Null(Grasshopper.Instances.ActiveCanvas);
    }

    [Fact]
    public void ImageGalleryShowsTheImagesLinkedInItsEditor()
    {
      // A 30 by 20 PNG in the temp folder serves as the image the gallery loads.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gallery-" + Guid.NewGuid().ToString("N") + ".png");
      using (var picture = new Bitmap(30, 20)) picture.Save(file, System.Drawing.Imaging.ImageFormat.Png);
      var document = new GH_Document { Enabled = true };
      // The gallery is emitted by its component id and cast to its concrete type so its image,
      // delay and timer can be reached.
      var gallery = (CurveComponents.ImageGallery)Grasshopper.Instances.ComponentServer.EmitObject(new Guid("{54AB3F01-A769-4742-A7BF-CEC48A1ACB6F}"));
      document.AddObject(gallery, false);
      bool ownEditor = OpenEditor();
      // link is set before each Shown call; Answer writes whatever it holds at that moment into
      // the editor.
      string link = null;
      // The user writes a link in the editor, uses only remote images, sets the delay and accepts.
      void Answer(object sender, EventArgs e)
      {
        // Only visible editor forms are answered: the multiline box gets the link, local images
        // are turned off, remote images on, the delay set to 5, and OK pressed.
        foreach (var editor in System.Windows.Forms.Application.OpenForms.OfType<CurveComponents.ImageGalleryEditor>().Where(f => f.Visible).ToList())
        {
          Descendants(editor).OfType<System.Windows.Forms.TextBox>().Single(b => b.Multiline).Lines = new[] { link };
          Descendants(editor).OfType<System.Windows.Forms.CheckBox>().Single(b => b.Text == "Local images").Checked = false;
          Descendants(editor).OfType<System.Windows.Forms.CheckBox>().Single(b => b.Text == "Remote images").Checked = true;
          Descendants(editor).OfType<System.Windows.Forms.NumericUpDown>().Single().Value = 5;
          Descendants(editor).OfType<System.Windows.Forms.Button>().Single(b => b.Text == "OK").PerformClick();
        }
      }
      // ShowEditor is modal; the timer answers it from inside its message loop and is disposed
      // once the editor closes.
      Bitmap Shown(Bitmap before)
      {
        using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
        {
          timer.Tick += Answer;
          timer.Start();
          gallery.ShowEditor();
        }
        // The image is read on a worker and handed to the editor's thread.
        var until = DateTime.Now.AddSeconds(10);
        // The loop pumps messages and waits up to ten seconds for Image to become a different
        // object than before, since the load finishes on another thread.
        while (gallery.Image == before && DateTime.Now < until) { System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(10); }
        return gallery.Image;
      }
      try
      {
        // The temp file is given as a file URI, which the gallery reads as a remote image.
        link = new Uri(file).AbsoluteUri;
        var shown = Shown(null);
        Assert.Equal(new Size(30, 20), shown.Size);
        Assert.Equal(5, gallery.CycleDelay);
        Assert.False(gallery.UseLocalImages);
        // A link that cannot be read shows its error as the picture.
        link = new Uri(file + ".missing").AbsoluteUri;
        // A link to a file that does not exist yields an error picture, so the size no longer
        // matches the 30 by 20 original.
        Assert.NotEqual(new Size(30, 20), Shown(shown).Size);
        // So does a line that is no link at all.
        link = "no link";
        var before = gallery.Image;
        // Text that is not a URI also replaces the image with a new bitmap object.
        Assert.NotSame(before, Shown(before));
      }
      finally
      {
        // The gallery's cycling timer is stopped and the gallery removed from the document before
        // the editor is closed and the file deleted.
        gallery.StopTimer();
        document.RemoveObject(gallery, false);
        if (ownEditor) CloseEditor();
        System.IO.File.Delete(file);
      }
    }

    [Fact]
    public void InterpolateRunsThroughItsPointsAndKeepsDegreeAndSpacingInRange()
    {
      var points = new object[] { new Point3d(0, 0, 0), new Point3d(2, 1, 0), new Point3d(4, 0, 0), new Point3d(6, 1, 0) };
      // Casting to object sends the four points as one list into input 0; the default degree is 3.
      var c = Solve(Interpolate, (object)points);
      var curve = (Curve)Values(c, 0).Single();
      Assert.Equal(3, curve.Degree);
      // ClosestPoint finds each input point's parameter, and the curve must pass within 1e-6 of
      // it.
      foreach (Point3d p in points) Assert.True(curve.ClosestPoint(p, out double t) && curve.PointAt(t).DistanceTo(p) < 1e-6);
      // Output 1 is the curve's length.
      Assert.Equal(curve.GetLength(), (double)Values(c, 1).Single(), 9);
      // A degree or spacing out of range is clamped, with warnings; an even periodic degree gets a remark.
      var clamped = Solve(Interpolate, points, 0, true, 7);
      Assert.Equal(1, ((Curve)Values(clamped, 0).Single()).Degree);
      // Both warnings come back in the order raised, joined by "|".
      Assert.Equal("Curve degree must be higher than zero|Valid knot spacing values are 0, 1 and 2", Messages(clamped, GH_RuntimeMessageLevel.Warning));
      Assert.True(((Curve)Values(clamped, 0).Single()).IsClosed);
      // Degree 2 with closing on raises a remark that mentions a non-periodic closed curve.
      Assert.Contains("non-periodic closed curve", Messages(Solve(Interpolate, points, 2, true), GH_RuntimeMessageLevel.Remark));
      // One point makes no curve.
      var single = Solve(Interpolate, new object[] { new Point3d(1, 1, 1) });
      Assert.Empty(Values(single, 0));
      Assert.Equal("Insufficient interpolation points for a curve", Messages(single, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void PrimitivesRefuseCollinearPointsAndNestedCircles()
    {
      // The three points lie on the radius-2 circle about the origin; output 2 is the radius.
      var c = Solve(Circle3Pt, new Point3d(2, 0, 0), new Point3d(0, 2, 0), new Point3d(-2, 0, 0));
      Assert.Equal(2.0, (double)Values(c, 2).Single(), 9);
      var collinear = Solve(Circle3Pt, new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(2, 0, 0));
      Assert.Empty(Values(collinear, 0));
      Assert.Equal("Points should not be co-linear", Messages(collinear, GH_RuntimeMessageLevel.Error));

      // Two equal circles side by side: the exterior tangents run along their tops and bottoms.
      var t = Solve(TangentsEx, new Circle(Plane.WorldXY, 1), new Circle(new Point3d(5, 0, 0), 1));
      // Sorting by the start's Y puts the lower tangent first, so the checks do not depend on
      // output order.
      var lines = new[] { (Line)Values(t, 0).Single(), (Line)Values(t, 1).Single() }.OrderBy(l => l.From.Y).ToArray();
      Assert.Equal(0.0, lines[0].From.DistanceTo(new Point3d(0, -1, 0)), 9);
      Assert.Equal(0.0, lines[1].To.DistanceTo(new Point3d(5, 1, 0)), 9);
      // Circle B of radius 3 at (0.5,0,0) encloses the unit circle A, so no exterior tangent
      // exists and a warning is raised.
      var nested = Solve(TangentsEx, new Circle(Plane.WorldXY, 1), new Circle(new Point3d(0.5, 0, 0), 3));
      Assert.Empty(Values(nested, 0));
      Assert.Equal("Circle B contains circle A, no external tangents are possible", Messages(nested, GH_RuntimeMessageLevel.Warning));
      // Lifting the second centre to z = 2 puts the circles in different planes, which is an
      // error.
      var tilted = Solve(TangentsEx, new Circle(Plane.WorldXY, 1), new Circle(new Point3d(5, 0, 2), 1));
      Assert.Equal("Input circles must be co-planar", Messages(tilted, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void ASavedDocumentOfCurveComponentsOpensAndSolvesAgain()
    {
      // Interpolate (degree 1) feeds Discontinuity and a Point On Curve set to a quarter of the way.
      var document = new GH_Document();
      // Three points forming an L with degree 1 give a polyline with one corner at (2,0,0) and
      // total length 4.
      var interpolate = Place(Interpolate, document);
      Set(interpolate, 0, new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0));
      Set(interpolate, 1, 1);
      // Discontinuity at level 1 reports the polyline's start, corner and end.
      var corners = Place(Discontinuity, document);
      corners.Params.Input[0].AddSource(interpolate.Params.Output[0]);
      Set(corners, 1, 1);
      // Point On Curve is a parameter, added to the document and wired directly to Interpolate's
      // output.
      var pointAt = (IGH_Param)Grasshopper.Instances.ComponentServer.EmitObject(new Guid(CurvePointAt));
      document.AddObject(pointAt, false);
      pointAt.AddSource(interpolate.Params.Output[0]);
      ((IGH_StateAwareObject)pointAt).LoadState("0.25");

      // The .gh extension saves in the binary format, unlike the .ghx that Solved uses.
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "curves-" + Guid.NewGuid().ToString("N") + ".gh");
      try
      {
        Assert.True(new GH_DocumentIO(document).Save(file));
        var reader = new GH_DocumentIO();
        Assert.True(reader.Open(file));
        var opened = reader.Document;
        // The reopened document solves only once enabled.
        opened.Enabled = true;
        opened.NewSolution(false);
        var openedCorners = (IGH_Component)opened.FindObject(corners.InstanceGuid, true);
        Assert.Equal(new object[] { new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0) }, Values(openedCorners, 0).ToArray());
        var openedPointAt = (IGH_Param)opened.FindObject(pointAt.InstanceGuid, true);
        // A quarter of length 4 is 1, so the loaded fraction lands at (1,0,0) on the first leg.
        Assert.Equal(0.0, ((Point3d)openedPointAt.VolatileData.AllData(true).Single().ScriptVariable()).DistanceTo(new Point3d(1, 0, 0)), 6);
      }
      finally { System.IO.File.Delete(file); }
    }
  }
}
