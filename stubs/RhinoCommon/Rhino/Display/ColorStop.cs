// Stand-in for one colour of a gradient at a position.
using System.Drawing;

namespace Rhino.Display
{
  public struct ColorStop
  {
    public ColorStop(Color color, double t) { Color = color; Position = t; }
    public Color Color { get; set; }
    public double Position { get; set; }
  }
}
