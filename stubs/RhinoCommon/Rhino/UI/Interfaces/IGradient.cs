// Stand-in for the host's interface of a gradient that its colour-gradient controls edit and draw.
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino.Display;

namespace Rhino.UI.Interfaces
{
  public interface IGradient
  {
    event EventHandler GradientChanged;
    event EventHandler SelectionChanged;
    void SetColorStops(IEnumerable<ColorStop> stops);
    ColorStop[] GetColorStops();
    ColorStop[][] GetPresets();
    void AddCurrentAsPreset();
    void DeletePreset(int index);
    void SetDefault(IEnumerable<ColorStop> stops);
    bool MouseDown(RectangleF dest, PointF pt);
    void Draw(Graphics g, RectangleF dest);
  }
}
