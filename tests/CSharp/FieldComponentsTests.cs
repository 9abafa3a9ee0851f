using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The field components of parts 006 and 023 (FieldComponents.gha): charges make fields, which
  /// are wired into the components that merge, break, evaluate, trace and show them, and solved.
  /// </summary>
  public class FieldComponentsTests
  {
    const string PointCharge = "{CFFDBAF3-8D33-4b38-9CAD-C264AF9FC3F4}";
    const string Evaluate = "{A7C9F738-F8BD-4f64-8E7F-33341183E493}";
    const string Merge = "{D9A6FBD2-2E9F-472e-8147-33BF0233A115}";
    const string Break = "{B27D53BC-E713-475d-81FD-71CDD8DE2E58}";
    const string FieldLine = "{ADD6BE3E-C57F-4740-96E4-5680ABAA9169}";
    const string LineCharge = "{8CC9EB88-26A7-4baa-A896-13E5FC12416A}";
    const string SpinForce = "{4B59E893-D4EE-4e31-AE24-A489611D1088}";
    const string VectorForce = "{D27CC1EA-9EF7-47bf-8EE2-C6662DA0E3D9}";
    const string ScalarDisplay = "{55F9CE6A-490C-4f25-A536-A3D47B794752}";
    const string DirectionDisplay = "{5BA20FAB-6D71-48ea-A98F-CB034DB6BBDC}";
    const string PerpendicularDisplay = "{BF106E4C-68F4-476f-B05B-9C15FB50E078}";
    const string TensorDisplay = "{08619B6D-F9C4-4cb2-ADCD-90959F08DC0D}";

    static IGH_Component Charge(GH_Document doc, Point3d at, double charge)
    {
      var c = Place(PointCharge, doc);
      Set(c, 0, at);
      Set(c, 1, charge);
      Set(c, 2, 2.0);
      return c;
    }

    [Fact]
    public void ChargesMakeFieldsThatAreMergedBrokenAndEvaluated()
    {
      var doc = new GH_Document { Enabled = true };
      var a = Charge(doc, new Point3d(0, 0, 0), 2.0);
      var b = Charge(doc, new Point3d(4, 0, 0), -2.0);
      var merge = Place(Merge, doc);
      merge.Params.Input[0].AddSource(a.Params.Output[0]);
      merge.Params.Input[0].AddSource(b.Params.Output[0]);
      var evaluate = Place(Evaluate, doc);
      evaluate.Params.Input[0].AddSource(merge.Params.Output[0]);
      Set(evaluate, 1, new Point3d(2, 0, 0));
      var split = Place(Break, doc);
      split.Params.Input[0].AddSource(merge.Params.Output[0]);
      doc.NewSolution(false);

      // Charge / distance^decay from each: 2/4 pushed away from the positive charge, 2/4 pulled
      // towards the negative one.
      var tensor = (Vector3d)Values(evaluate, 0).Single();
      Assert.Equal(1.0, tensor.X, 12);
      Assert.Equal(0.0, tensor.Y, 12);
      Assert.Equal(1.0, (double)Values(evaluate, 1).Single(), 12);
      Assert.Equal(2, Values(split, 0).Count);
    }

    [Fact]
    public void FieldLinesFollowTheFieldWithTheChosenSolver()
    {
      var doc = new GH_Document { Enabled = true };
      var charge = Charge(doc, Point3d.Origin, 1.0);
      var line = Place(FieldLine, doc);
      line.Params.Input[0].AddSource(charge.Params.Output[0]);
      Set(line, 1, new Point3d(1, 0, 0));
      Set(line, 2, 10);
      Set(line, 4, 4);
      doc.NewSolution(false);
      Assert.True(((Curve)Values(line, 0).Single()).TryGetPolyline(out Polyline p));
      // Straight away from a lone positive charge.
      Assert.All(p, q => Assert.Equal(0.0, q.Y, 9));
      Assert.True(p.Last.X > p.First.X);

      // Only solvers 1 to 4 exist.
      Set(line, 4, 9);
      doc.NewSolution(false);
      Assert.Empty(Values(line, 0));
      Assert.Contains("Invalid solver type", Messages(line, GH_RuntimeMessageLevel.Error));
    }

    /// <summary>Evaluates the field wired from the output of a field component at a point.</summary>
    static Vector3d TensorAt(GH_Document doc, IGH_Component source, Point3d at)
    {
      var evaluate = Place(Evaluate, doc);
      evaluate.Params.Input[0].AddSource(source.Params.Output[0]);
      Set(evaluate, 1, at);
      doc.NewSolution(false);
      return (Vector3d)Values(evaluate, 0).Single();
    }

    [Fact]
    public void LineChargesSpinAndVectorForcesMakeFields()
    {
      // A line charge pushes straight away from its middle: Q/sqrt(2) at distance 1 from a
      // segment of length 2 (charge spread over its length).
      var doc = new GH_Document { Enabled = true };
      var line = Place(LineCharge, doc);
      Set(line, 0, new Line(new Point3d(-1, 0, 0), new Point3d(1, 0, 0)));
      Set(line, 1, 1.0);
      var t = TensorAt(doc, line, new Point3d(0, 1, 0));
      Assert.Equal(0.0, t.X, 9);
      Assert.Equal(1 / System.Math.Sqrt(2), t.Y, 9);

      // The spin force turns clockwise around the plane's axis for a positive strength, halving
      // every radius/decay: strength 1, radius 5, decay 2 (the defaults) give 1/4 at distance 5.
      doc = new GH_Document { Enabled = true };
      var spin = Place(SpinForce, doc);
      t = TensorAt(doc, spin, new Point3d(5, 0, 0));
      Assert.Equal(0.0, t.X, 9);
      Assert.Equal(-0.25, t.Y, 9);

      // A vector force is its chord everywhere inside its bounds, and nothing outside them.
      doc = new GH_Document { Enabled = true };
      var force = Place(VectorForce, doc);
      Set(force, 0, new Line(Point3d.Origin, new Point3d(0, 0, 2)));
      Set(force, 1, new Box(Plane.WorldXY, new Interval(0, 1), new Interval(0, 1), new Interval(0, 1)));
      Assert.Equal(new Vector3d(0, 0, 2), TensorAt(doc, force, new Point3d(0.5, 0.5, 0.5)));
      Assert.Equal(Vector3d.Zero, TensorAt(doc, force, new Point3d(3, 0, 0)));
    }

    [Fact]
    public void SectionsShowTheFieldOverARectangle()
    {
      // A vector force along +X everywhere, shown over a 2 by 2 section in the world XY plane.
      var doc = new GH_Document { Enabled = true };
      var force = Place(VectorForce, doc);
      Set(force, 0, new Line(Point3d.Origin, new Point3d(1, 0, 0)));
      var section = new Rectangle3d(Plane.WorldXY, 2, 2);
      IGH_Component Show(string id)
      {
        var c = Place(id, doc);
        c.Params.Input[0].AddSource(force.Params.Output[0]);
        Set(c, 1, section);
        Set(c, 2, 4);
        return c;
      }
      var scalar = Show(ScalarDisplay);
      var direction = Show(DirectionDisplay);
      var perpendicular = Show(PerpendicularDisplay);
      var arrows = Show(TensorDisplay);
      doc.NewSolution(false);

      Color Only(IGH_Component c)
      {
        var mesh = (Mesh)Values(c, 0).Single();
        Assert.Equal(9, mesh.Vertices.Count);
        return mesh.VertexColors.Distinct().Single();
      }
      // Strength 1 is the gradient's grip at 1; +X is full red with half green and blue; a force
      // lying in the section is half way between the two perpendicular colours.
      Assert.Equal(Color.FromArgb(200, 175, 0).ToArgb(), Only(scalar).ToArgb());
      Assert.Equal(Color.FromArgb(254, 127, 127).ToArgb(), Only(direction).ToArgb());
      var mid = Only(perpendicular);
      Assert.InRange(mid.R, 120, 135);
      Assert.Equal(mid.R, mid.G);
      // Four cells, each with an arrow of 0.9 of its side along X: the preview box holds them.
      var box = ((IGH_PreviewObject)arrows).ClippingBox;
      Assert.Equal(0.05, box.Min.X, 9);
      Assert.Equal(1.95, box.Max.X, 9);
    }

    [Fact]
    public void BadInputsAreReported()
    {
      // A non-positive sample count: an error on the coloured sections, a warning on the arrows.
      var doc = new GH_Document { Enabled = true };
      var charge = Charge(doc, Point3d.Origin, 1.0);
      var scalar = Place(ScalarDisplay, doc);
      scalar.Params.Input[0].AddSource(charge.Params.Output[0]);
      Set(scalar, 1, new Rectangle3d(Plane.WorldXY, 2, 2));
      Set(scalar, 2, 0);
      var arrows = Place(TensorDisplay, doc);
      arrows.Params.Input[0].AddSource(charge.Params.Output[0]);
      Set(arrows, 1, new Rectangle3d(Plane.WorldXY, 2, 2));
      Set(arrows, 2, -1);
      // A field without force at the start point gives no field line.
      var empty = Charge(doc, Point3d.Origin, 0.0);
      var line = Place(FieldLine, doc);
      line.Params.Input[0].AddSource(empty.Params.Output[0]);
      Set(line, 1, new Point3d(1, 0, 0));
      doc.NewSolution(false);
      Assert.Contains("A positive count is required", Messages(scalar, GH_RuntimeMessageLevel.Error));
      Assert.Contains("A positive count is required", Messages(arrows, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(line, 0));
      Assert.Contains("Field line could not be solved", Messages(line, GH_RuntimeMessageLevel.Error));

      // A decay so steep the force overflows cannot be evaluated.
      Set(charge, 2, -2000.0);
      var evaluate = Place(Evaluate, doc);
      evaluate.Params.Input[0].AddSource(charge.Params.Output[0]);
      Set(evaluate, 1, new Point3d(2, 0, 0));
      doc.NewSolution(false);
      Assert.Empty(Values(evaluate, 0));
      Assert.Contains("could not be evaluated", Messages(evaluate, GH_RuntimeMessageLevel.Warning));
    }

    [Fact]
    public void TheLibraryIsListedAndItsComponentsFillTheFieldPanel()
    {
      var library = Grasshopper.Instances.ComponentServer.FindAssemblyByObject(new System.Guid(PointCharge));
      Assert.Equal("FieldComponents.gha", System.IO.Path.GetFileName(library.Location));
      Assert.Equal("Field Components", library.Name);
      using (var ribbon = new Grasshopper.GUI.Ribbon.GH_Ribbon())
      {
        ribbon.PopulateRibbon();
        var items = ribbon.Tabs.Single(t => t.NameFull == "Vector").Panels.Single(p => p.Name == "Field").AllItems.Select(i => i.Proxy.Guid).ToArray();
        foreach (var id in new[] { PointCharge, LineCharge, SpinForce, VectorForce, Merge, Break, Evaluate, FieldLine, ScalarDisplay, TensorDisplay })
          Assert.Contains(new System.Guid(id), items);
      }
    }
  }
}
