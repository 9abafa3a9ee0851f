// Stand-in for the host's text justifications.
namespace Rhino.Geometry
{
  /// <summary>
  /// Lacks the host enum's Flags attribute, so an unnamed combination such as Left | Center prints
  /// as 3.
  /// </summary>
  public enum TextJustification
  {
    None = 0,
    Left = 1,
    Center = 2,
    Right = 4,
    Bottom = 65536,
    Middle = 131072,
    Top = 262144,
    BottomLeft = 65537,
    BottomCenter = 65538,
    BottomRight = 65540,
    MiddleLeft = 131073,
    MiddleCenter = 131074,
    MiddleRight = 131076,
    TopLeft = 262145,
    TopCenter = 262146,
    TopRight = 262148
  }
}
