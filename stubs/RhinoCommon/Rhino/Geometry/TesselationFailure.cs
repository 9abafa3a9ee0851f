// Stand-in for the host's report of what went wrong while meshing planar outlines.
namespace Rhino.Geometry
{
  public struct TesselationFailure
  {
    internal TesselationFailure(string what) { What = what; }

    /// <summary>What failed; empty when nothing did.</summary>
    public string What { get; }

    public bool Any() { return !string.IsNullOrEmpty(What); }
  }
}
