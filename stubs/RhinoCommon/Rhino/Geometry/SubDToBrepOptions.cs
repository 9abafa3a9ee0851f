// Stand-in for the host's options for converting subdivision objects to breps.
namespace Rhino.Geometry
{
  public class SubDToBrepOptions
  {
    public SubDToBrepOptions() { }
    public bool PackFaces { get; set; }
    public static SubDToBrepOptions Default => new SubDToBrepOptions { PackFaces = true };
    public static SubDToBrepOptions DefaultPacked => new SubDToBrepOptions { PackFaces = true };
    public static SubDToBrepOptions DefaultUnpacked => new SubDToBrepOptions { PackFaces = false };
  }
}
