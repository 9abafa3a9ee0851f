// Stand-in for the host's list of the tethers a command shows.
using System.Collections.Generic;

namespace Rhino.UI.Tether
{
  public class TetherCollection : List<Tether>
  {
    /// <summary>Closes every tether (and the forms bound to them).</summary>
    public void CloseAll() { foreach (var tether in ToArray()) tether.Close(); }
  }
}
