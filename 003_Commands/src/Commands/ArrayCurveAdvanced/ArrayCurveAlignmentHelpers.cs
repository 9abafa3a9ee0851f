/*
 * Converts alignment modes to combo box indices and back, with one pair of switch methods per axis
 * that fall back to Center for any value or index they do not list.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands.ArrayCurveAdvanced
{
  /// <summary>
  /// Converts between <see cref="ArrayCurveVerticalAlignmentMode"/> / <see cref="ArrayCurveHorizontalAlignmentMode"/> and
  /// the UI combo box order (Bottom=0, Center=1, Top=2, In place=3).
  /// </summary>
  internal static class ArrayCurveAlignmentHelpers
  {
    /// <summary>
    /// Center and any value not listed, such as an undefined enum cast, reach the default and give
    /// index 1.
    /// </summary>
    public static int VerticalToUiIndex(ArrayCurveVerticalAlignmentMode mode)
    {
      switch (mode)
      {
        case ArrayCurveVerticalAlignmentMode.Bottom:
          return 0;
        case ArrayCurveVerticalAlignmentMode.Top:
          return 2;
        case ArrayCurveVerticalAlignmentMode.InPlace:
          return 3;
        default:
          return 1;
      }
    }

    /// <summary>
    /// Reverses VerticalToUiIndex, so the four named modes survive a round trip; any other index,
    /// such as -1, gives Center.
    /// </summary>
    public static ArrayCurveVerticalAlignmentMode VerticalFromUiIndex(int uiIndex)
    {
      switch (uiIndex)
      {
        case 0:
          return ArrayCurveVerticalAlignmentMode.Bottom;
        case 2:
          return ArrayCurveVerticalAlignmentMode.Top;
        case 3:
          return ArrayCurveVerticalAlignmentMode.InPlace;
        default:
          return ArrayCurveVerticalAlignmentMode.Center;
      }
    }

    /// <summary>
    /// Follows the vertical layout, with Left and Right in the Bottom and Top slots 0 and 2.
    /// </summary>
    public static int HorizontalToUiIndex(ArrayCurveHorizontalAlignmentMode mode)
    {
      switch (mode)
      {
        case ArrayCurveHorizontalAlignmentMode.Left:
          return 0;
        case ArrayCurveHorizontalAlignmentMode.Right:
          return 2;
        case ArrayCurveHorizontalAlignmentMode.InPlace:
          return 3;
        default:
          return 1;
      }
    }

    /// <summary>
    /// Index 1 and every out-of-range index, for example 5, read back as Center.
    /// </summary>
    public static ArrayCurveHorizontalAlignmentMode HorizontalFromUiIndex(int uiIndex)
    {
      switch (uiIndex)
      {
        case 0:
          return ArrayCurveHorizontalAlignmentMode.Left;
        case 2:
          return ArrayCurveHorizontalAlignmentMode.Right;
        case 3:
          return ArrayCurveHorizontalAlignmentMode.InPlace;
        default:
          return ArrayCurveHorizontalAlignmentMode.Center;
      }
    }
  }
}
