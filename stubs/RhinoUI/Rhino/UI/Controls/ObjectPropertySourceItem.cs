// Stand-in for the host's row of an object property source list (colour, linetype...): its text, swatch and what it stands for.
using Eto.Drawing;
using Rhino.DocObjects;

namespace Rhino.UI.Controls
{
  public class ObjectPropertySourceItem : ViewModel
  {
    string m_text;
    Color m_color;
    Image m_image;
    Linetype m_linetype;

    public string Text { get => m_text; set => SetProperty(value, ref m_text); }
    /// <summary>What the row stands for (the callers use strings such as "ByObject").</summary>
    public object Tag { get; set; }
    /// <summary>Whether the row shows its colour swatch.</summary>
    public bool ShowColors { get; set; }
    /// <summary>A diamond-shaped swatch in place of the square one.</summary>
    public bool UseDiamondSwatch { get; set; }
    public Color Color { get => m_color; set => SetProperty(value, ref m_color); }
    public Image Image { get => m_image; set => SetProperty(value, ref m_image); }
    /// <summary>The index of the document component the row stands for (-1 for none).</summary>
    public int Index { get; set; } = -1;
    public ObjectLinetypeSource ObjectLinetypeSource { get; set; }
    /// <summary>A linetype the row holds itself (not one of the document's).</summary>
    public Linetype Linetype { get => m_linetype; set => SetProperty(value, ref m_linetype); }
    public override string ToString() => Text;
  }
}
