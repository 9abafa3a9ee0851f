// Stand-in for the host's scrollable area of dock panels.
namespace Rhino.UI.Controls
{
  public class RhinoPanelScrollable : Eto.Forms.Scrollable
  {
    public RhinoPanelScrollable() { Border = Eto.Forms.BorderType.None; }
  }
}
