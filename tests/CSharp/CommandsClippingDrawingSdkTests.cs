using System.Linq;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The developer command of part 003 that draws a clipping plane through the host's clipping drawing API, run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsClippingDrawingSdkTests
  {
    [Fact]
    public void ClippingDrawingOfABoxAddsItsSectionAndBackgroundOnRoleLayers()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 4 x 2 x 3 box cut at height 1; the plane keeps what lies below it.
        s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(0, 4), new Interval(0, 2), new Interval(0, 3)).ToBrep());
        var cp = s.Doc.Objects.AddClippingPlane(new Plane(new Point3d(0, 0, 1), Vector3d.ZAxis), 6, 4, null, null);
        s.Run("TestClippingDrawingSDKCommon " + cp + " Surfaces=On InPlace=Yes \"\"");
        Assert.Contains("curves 5, points 0, surfaces 1, hatches 0, annotations 0", s.Text);
        Assert.Contains("restyle round trip: 6 same, 0 differ", s.Text);

        // The section outline (12 long) at the plane's height, on its role layer; the bottom edges seen from above.
        var section = s.Doc.Layers.FindByFullPath("TestSDKCommon::ClippingPlane::Section Curves", -1);
        var curve = (Curve)s.Doc.Objects.Single(o => o.Attributes.LayerIndex == section).Geometry;
        Assert.Equal(12.0, curve.GetLength(), 6);
        Assert.Equal(1.0, curve.PointAtStart.Z, 9);
        var visible = s.Doc.Layers.FindByFullPath("TestSDKCommon::ClippingPlane::Visible", -1);
        var background = s.Doc.Objects.Where(o => o.Attributes.LayerIndex == visible).Select(o => (Curve)o.Geometry).ToArray();
        Assert.Equal(4, background.Length);
        Assert.All(background, c => Assert.Equal(1.0, c.PointAtEnd.Z, 9));
        Assert.Equal(12.0, background.Sum(c => c.GetLength()), 6);
      }
    }
  }
}
