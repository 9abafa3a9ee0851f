/*
 * Describes one named layer state for display. It pairs a fixed Name with an editable Text and a
 * shared 16×16 icon. Compare orders states by name, ignoring case.
 */
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;

namespace Commands.Commands.LayerStateManager
{
  class LayerState
  {
    public LayerState(string name)
    {
      Name = name;
      Text = name;
    }

    static string g_image = ResourceIds.LayerStateSvg;
    static Eto.Drawing.Size g_image_size = new(16, 16);
    public Eto.Drawing.Image Image => Icons.TryGet(g_image, g_image_size);
    public string Name { get; }
    /// <summary>
    /// Starts equal to Name but can be changed without affecting Name, ToString or Compare.
    /// </summary>
    public string Text { get; set; }
    public override string ToString()
    {
      return Name;
    }

    /// <summary>
    /// Ordinal and case-insensitive, so "Alpha" and "alpha" compare equal. The signature fits a
    /// Comparison&lt;LayerState&gt; delegate.
    /// </summary>
    public static int Compare(LayerState a, LayerState b)
    {
      return string.Compare(a.Name, b.Name, System.StringComparison.OrdinalIgnoreCase);
    }
  }
}
