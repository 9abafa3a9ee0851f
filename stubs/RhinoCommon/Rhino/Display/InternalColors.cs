// Stand-in for the host's special colour values.
namespace Rhino.Display
{
  public static class InternalColors
  {
    /// <summary>"No colour given": the drawing falls back to the display attributes' colours.</summary>
    public static readonly System.Drawing.Color ON_Color_Unset = System.Drawing.Color.FromArgb(0, 255, 255, 255);
  }
}
