// Stand-in for the host's point display styles.
namespace Rhino.Display
{
  public enum PointStyle
  {
    Simple = 1,
    ControlPoint = 2,
    ActivePoint = 3,
    X = 4,
    RoundSimple = 5,
    RoundControlPoint = 6,
    RoundActivePoint = 7,
    Square = 8,
    Circle = 9,
    Triangle = 10,
    Heart = 11,
    Chevron = 12,
    Clover = 13,
    Tag = 14,
    Asterisk = 15,
    Pin = 16,
    ArrowTail = 17,
    ArrowTip = 18,
    Photon = 19
  }
}
