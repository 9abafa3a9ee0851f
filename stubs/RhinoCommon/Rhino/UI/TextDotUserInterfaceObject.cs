// Stand-in for the host's viewport text dot the user can point at and click: a text at a model point with its colours.
using Rhino.Geometry;

namespace Rhino.UI
{
  public class TextDotUserInterfaceObject : UserInterfaceObject
  {
    Point3d m_point;

    public TextDotUserInterfaceObject(Point3d location, string text)
    {
      DotLocation = location;
      Text = text;
    }

    /// <summary>The dot's model point; the tracking point follows it.</summary>
    public Point3d DotLocation
    {
      get { return m_point; }
      set { m_point = value; TrackingPoint = value.IsValid ? value : (Point3d?)null; }
    }
    public string Text { get; set; }
    /// <summary>The text height in pixels, and the height while the mouse is over the dot.</summary>
    public int TextHeight { get; set; } = 12;
    public int MouseOverTextHeight { get; set; } = 12;
    public System.Drawing.Color DotBackgroundColor { get; set; } = System.Drawing.Color.Black;
    public System.Drawing.Color DotBorderColor { get; set; } = System.Drawing.Color.Black;
    public System.Drawing.Color TextColor { get; set; } = System.Drawing.Color.White;
  }
}
