// Stand-in for the host's colour swatch: shows the colour property of its data context named at
// construction; clicking it asks for a colour (with no one to answer here, it keeps the colour).
using System;
using System.Reflection;
using Eto.Drawing;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class ColorDrawable : Drawable
  {
    public ColorDrawable(string propertyName, int width, int height) { PropertyName = propertyName; Size = new Size(width, height); DataContextChanged += (s, e) => Pull(); }
    public ColorDrawable(string propertyName, ColorDrawableMode mode, int height) : this(propertyName, height, height) { AllowAlpha = mode == ColorDrawableMode.ColorWithAlpha; }
    public ColorDrawable(string propertyName, int height) : this(propertyName, height, height) { }
    public string PropertyName { get; }
    public bool FullWidth { get; set; }
    public bool AllowAlpha { get; set; } = true;
    Color m_fill;
    public Color FillColor { get { return m_fill; } set { m_fill = value; Invalidate(); } }

    PropertyInfo Property => DataContext?.GetType().GetProperty(PropertyName, BindingFlags.Public | BindingFlags.Instance);
    void Pull()
    {
      var v = Property?.GetValue(DataContext);
      if (v is Color c) m_fill = c;
      else if (v is System.Drawing.Color d) m_fill = Color.FromArgb(d.R, d.G, d.B, d.A);
    }
    /// <summary>Writes a colour back to the bound property.</summary>
    public void SetColor(Color color)
    {
      m_fill = color;
      var p = Property;
      if (p == null || !p.CanWrite) return;
      if (p.PropertyType == typeof(Color)) p.SetValue(DataContext, color);
      else if (p.PropertyType == typeof(System.Drawing.Color)) p.SetValue(DataContext, System.Drawing.Color.FromArgb(color.Ab, color.Rb, color.Gb, color.Bb));
    }
  }
}
