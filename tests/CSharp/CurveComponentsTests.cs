using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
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

    static readonly LineCurve Line10 = new LineCurve(new Point3d(0, 0, 0), new Point3d(10, 0, 0));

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
      // Filleting is not computed by the host stand-in: the shape comes out as it went in.
      Assert.Contains("Fillet edge operation failed.", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(6, ((Brep)Values(c, 0).Single()).Faces.Count);
    }
  }
}
