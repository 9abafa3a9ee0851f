/*
 * Grasshopper component that fits a circle through three points and outputs it with its plane and
 * radius. Missing or invalid points end the solve silently, while points that yield an invalid
 * circle raise an error.
 */
using Rhino.Geometry;

using Grasshopper;
using Grasshopper.Kernel;

namespace CurveComponents
{
  public class Component_Circle3Pt : GH_Component
  {
    public Component_Circle3Pt()
      : base("Circle 3Pt", "Circle",
          "Create a circle defined by three points.",
          "Curve", "Primitive")
    { }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddPointParameter("Point A", "A", "First point on circle", GH_ParamAccess.item);
      pManager.AddPointParameter("Point B", "B", "Second point on circle", GH_ParamAccess.item);
      pManager.AddPointParameter("Point C", "C", "Third point on circle", GH_ParamAccess.item);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCircleParameter("Circle", "C", "Resulting circle", GH_ParamAccess.item);
      pManager.AddPlaneParameter("Plane", "P", "Circle plane", GH_ParamAccess.item);
      pManager.AddNumberParameter("Radius", "R", "Circle radius", GH_ParamAccess.item);

      // The Plane output is hidden from preview, so only the circle draws by default.
      pManager.HideParameter(1);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Point3d a = Point3d.Unset;
      Point3d b = Point3d.Unset;
      Point3d c = Point3d.Unset;

      if (!DA.GetData(0, ref a)) return;
      if (!DA.GetData(1, ref b)) return;
      if (!DA.GetData(2, ref c)) return;

      if (!a.IsValid) return;
      if (!b.IsValid) return;
      if (!c.IsValid) return;

      // Co-linear points define no unique circle, so the result is invalid and is caught below.
      Circle circle = new Circle(a, b, c);
      if (!circle.IsValid)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Points should not be co-linear");
        return;
      }

      // All three outputs are read back from the fitted circle, so the plane's origin is the
      // circle's center.
      DA.SetData(0, circle);
      DA.SetData(1, circle.Plane);
      DA.SetData(2, circle.Radius);
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }

    public override System.Guid ComponentGuid => new System.Guid("{47886835-E3FF-4516-A3ED-1B419F055464}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.Circle3Pt_24x24;
  }
}
