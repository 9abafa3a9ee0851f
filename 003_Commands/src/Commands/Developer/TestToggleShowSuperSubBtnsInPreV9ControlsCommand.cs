/*
 * Flips the boolean app setting that enables superscript and subscript buttons in pre-V9
 * annotation controls. It prints nothing and always returns Success.
 */
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;
using Rhino.UI.Annotations;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestToggleShowSuperSubBtnsInPreV9ControlsCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestToggleShowSuperSubBtnsInPreV9Controls";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The return value of TryGetBool is ignored; the setting is written as the negation of
      // whatever the out parameter holds.
      RhinoAppSettings.TryGetBool("AnnotationEnableSuperSubScriptButtonsPreV9", out var value);
      RhinoAppSettings.SetBool("AnnotationEnableSuperSubScriptButtonsPreV9", !value);

      return Result.Success;
    }
  }
}
