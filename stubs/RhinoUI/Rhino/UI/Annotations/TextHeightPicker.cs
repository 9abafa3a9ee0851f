// Stand-in for the host's text height picker: asks for a height on the command line.
using Rhino.Input;
using Rhino.Input.Custom;

namespace Rhino.UI.Annotations
{
  public static class TextHeightPicker
  {
    /// <summary>Asks for a positive text height, starting from the given one; false when none is given.</summary>
    public static bool TryPick(ref double height)
    {
      var gn = new GetNumber();
      gn.SetCommandPrompt(Localization.LocalizeString("Text height", 0));
      if (height > 0) gn.SetDefaultNumber(height);
      gn.SetLowerLimit(0.0, true);
      if (gn.Get() != GetResult.Number) return false;
      height = gn.Number();
      return true;
    }
  }
}
