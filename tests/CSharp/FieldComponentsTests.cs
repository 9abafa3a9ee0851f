using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The field components of parts 006 and 023 (FieldComponents.gha): charges make fields, which
  /// are wired into the components that merge, break, evaluate and trace them, and solved.
  /// </summary>
  public class FieldComponentsTests
  {
    const string PointCharge = "{CFFDBAF3-8D33-4b38-9CAD-C264AF9FC3F4}";
    const string Evaluate = "{A7C9F738-F8BD-4f64-8E7F-33341183E493}";
    const string Merge = "{D9A6FBD2-2E9F-472e-8147-33BF0233A115}";
    const string Break = "{B27D53BC-E713-475d-81FD-71CDD8DE2E58}";
    const string FieldLine = "{ADD6BE3E-C57F-4740-96E4-5680ABAA9169}";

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
  }
}
