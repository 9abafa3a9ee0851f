// Stand-in for the host's tether to a brep edge that carries the edge's fillet radius.
namespace Rhino.UI.Tether
{
  public class EdgeRadiusTether : BrepEdgeTether
  {
    double m_radius;
    public EdgeRadiusTether(Geometry.BrepEdge edge) : base(edge) { }
    public double Radius { get => m_radius; set => SetProperty(value, ref m_radius); }
  }
}
