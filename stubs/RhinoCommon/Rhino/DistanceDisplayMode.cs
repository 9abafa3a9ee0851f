// Stand-in for the host's ways of showing a distance: decimal, fractional, or feet and inches.
namespace Rhino
{
  public enum DistanceDisplayMode
  {
    Decimal = 0,
    Fractional = 1,
    FeetInches = 2
  }
}
