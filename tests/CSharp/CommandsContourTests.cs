using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The contour developer command of part 003, run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsContourTests
  {
    [Fact]
    public void ContourCutsAClosedLoopFromTheMeshAtEachSpacing()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 3)), 1, 1, 1);
        var id = s.Doc.Objects.AddMesh(box);
        s.Doc.Objects.Select(id);
        // Planes every 1 along Z from z = 0.5: the box (z 0..3) is cut at 0.5, 1.5 and 2.5.
        s.Run("TestContourCS 0,0,0.5 0,0,1 1");
        var curves = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToArray();
        Assert.Equal(3, curves.Length);
        Assert.All(curves, c => Assert.True(c.IsClosed));
        Assert.Equal(new[] { 0.5, 1.5, 2.5 }, curves.Select(c => c.PointAtStart.Z).OrderBy(z => z).Select(z => System.Math.Round(z, 6)));
        // Each loop runs round the 2 x 2 section of the box.
        Assert.All(curves, c => Assert.Equal(8.0, c.GetLength(), 6));
        Assert.Contains("added 3 object(s)", s.Text);
      }
    }
  }
}
