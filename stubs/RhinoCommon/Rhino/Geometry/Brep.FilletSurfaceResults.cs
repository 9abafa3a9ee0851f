// Stand-in for the host's result of a fillet or chamfer surface: the surfaces and the trimmed inputs.
namespace Rhino.Geometry
{
  public partial class Brep
  {
    public class FilletSurfaceResults
    {
      /// <summary>The first input's brep, trimmed back to the fillet (empty when not trimmed).</summary>
      public Brep[] OutBreps0 { get; internal set; } = new Brep[0];
      /// <summary>The second input's brep, trimmed back to the fillet (empty when not trimmed or when both faces are of one brep).</summary>
      public Brep[] OutBreps1 { get; internal set; } = new Brep[0];
      public Brep[] Fillets { get; internal set; } = new Brep[0];
    }
  }
}
