// Stand-in for the host's tether that holds other tethers (one per picked edge or face) and is shown
// by one form.
namespace Rhino.UI.Tether
{
  public class MultiTether : Tether
  {
    public TetherCollection Tethers { get; } = new TetherCollection();
  }
}
