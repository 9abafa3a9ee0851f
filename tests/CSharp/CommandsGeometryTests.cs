/*
 * Each test runs commands in a fresh session and checks the geometry they leave: face counts of
 * SubD primitives, point counts after repeated point cloud reductions, and the scale left in a
 * block instance after its scale is reset.
 */
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>SubD primitives, point cloud reduction and block scale tools of part 003, from the host.</summary>
  [Collection("Host commands")]
  public class CommandsGeometryTests
  {
    [Fact]
    public void SubDBoxAndSubDPlaneAddSubDsWithTheTypedFaceCounts()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 2 by 1 by 1 box has 2 x (2 + 1 + 2) = 10 faces, and a closed box is solid.
        s.Run("SubDBox XNumber=2 YNumber=1 ZNumber=1 0,0,0 2,1,0 1");
        var box = Assert.IsType<SubDObject>(Assert.Single(s.Doc.Objects)).SubDGeometry;
        Assert.Equal(10, box.FaceCount);
        Assert.True(box.IsSolid);

        // A 3 by 2 plane has 6 faces and, being open, is not solid.
        s.Run("SubDPlane XNumber=3 YNumber=2 Corners=Yes 0,0,0 3,2,0");
        var plane = s.Doc.Objects.OfType<SubDObject>().Single(o => o.SubDGeometry != box).SubDGeometry;
        Assert.Equal(6, plane.FaceCount);
        Assert.False(plane.IsSolid);
      }
    }

    [Fact]
    public void ReducePointCloudKeepsTheRestOfThePoints()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("PointGrid XNumber=5 YNumber=4 ZNumber=1 0,0,0 4,3,0 \"\"");
        var cloud = Assert.Single(s.Doc.Objects.OfType<PointCloudObject>());
        // The same id is used for each run and the counts go 20, 15, 9. A plain number removes
        // that many points, and Percent 40 removes 6 of the 15 left, so each run acts on the
        // result of the previous one.
        s.Run("ReducePointCloud " + cloud.Id + " 5");
        Assert.Equal(15, s.Doc.Objects.OfType<PointCloudObject>().Single().PointCloudGeometry.Count);

        s.Run("ReducePointCloud " + cloud.Id + " Percent 40");
        Assert.Equal(9, s.Doc.Objects.OfType<PointCloudObject>().Single().PointCloudGeometry.Count);

        s.Run("ReducePointCloud " + cloud.Id + " 15");
        // With 9 points left, removing 15 is refused.
        Assert.Contains("Number out of range: 15", s.Text);
      }
    }

    [Fact]
    public void BlockResetScaleMakesANonUniformScaleUniform()
    {
      using (var s = new CommandsTests.Session())
      {
        int index = s.Doc.InstanceDefinitions.Add("Unit", "", Point3d.Origin, new GeometryBase[] { new Point(new Point3d(1, 1, 1)) });
        // Applied right to left: a scale of 2, 2, 3 along the world axes, a 0.5 radian turn about
        // Z, then a move of 5 along X.
        var xform = Transform.Translation(5, 0, 0) * Transform.Rotation(0.5, Vector3d.ZAxis, Point3d.Origin) * Transform.Scale(Plane.WorldXY, 2, 2, 3);
        var id = s.Doc.Objects.AddInstanceObject(index, xform);
        s.Run("-BlockResetScale Mode=Automatic " + id + " \"\"");
        var result = ((InstanceObject)s.Doc.Objects.FindId(id)).InstanceXform;
        Assert.True(result.IsUniformlyScaled());
        // The scale diagonal is compared by absolute value below, so its sign does not matter.
        Assert.True(result.DecomposeAffine(out var translation, out _, out _, out var diagonal));
        Assert.Equal(5.0, translation.X, 9);
        Assert.Equal(2.0, System.Math.Abs(diagonal.X), 9); // two axes agree, so their scale wins over the mean
        Assert.Equal(2.0, System.Math.Abs(diagonal.Z), 9);

        var other = s.Doc.Objects.AddInstanceObject(index, xform);
        // Mode=One brings every axis back to a scale of 1.
        s.Run("-BlockResetScale Mode=One " + other + " \"\"");
        Assert.True(((InstanceObject)s.Doc.Objects.FindId(other)).InstanceXform.DecomposeAffine(out _, out _, out _, out var one));
        Assert.Equal(1.0, System.Math.Abs(one.X), 9);
        Assert.Equal(1.0, System.Math.Abs(one.Z), 9);
      }
    }
  }
}
