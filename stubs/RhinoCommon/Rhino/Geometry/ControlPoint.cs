// Stand-in for the host's control point (location and weight).
namespace Rhino.Geometry
{
  public struct ControlPoint
  {
    public ControlPoint(Point3d pt) { Location = pt; Weight = 1.0; }
    public static implicit operator ControlPoint(Point3d pt) { return new ControlPoint(pt); }
    public ControlPoint(Point3d pt, double weight) { Location = pt; Weight = weight; }
    public ControlPoint(double x, double y, double z) : this(new Point3d(x, y, z)) { }
    /// <summary>A homogeneous control point: x, y and z are the location multiplied by the weight.</summary>
    public ControlPoint(double x, double y, double z, double weight) : this(new Point3d(x / weight, y / weight, z / weight), weight) { }
    public Point3d Location { get; set; }
    public double Weight { get; set; }
    /// <summary>The homogeneous form: the location multiplied by the weight, and the weight.</summary>
    internal Point4d m_vertex => new Point4d(Location.X * Weight, Location.Y * Weight, Location.Z * Weight, Weight);
    public double X => Location.X;
    public double Y => Location.Y;
    public double Z => Location.Z;
  }
}
