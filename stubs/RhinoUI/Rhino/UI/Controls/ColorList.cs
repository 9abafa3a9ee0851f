// Stand-in for the host's list of named colours offered by its colour dialog.
namespace Rhino.UI.Controls
{
  public class ColorList
  {
    /// <summary>The host's default list.</summary>
    public static ColorList Default { get; } = new ColorList();
  }
}
