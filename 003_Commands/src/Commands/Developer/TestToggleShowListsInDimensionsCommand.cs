/*
 * Flips the global setting that shows list buttons in dimension annotations and prints the new
 * state. Each run inverts whatever the current value is.
 */
using System.Collections.Generic;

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
  public class TestToggleShowListsInDimensionsCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestToggleShowListsInDimensions";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Reads the current value, negates it and stores it back, so two runs restore the original
      // state.
      var showLists = !V9Functions.GetShowListsInDimensions();
      V9Functions.SetShowListsInDimensions(showLists);
      var state = showLists ? "shown" : "hidden";
      RhinoApp.WriteLine("List buttons in dimension annotations are now " + state + ".");

      return Result.Success;
    }
  }
}
