// Stand-in for the host's kinds of toolbar file source.
namespace Rhino.UI.Internal.RuiIo
{
  public enum RuiFileSource
  {
    /// <summary>The file's own XML elements.</summary>
    FromRuiElements,
  }
}
