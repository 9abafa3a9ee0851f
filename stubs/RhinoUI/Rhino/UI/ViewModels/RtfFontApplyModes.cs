// Stand-in for the host's choice of what a font change in the annotation text editor applies to.
namespace Rhino.UI.ViewModels
{
  public enum RtfFontApplyModes
  {
    /// <summary>Only the selected text takes the font.</summary>
    Selection = 0,
    /// <summary>The whole text takes the font.</summary>
    AllText = 1
  }
}
