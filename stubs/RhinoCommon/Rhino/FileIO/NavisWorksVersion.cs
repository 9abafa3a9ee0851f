// Stand-in for the host's Navisworks file versions (v2 writes the cache format).
namespace Rhino.FileIO
{
  public enum NavisWorksVersion
  {
    v1 = 1,
    v2 = 2,
    v3 = 3,
    V16 = 16
  }
}
