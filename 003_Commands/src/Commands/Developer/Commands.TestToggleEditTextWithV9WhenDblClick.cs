/*
 * Each run flips the stored boolean app setting named EditAnnotationTextWithV9OnDblClick and
 * writes the new value back, so running it twice restores the earlier value.
 */
using Rhino.Commands;
using static Rhino.PersistentSettings;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestToggleEditTextWithV9WhenDblClickCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestToggleEditAnnotationTextWithV9OnDblClick";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      {
        // The bool returned by TryGetBool is ignored, and the value read is negated whether or not
        // the key was found.
        RhinoAppSettings.TryGetBool("EditAnnotationTextWithV9OnDblClick", out bool prevVal);
        RhinoAppSettings.SetBool("EditAnnotationTextWithV9OnDblClick", !prevVal);
      }
      return Result.Success;
    }
  }
}
