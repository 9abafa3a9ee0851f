// Stand-in for the host's mouse cursor: its place on the screen, from Windows Forms.
namespace Rhino.UI
{
  public static class MouseCursor
  {
    /// <summary>The cursor's screen position, in pixels.</summary>
    public static Geometry.Point2d Location
    {
      get
      {
        var p = System.Windows.Forms.Cursor.Position;
        return new Geometry.Point2d(p.X, p.Y);
      }
    }
  }
}
