/*
 * Provides the NamedSelections command and registers its docked panel. Interactive runs only open
 * the panel. Scripted runs drive the same per-document view model through command-line options:
 * list, save, select, delete and rename named selections, or set the panel's visibility. The view
 * model is fetched from, or created in, the document's runtime data and reloads its saved
 * selections before any option runs. The last constructed command is exposed through the static
 * Instance property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Commands.UI;
using Commands.ViewModels;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner | Style.Transparent)]
  public class NamedSelections : Command
  {
    public NamedSelections()
    {
      // Instance returns whichever NamedSelections object was constructed most recently; it is
      // null until one is constructed.
      _instance = this;
      Panels.RegisterPanel(PlugIn, typeof(NamedSelectionsPanel), Localization.LocalizeString("Named Selections", 1943), null, ResourceIds.Tabs_TabNamedSelectionsSvg);
    }

    private static NamedSelections _instance;
    public static NamedSelections Instance => _instance;

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("NamedSelections");

    #region scripting methods
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Interactive)
        Panels.OpenPanel(NamedSelectionsPanel.PanelId);
      else
        CreateNamedSelectionCommandLineOptions(doc);
      return Result.Success;
    }

    void CreateNamedSelectionCommandLineOptions(RhinoDoc doc)
    {
      // Reuses the view model stored in the document's runtime data, creating one keyed by the
      // document serial number if none exists; if the document lookup fails or the stored value is
      // another type, a fresh, unstored view model is used.
      var viewModel = RhinoDoc.FromRuntimeSerialNumber(doc.RuntimeSerialNumber)?.RuntimeData.GetValue(typeof(NamedSelectionsViewModel), rhinoDoc => new NamedSelectionsViewModel(doc.RuntimeSerialNumber))
        as NamedSelectionsViewModel ?? new NamedSelectionsViewModel(doc.RuntimeSerialNumber);
      // Reloads saved selections so that List, Select, Delete and Rename work on current data.
      viewModel.ReadSavedNamedSelectionArray();
      var toggleReplace = new OptionToggle(true, Localization.LocalizeCommandOptionValue("Off", 1768), Localization.LocalizeCommandOptionValue("On", 1769));

      var getNamedOptions = new GetOption();
      getNamedOptions.SetCommandPrompt(Localization.LocalizeString("Choose named selection option", 2143));

      var list = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("List", 1577));
      var save = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("Save", 1578));
      var select = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("Select", 1762));
      var delete = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("Delete", 1763));
      var rename = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("Rename", 1764));
      var tabVisibility = getNamedOptions.AddOption(Localization.LocalizeCommandOptionName("TabVisibility", 1765));
      var replace = getNamedOptions.AddOptionToggle(Localization.LocalizeCommandOptionName("Replace", 1767), ref toggleReplace);

      // Choosing the Replace toggle only flips its value, so the prompt repeats until a non-toggle
      // option is picked or the prompt ends some other way.
      do getNamedOptions.Get(); while (getNamedOptions.OptionIndex() == replace);
      // Cancel, Enter or any non-option result exits without doing anything.
      if (getNamedOptions.Result() != GetResult.Option)
        return;

      if (getNamedOptions.OptionIndex() == list)
      {
        // Only NsGridItem entries are printed; other item types in the collection are skipped.
        foreach (var name in viewModel.TreeGridCollection.OfType<NsGridItem>().Select(c => c.NamedSelection.Name).ToList())
          RhinoApp.WriteLine(name);
      }

      if (getNamedOptions.OptionIndex() == save)
      {
        // Grips, reference objects and lights are included so that a selection made of any of them
        // can be saved.
        var objList = doc.Objects.GetObjectList(new ObjectEnumeratorSettings()
        {
          NormalObjects = true,
          IncludeGrips = true,
          ReferenceObjects = true,
          IncludeLights = true,
        });
        // Passing true also checks subobjects, and any nonzero selection state counts as selected.
        var selected = objList.Where(i => i.IsSelected(true) > 0).ToList();
        if (!selected.Any())
        {
          RhinoApp.WriteLine(Localization.LocalizeString("No selected objects found", 2150));
          return;
        }
        var getName = new GetString();
        getName.SetCommandPrompt(Localization.LocalizeString("Name of saved selection", 2151));
        getName.Get();
        if (getName.Result() != GetResult.String)
          return;
        // Passes RunMode.Scripted and the current Replace toggle value, so the view model treats
        // the save as a command-line save.
        viewModel.CreateNamedSectionButtonClick(getName.StringResult(), RunMode.Scripted, toggleReplace.CurrentValue);
      }

      if (getNamedOptions.OptionIndex() == select)
      {
        var getName = new GetString();
        getName.SetCommandPrompt(Localization.LocalizeString("Name of selection to select", 2152));
        getName.Get();
        if (getName.Result() != GetResult.String)
          return;

        // The name is asked for first; if there are no saved selections, the command then returns
        // without a message.
        if (!viewModel.TreeGridCollection.Any())
          return;
        viewModel.SelectNamedSelections(getName.StringResult());
      }

      if (getNamedOptions.OptionIndex() == delete)
      {
        var getName = new GetString();
        getName.SetCommandPrompt(Localization.LocalizeString("Name of selection to delete", 2153));
        getName.Get();
        if (getName.Result() != GetResult.String)
          return;

        if (!viewModel.TreeGridCollection.Any())
          return;
        viewModel.DeleteNamedSelection(getName.StringResult());
      }

      if (getNamedOptions.OptionIndex() == rename)
      {
        var getName = new GetString();
        getName.SetCommandPrompt(Localization.LocalizeString("Name of selection to rename", 2154));
        getName.Get();
        if (getName.Result() != GetResult.String)
          return;
        // Rename asks for both the old and the new name before checking whether any selections
        // exist.
        var getNewName = new GetString();
        getNewName.SetCommandPrompt(Localization.LocalizeString("New selection name", 2155));
        getNewName.Get();
        if (getNewName.Result() != GetResult.String)
          return;

        if (!viewModel.TreeGridCollection.Any())
          return;
        viewModel.RenamedNamedSelection(getName.StringResult(), getNewName.StringResult());
      }

      if (getNamedOptions.OptionIndex() == tabVisibility)
        PanelVisibilitySetter();
    }

    /// <summary>
    /// Asks Yes, No or Toggle for the panel's visibility, with the default shown as Yes when the
    /// panel is open and No when it is closed; for example, on an open panel, Toggle (index 2)
    /// closes it. Yes and No act only when they change the state. Any result other than picking an
    /// option leaves the panel as it is.
    /// </summary>
    private void PanelVisibilitySetter()
    {
      Guid panelId = NamedSelectionsPanel.PanelId;
      bool visible = Panels.IsPanelVisible(panelId, true);

      IEnumerable<LocalizeStringPair> yes_no_toggle = new List<LocalizeStringPair> { Localization.LocalizeCommandOptionValue("Yes", 1213), Localization.LocalizeCommandOptionValue("No", 1214), Localization.LocalizeCommandOptionValue("Toggle", 1215) };
      int defval = (visible ? 0 : 1);
      GetOption go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Choose named selections option", 1944));
      go.AddOptionList(Localization.LocalizeCommandOptionName("TabVisible", 1212), yes_no_toggle, defval);
      GetResult gr = go.Get();
      if (GetResult.Option == gr)
      {
        var opt = go.Option();
        if (null == opt)
          return;
        defval = opt.CurrentListOptionIndex;
        if (0 == defval)
        {
          if (false == visible)
            Panels.OpenPanel(panelId);
        }
        else if (1 == defval)
        {
          if (visible)
            Panels.ClosePanel(panelId);
        }
        else
        {
          if (visible)
            Panels.ClosePanel(panelId);
          else
            Panels.OpenPanel(panelId);
        }
      }
      return;
    }
    #endregion
  }
}
