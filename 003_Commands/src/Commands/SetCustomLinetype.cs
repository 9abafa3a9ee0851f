/*
 * Applies a custom linetype to objects through LinetypeDialogCustom, whose ViewModel carries every
 * setting. The objects come from the current selection or, if nothing is selected, from a prompt.
 * Interactive runs show the dialog. Scripted runs edit the same view model through a command-line
 * option loop that ends with success on Enter, or otherwise calls the view model's CancelButton.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  public class SetCustomLinetype : Command
  {
    public override string EnglishName => LOC.COMMANDNAME(nameof(SetCustomLinetype));
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Preselected objects are used as they are, whatever their type.
      var objects = doc.Objects.GetSelectedObjects(false, false).ToArray();

      if (!objects.Any())
      {
        // No geometry filter is set, so objects of any type can be picked.
        var go_objects = new GetObject();
        go_objects.SetCommandPrompt(Localization.LocalizeString("Select objects for custom linetypes", 2009));
        // At least one object, with no upper limit.
        go_objects.GetMultiple(1, 0);
        if (go_objects.Result() != Rhino.Input.GetResult.Object)
          return Result.Cancel;

        objects = go_objects.Objects().Select(c => c.Object()).ToArray();
      }

      var dialog = new LinetypeDialogCustom(doc, objects);
      if (mode == RunMode.Interactive)
      {
        // The dialog's outcome is not checked. This path always returns Success below.
        dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      }
      else
      {
        var linetypeViewModel = dialog.ViewModel;
        // Width is bounded to 0 or more, while the taper values have no bounds. Each option starts
        // from the view model's current value.
        var widthInputValue = new OptionDouble(linetypeViewModel.Linetype.Width, 0, Double.MaxValue);
        var taperEnabledInput = new OptionToggle(linetypeViewModel.TaperEnabled, Localization.LocalizeCommandOptionValue("Off", 2181), Localization.LocalizeCommandOptionValue("On", 2182));
        var taperPositionInputValue = new OptionDouble(linetypeViewModel.TaperPosition);
        var taperWidthInputValue = new OptionDouble(linetypeViewModel.TaperWidth);
        var taperEndWidthInputValue = new OptionDouble(linetypeViewModel.TaperEndWidth);

        // Positions in these arrays are the indices stored in the view model's
        // SelectedWidthUnitIndex, SelectedCapStyleIndex and SelectedJoinStyleIndex.
        var widthUnitChoices = new LocalizeStringPair[] { Localization.LocalizeCommandOptionValue("Pixels", 2183), Localization.LocalizeCommandOptionValue("DocumentLength", 2283), Localization.LocalizeCommandOptionValue("Millimeters", 2335), Localization.LocalizeCommandOptionValue("Meters", 2336), Localization.LocalizeCommandOptionValue("Inches", 2337), Localization.LocalizeCommandOptionValue("Feet", 2428) };
        var capStyleChoices = new LocalizeStringPair[] { Localization.LocalizeCommandOptionValue("Round", 2429), Localization.LocalizeCommandOptionValue("Flat", 2430), Localization.LocalizeCommandOptionValue("Square", 2431) };
        var joinStyleChoices = new LocalizeStringPair[] { Localization.LocalizeCommandOptionValue("Round", 2433), Localization.LocalizeCommandOptionValue("Miter", 2436), Localization.LocalizeCommandOptionValue("Bevel", 2437) };

        GetOption go = new GetOption();
        go.SetCommandPrompt(Localization.LocalizeString("Select custom linetype options", 2456));
        // Enter then yields GetResult.Nothing, which is the only way the loop ends in success.
        go.AcceptNothing(true);

        while (true)
        {
          // Options are rebuilt on every pass so that Name and Pattern show the values just
          // entered.
          go.ClearCommandOptions();
          go.AddOption(Localization.LocalizeCommandOptionName("Name", 2098), linetypeViewModel.Name);
          go.AddOption(Localization.LocalizeCommandOptionName("Pattern", 2137), linetypeViewModel.PatternString);
          go.AddOptionDouble(Localization.LocalizeCommandOptionName("Width", 2138), ref widthInputValue);
          int widthUnitListOption = go.AddOptionList(Localization.LocalizeCommandOptionName("Units", 2139), widthUnitChoices, linetypeViewModel.SelectedWidthUnitIndex);
          int capStyleListOption = go.AddOptionList(Localization.LocalizeCommandOptionName("CapStyle", 2144), capStyleChoices, linetypeViewModel.SelectedCapStyleIndex);
          int joinStyleListOption = go.AddOptionList(Localization.LocalizeCommandOptionName("JoinStyle", 2145), joinStyleChoices, linetypeViewModel.SelectedJoinStyleIndex);
          go.AddOptionToggle(Localization.LocalizeCommandOptionName("TaperEnabled", 2146), ref taperEnabledInput);
          go.AddOptionDouble(Localization.LocalizeCommandOptionName("TaperPosition", 2147), ref taperPositionInputValue);
          go.AddOptionDouble(Localization.LocalizeCommandOptionName("TaperWidth", 2148), ref taperWidthInputValue);
          go.AddOptionDouble(Localization.LocalizeCommandOptionName("TaperEndWidth", 2149), ref taperEndWidthInputValue);

          go.Get();
          // Clicking an option keeps looping. Enter, Escape or any other result leaves the loop.
          if (go.Result() != Rhino.Input.GetResult.Option)
            break;

          // Name and Pattern are plain options without bound values, so picking one opens a
          // literal-string prompt, which allows spaces. Cancelling that prompt leaves the old
          // value.
          if (go.Option().EnglishName != null && go.Option().EnglishName.Equals("Name"))
          {
            var get_string = new GetString();
            get_string.SetCommandPrompt(Localization.LocalizeString("Enter pattern string", 2467));
            get_string.GetLiteralString();
            if (get_string.Result() == Rhino.Input.GetResult.String)
            {
              linetypeViewModel.Name = get_string.StringResult();
            }
          }

          if (go.Option().EnglishName != null && go.Option().EnglishName.Equals("Pattern"))
          {
            var get_string = new GetString();
            get_string.SetCommandPrompt(Localization.LocalizeString("Enter pattern string", 2485));
            get_string.GetLiteralString();
            if (get_string.Result() == Rhino.Input.GetResult.String)
            {
              linetypeViewModel.PatternString = get_string.StringResult();
            }
          }
          // Width and the taper values are copied back on every pass, whichever option was
          // clicked, because the ref-bound option objects hold the current input.
          linetypeViewModel.Width = widthInputValue.CurrentValue;
          // List choices are not bound by reference, so each is written back only when its own
          // option index was the one picked.
          if (go.OptionIndex() == widthUnitListOption)
          {
            linetypeViewModel.SelectedWidthUnitIndex = go.Option().CurrentListOptionIndex;
          }
          if (go.OptionIndex() == capStyleListOption)
          {
            linetypeViewModel.SelectedCapStyleIndex = go.Option().CurrentListOptionIndex;
          }
          if (go.OptionIndex() == joinStyleListOption)
          {
            linetypeViewModel.SelectedJoinStyleIndex = go.Option().CurrentListOptionIndex;
          }

          linetypeViewModel.TaperEnabled = taperEnabledInput.CurrentValue;
          linetypeViewModel.TaperPosition = taperPositionInputValue.CurrentValue;
          linetypeViewModel.TaperWidth = taperWidthInputValue.CurrentValue;
          linetypeViewModel.TaperEndWidth = taperEndWidthInputValue.CurrentValue; 
        }

        if (go.Result() == Rhino.Input.GetResult.Nothing)
        {
          return Result.Success;
        }

        // Leaving the loop without Enter, for example with Escape, tells the view model to cancel
        // and returns Cancel.
        linetypeViewModel.CancelButton();
        return Result.Cancel;
      }

      return Result.Success;
    }
  }
}
