/*
 * Shows one On/Off toggle seeded from the EditBlockAttributes application setting and saves the
 * toggle's value back to that setting.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestEnableBlockInstanceAttributeEdits : Command
  {
    /// <summary>
    /// The constructor stores itself so that Instance refers to the most recently constructed
    /// command object.
    /// </summary>
    public TestEnableBlockInstanceAttributeEdits()
    {
      Instance = this;
    }

    ///<summary>The only instance of the TestEnableBlockInstanceAttributeEdits command.</summary>
    public static TestEnableBlockInstanceAttributeEdits Instance { get; private set; }

    public override string EnglishName => "TestEnableBlockInstanceAttributeEdits";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var enabled = new OptionToggle(PersistentSettings.RhinoAppSettings.GetBool("EditBlockAttributes", false), Localization.LocalizeString(@"Off", 2396), Localization.LocalizeString(@"On", 2397));
      var go = new GetOption();
      go.AcceptNothing(true);
      go.SetCommandPrompt(Localization.LocalizeString(@"Block Instance Attribute Edit", 2398));
      go.AddOptionToggle(Localization.LocalizeString(@"EditSubObjectAttributes", 2399), ref enabled);

      go.Get();
      // Only clicking the toggle returns Option, and the value is saved at once. Enter, which
      // returns Nothing, or Escape leaves the setting unchanged.
      if (go.Result() != GetResult.Option)
      {
        return Result.Cancel;
      }

      PersistentSettings.RhinoAppSettings.SetBool("EditBlockAttributes", enabled.CurrentValue);

      return Result.Success;
    }
  }
}
