// Stand-in for the host's kinds of annotation toggle buttons (font faces and text alignments), each with its image.
namespace Rhino.UI.Controls
{
  public enum ToggleButtonType
  {
    FontBold,
    FontItalic,
    FontUnderlined,
    Bold,
    Italic,
    Underline,
    AlignHLeft,
    AlignHCenter,
    AlignHRight,
    AlignHJustified,
    AlignVTop,
    AlignVCenter,
    AlignVBottom,
    Left,
    Center,
    Right
  }
}
