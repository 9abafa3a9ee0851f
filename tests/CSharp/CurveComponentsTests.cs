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
    const string CircleCNR = "{D114323A-E6EE-4164-946B-E4CA0CE15EFA}";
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

    static readonly LineCurve Line10 = new LineCurve(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
    // BiArc is used directly: the library must be loaded by the component server first.
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    [Fact]
    public void PrimitivesMakeACircleFromCentreNormalAndRadius()
    {
      // The sign of the radius is dropped.
      var c = Solve(CircleCNR, new Point3d(1, 2, 3), new Vector3d(0, 0, 2), -2.0);
      var circle = (Circle)Values(c, 0).Single();
      Assert.Equal(2.0, circle.Radius, 12);
      Assert.Equal(new Point3d(1, 2, 3), circle.Center);
      Assert.Equal(1.0, circle.Normal.Z, 12);
    }

    [Fact]
    public void AnalysisFindsTheCornersOfAPolyline()
    {
      var polyline = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0), new Point3d(4, 2, 0) });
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
      var c = Solve(Shatter, Line10, new object[] { d.ParameterAt(0.5), d.ParameterAt(0.2), d.ParameterAt(1.5) });
      // Parameters outside the domain are ignored; the pieces come in order.
      Assert.Equal(new[] { 2.0, 3.0, 5.0 }, Values(c, 0).Cast<Curve>().Select(s => System.Math.Round(s.GetLength(), 9)).ToArray());
    }

    [Fact]
    public void SplinesAndUtilitiesCutAndOffsetCurves()
    {
      var d = Line10.Domain;
      var sub = Solve(SubCurve, Line10, new Interval(d.ParameterAt(0.2), d.ParameterAt(0.5)));
      var piece = (Curve)Values(sub, 0).Single();
      Assert.Equal(3.0, piece.GetLength(), 9);
      Assert.Equal(new Point3d(2, 0, 0), piece.PointAtStart);

      var offset = Solve(Offset, Line10, 2.0, Plane.WorldXY, 1);
      var moved = (Curve)Values(offset, 0).Single();
      Assert.Equal(new Point3d(0, -2, 0), moved.PointAtStart);
      Assert.Equal(new Point3d(10, -2, 0), moved.PointAtEnd);

      // A curve in no plane needs a plane to be offset in.
      var bent = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 1), new Point3d(0, 1, 3) });
      var failed = Solve(Offset, bent, 2.0, null, 1);
      Assert.Empty(Values(failed, 0));
      Assert.Contains("Offset plane must be provided", Messages(failed, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void ColourSpectrumGivesTheColourOfAWavelength()
    {
      var red = Solve(Spectral, 650, 20);
      var colour = (Color)Values(red, 0).Single();
      Assert.True(colour.R > colour.G && colour.R > colour.B);
      var blue = (Color)Values(Solve(Spectral, 450, 20), 0).Single();
      Assert.True(blue.B > blue.R && blue.B > blue.G);
      Assert.IsAssignableFrom<Curve>(Values(red, 1).Single());
    }

    [Fact]
    public void DimensionsShowThePointOrder()
    {
      var c = Solve(PointOrder, (object)new object[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 3, 0) });
      var box = ((IGH_PreviewObject)c).ClippingBox;
      Assert.Equal(new Point3d(0, 0, 0), box.Min);
      Assert.Equal(new Point3d(4, 3, 0), box.Max);
    }

    [Fact]
    public void FilletsMergeRepeatedEdgesAndPassTheShapeOnWhenNoFilletIsMade()
    {
      var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)));
      var c = Solve(FilletEdge, box, 0, 0, new object[] { 3, 5, 3 }, new object[] { 1.0, 2.0, 4.0 });
      Assert.Contains("Edges may only be filleted once.", Messages(c, GH_RuntimeMessageLevel.Remark));
      // A radius of 4 takes the whole width of the box's faces, so no fillet is made: the shape comes out as it went in.
      Assert.Contains("Fillet edge operation failed.", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(6, ((Brep)Values(c, 0).Single()).Faces.Count);
    }

    [Fact]
    public void PointOnCurveFollowsItsFractionAndShowsAGumballPerCurve()
    {
      var document = new GH_Document();
      var curves = new Param_Curve();
      curves.SetPersistentData(new object[] { Line10, new LineCurve(new Point3d(0, 5, 0), new Point3d(0, 9, 0)) });
      document.AddObject(curves, false);
      var param = (IGH_Param)Grasshopper.Instances.ComponentServer.EmitObject(new Guid(CurvePointAt));
      document.Enabled = true;
      document.AddObject(param, false);
      param.AddSource(curves);
      document.NewSolution(false);
      var points = param.VolatileData.AllData(true).Select(g => (Point3d)g.ScriptVariable()).ToArray();
      Assert.Equal(5.0, points[0].X, 6);
      Assert.Equal(7.0, points[1].Y, 6);

      // A saved state sets the fraction; the next solution uses it.
      ((IGH_StateAwareObject)param).LoadState("0.25");
      document.NewSolution(false);
      Assert.Equal(2.5, ((Point3d)param.VolatileData.AllData(true).First().ScriptVariable()).X, 6);

      // Selecting the parameter shows one gumball on each curve.
      param.Attributes.Selected = true;
      Assert.Equal(2, (int)param.Attributes.GetType().GetProperty("GumballCount").GetValue(param.Attributes));
    }

    [Fact]
    public void CacheKeepsDataUnderAKeyForCacheAccess()
    {
      var document = new GH_Document();
      var cache = Place(Cache, document);
      var access = Place(CacheAccess, document);
      Set(cache, 0, "a");
      Set(cache, 1, 1, 2, 3);
      access.Params.Input[0].AddSource(cache.Params.Output[1]);
      Set(access, 1, "a");
      document.NewSolution(false);
      Assert.Equal(new object[] { "a" }, Values(cache, 0).ToArray());
      Assert.Equal(new object[] { 1, 2, 3 }, Values(access, 0).ToArray());

      // An unknown key gives nothing, without an error.
      Set(access, 1, "b");
      document.NewSolution(false);
      Assert.Empty(Values(access, 0));
      Assert.Equal("", Messages(access, GH_RuntimeMessageLevel.Error));
    }

    static bool SplitLargeCells(Interval x, Interval y) { return x.Length > 0.3; }

    [Fact]
    public void HilbertCurveVisitsNeighbouringCellsInTurn()
    {
      var type = Place(CircleCNR).GetType().Assembly.GetType("Hilbert.HilbertCurve");
      var split = Delegate.CreateDelegate(type.GetNestedType("SubdivisionDelegate"), typeof(CurveComponentsTests).GetMethod(nameof(SplitLargeCells), BindingFlags.NonPublic | BindingFlags.Static));
      var hilbert = type.GetMethod("Hilbert", new[] { typeof(Interval), typeof(Interval), split.GetType() });
      var points = (System.Collections.Generic.List<Point3d>)hilbert.Invoke(Activator.CreateInstance(type, true), new object[] { new Interval(0, 1), new Interval(0, 1), split });
      // Two subdivisions: 16 cell centres, each next to the one before.
      Assert.Equal(16, points.Distinct().Count());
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
      var corners = new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)).GetCorners().Cast<object>().Append(new Point3d(1, 1, 1)).ToArray();
      var wrap = (Mesh)Values(Solve(ShrinkWrap, (object)corners), 0).Single();
      Assert.Equal(new Point3d(2, 2, 2), wrap.GetBoundingBox(true).Max);
      Assert.DoesNotContain(new Point3d(1, 1, 1), wrap.Vertices.ToPoint3dArray());
      // An offset grows the wrap outward.
      var grown = (Mesh)Values(Solve(ShrinkWrap, (object)corners, null, 0.5), 0).Single();
      Assert.True(grown.GetBoundingBox(true).Min.X < -0.1);
      // A curve is first turned into a thin capped pipe.
      var pipe = (Mesh)Values(Solve(ShrinkWrap, Line10), 0).Single();
      var box = pipe.GetBoundingBox(true);
      Assert.Equal(0.0, box.Min.X, 6);
      Assert.Equal(10.0, box.Max.X, 6);
      Assert.InRange(box.Max.Y, 1e-6, 0.1);
    }

    [Fact]
    public void ShrinkWrapMeshesWithTheSettingsChosenInItsSettingsDialog()
    {
      var corners = new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)).GetCorners().Cast<object>().ToArray();
      var c = Solve(ShrinkWrap, (object)corners);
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
      Assert.Equal(1, answered);
      // The chosen settings are what the solution read, and the wrap was made again with them.
      var used = (Grasshopper.Rhinoceros.ModelMeshingParameters)settings.VolatileData.AllData(true).Single();
      Assert.True(used.ToMeshingParameters(null).SimplePlanes);
      Assert.Equal(new Point3d(2, 2, 2), ((Mesh)Values(c, 0).Single()).GetBoundingBox(true).Max);
    }

    static void SameDirection(Vector3d expected, Vector3d actual)
    {
      expected.Unitize();
      actual.Unitize();
      Assert.True((expected - actual).Length < 1e-9, $"{expected} != {actual}");
    }

    [Fact]
    public void BiArcJoinsTwoPointsWithTwoTangentArcs()
    {
      Point3d a = new Point3d(0, 0, 0), b = new Point3d(10, 0, 0);
      Vector3d ta = new Vector3d(1, 1, 0), tb = new Vector3d(1, 0, 0);
      Assert.True(CurveComponents.BiArc.Solve(a, ta, b, tb, out var arc0, out var arc1, out var curve));
      Assert.True(arc0.IsValid && arc1.IsValid);
      Assert.Equal(0.0, arc0.StartPoint.DistanceTo(a), 9);
      Assert.Equal(0.0, arc1.EndPoint.DistanceTo(b), 9);
      Assert.Equal(0.0, arc0.EndPoint.DistanceTo(arc1.StartPoint), 9);
      SameDirection(ta, arc0.TangentAt(arc0.AngleDomain.T0));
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
      var top = new Rhino.DocObjects.ViewportInfo { IsParallelProjection = true };
      top.SetCameraLocation(new Point3d(1, 1, 10));
      top.SetCameraDirection(-Vector3d.ZAxis);
      top.SetCameraUp(Vector3d.YAxis);
      var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2)));
      var line = new LineCurve(new Point3d(5, 0, 5), new Point3d(5, 3, 5));
      var c = Solve(Make2D, new object[] { box, line, new Point3d(1, 1, 1) }, null, top);
      // A new Make2D waits for a trigger.
      Assert.Empty(Values(c, 0));
      var menu = new System.Windows.Forms.ContextMenuStrip();
      c.AppendMenuItems(menu);
      menu.Items.OfType<System.Windows.Forms.ToolStripMenuItem>().Single(m => m.Text == "Automatic").PerformClick();
      // Seen from the top, the box's upright edges vanish; the rest lie flat on the world plane.
      var curves = Values(c, 0).Cast<Curve>().ToList();
      Assert.Equal(9, curves.Count);
      Assert.All(curves, k => Assert.Equal(0.0, k.PointAtStart.Z, 9));
      Assert.Equal(new object[] { 1, "Wire" }, new[] { Values(c, 1).Last(), Values(c, 2).Last() });
      Assert.Equal(3.0, curves.Last().GetLength(), 9);
      Assert.All(Values(c, 2).Take(8), d => Assert.Equal("Crease", d));
      Assert.Empty(Values(c, 3));
      Assert.Contains("not supported for hidden line drawings", Messages(c, GH_RuntimeMessageLevel.Warning));
    }
  }
}
