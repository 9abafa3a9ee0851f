// Stand-in for the host's tether to a face of a brep.
namespace Rhino.UI.Tether
{
  public class BrepFaceTether : Tether
  {
    public BrepFaceTether(Geometry.BrepFace face) { Face = face; }
    public Geometry.BrepFace Face { get; }
  }
}
