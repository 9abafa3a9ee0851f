// Stand-in for the host's gumball settings: the sizes (in pixels) the gumball is drawn with.
namespace Rhino.ApplicationSettings
{
  public static class GumballSettings
  {
    public static double Radius { get; set; } = 50;
    public static double TipLength { get; set; } = 10;
    public static double TipWidth { get; set; } = 3;
  }
}
