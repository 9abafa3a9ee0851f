// Stand-in for the host's ellipsoid getter: center, then the three radii along the plane's axes; gives the mesh.
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetEllipsoid
  {
    public bool MarkFoci { get; set; }
    /// <summary>The plane of the last ellipsoid: its center and axes.</summary>
    public Plane Plane { get; private set; } = Plane.WorldXY;

    public Result GetMesh(ref int verticalFaceCount, ref int aroundFaceCount, ref bool cap, out Mesh mesh)
    {
      mesh = null;
      int unusedCap = 0;
      var rc = PrimitiveInput.GetPoint("Ellipsoid center", ref verticalFaceCount, 2, ref aroundFaceCount, 3, ref unusedCap, false, out var center);
      if (rc != Result.Success) return rc;
      var radii = new double[3];
      string[] prompts = { "End of first axis", "End of second axis", "End of third axis" };
      for (int i = 0; i < 3; i++)
      {
        rc = PrimitiveInput.GetSize(prompts[i], 0.0, out radii[i]);
        if (rc != Result.Success) return rc;
      }
      Plane = PrimitiveInput.VerticalPlane(center);
      var unit = Mesh.CreateFromSphere(new Sphere(Point3d.Origin, 1.0), aroundFaceCount, verticalFaceCount);
      if (unit == null) return Result.Failure;
      unit.Transform(Transform.PlaneToPlane(Plane.WorldXY, Plane) * Transform.Scale(Plane.WorldXY, radii[0], radii[1], radii[2]));
      mesh = unit;
      if (MarkFoci)
      {
        // The foci lie on the longest axis, at sqrt(a² - b²) from the center, b the next longest.
        int longest = radii[0] >= radii[1] && radii[0] >= radii[2] ? 0 : radii[1] >= radii[2] ? 1 : 2;
        double next = System.Math.Max(radii[(longest + 1) % 3], radii[(longest + 2) % 3]);
        double c = System.Math.Sqrt(System.Math.Max(0, radii[longest] * radii[longest] - next * next));
        var axis = longest == 0 ? Plane.XAxis : longest == 1 ? Plane.YAxis : Plane.ZAxis;
        RhinoDoc.ActiveDoc.Objects.AddPoint(center + axis * c);
        RhinoDoc.ActiveDoc.Objects.AddPoint(center - axis * c);
      }
      return Result.Success;
    }
  }
}
