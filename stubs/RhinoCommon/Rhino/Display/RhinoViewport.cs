// Stand-in for the host's viewport: construction plane and camera; nothing is drawn.
using System;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class RhinoViewport
  {
    Plane m_cplane = Plane.WorldXY;
    internal RhinoViewport(RhinoView parent, string name)
    {
      ParentView = parent; Name = name; Id = Guid.NewGuid();
      switch (name)
      {
        case "Front": m_cplane = Plane.WorldZX; m_cplane = new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis); CameraDirection = Vector3d.YAxis; IsParallelProjection = true; break;
        case "Right": m_cplane = new Plane(Point3d.Origin, Vector3d.YAxis, Vector3d.ZAxis); CameraDirection = -Vector3d.XAxis; IsParallelProjection = true; break;
        case "Top": CameraDirection = -Vector3d.ZAxis; IsParallelProjection = true; break;
        default: CameraDirection = new Vector3d(-1, 1, -1); IsParallelProjection = false; break;
      }
      CameraUp = Vector3d.ZAxis;
      CameraLocation = Point3d.Origin - CameraDirection * 50;
      Size = new System.Drawing.Size(800, 600);
    }
    /// <summary>A viewport of no view, looking down on the world XY plane.</summary>
    public RhinoViewport() : this(null, "Top") { }
    public bool SetToPlanView(Point3d planeOrigin, Vector3d planeXaxis, Vector3d planeYaxis, bool setConstructionPlane)
    {
      var normal = Vector3d.CrossProduct(planeXaxis, planeYaxis);
      if (!normal.Unitize()) return false;
      IsParallelProjection = true;
      CameraDirection = -normal;
      CameraUp = planeYaxis;
      CameraLocation = planeOrigin + normal * 50;
      if (setConstructionPlane) m_cplane = new Plane(planeOrigin, planeXaxis, planeYaxis);
      return true;
    }
    public RhinoView ParentView { get; }
    public Guid Id { get; }
    public string Name { get; set; }
    public bool IsParallelProjection { get; set; }
    public bool IsPerspectiveProjection => !IsParallelProjection;
    public bool IsPlanView => IsParallelProjection;
    public Point3d CameraLocation { get; set; }
    public Vector3d CameraDirection { get; set; }
    public Vector3d CameraUp { get; set; }
    public Point3d CameraTarget { get { return CameraLocation + CameraDirection; } }
    public System.Drawing.Size Size { get; set; }
    public System.Drawing.Rectangle Bounds => new System.Drawing.Rectangle(0, 0, Size.Width, Size.Height);
    public Plane ConstructionPlane() { return m_cplane; }
    public DocObjects.ConstructionPlane GetConstructionPlane() { return new DocObjects.ConstructionPlane { Plane = m_cplane }; }
    public void PushConstructionPlane(DocObjects.ConstructionPlane cplane) { if (cplane != null) m_cplane = cplane.Plane; }
    public void SetConstructionPlane(Plane plane) { m_cplane = plane; }
    public bool ZoomExtents() { return true; }
    public bool ZoomBoundingBox(BoundingBox box) { return box.IsValid; }
    public Plane GetFrustumNearPlane() { return new Plane(CameraLocation, CameraDirection); }
    public Transform GetTransform(DocObjects.CoordinateSystem sourceSystem, DocObjects.CoordinateSystem destinationSystem) { return Transform.Identity; }
    public override string ToString() { return Name; }
  }
}
