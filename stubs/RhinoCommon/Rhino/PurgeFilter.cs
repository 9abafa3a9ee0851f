// Stand-in for the host's choice of the tables a purge clears of unused items.
using System;

namespace Rhino
{
  [Flags]
  public enum PurgeFilter
  {
    None = 0,
    Layers = 1,
    Groups = 2,
    Linetypes = 4,
    Dimstyles = 8,
    Hatches = 16,
    BlockDefinitions = 32,
    Materials = 64,
    All = Layers | Groups | Linetypes | Dimstyles | Hatches | BlockDefinitions | Materials,
  }
}
