// Stand-in for the host's mouse buttons.
namespace Rhino.UI
{
  public enum MouseButton
  {
    None = 0,
    Left = 1,
    Right = 2,
    Middle = 4,
    XButton1 = 8,
    XButton2 = 16,
    /// <summary>The primary (usually left) button.</summary>
    Primary = Left,
    /// <summary>The alternate (usually right) button.</summary>
    Alternate = Right
  }
}
