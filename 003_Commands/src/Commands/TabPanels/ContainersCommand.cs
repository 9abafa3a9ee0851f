/*
 * Implements the Containers command. In interactive mode it opens the containers dialog; in
 * scripted mode it runs a command-line loop offering List and Show. List writes every container,
 * with its toolbars and panels, into a text window. Show finds one container by id or name and
 * sets its visibility. A dock bar changes and the layout is recomputed only when the requested
 * visibility differs from the current one. A failed or cancelled Show ends the whole loop with
 * that result.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;
using LOC = Rhino.UI.LOC;
using Localization = Rhino.UI.Localization;

namespace Commands.Commands.TabPanels
{
  public class ContainersCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Containers");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Any mode other than interactive, such as a script or macro, goes to the command-line
      // option loop.
      return mode == RunMode.Interactive ? ContainersDialog.Show(doc, null) : Script(doc);
    }

    /// <summary>
    /// Repeats the option prompt until the user presses Enter (GetResult.Nothing) or the getter
    /// stops succeeding, then returns the getter's CommandResult at that point.
    /// </summary>
    public Result Script(RhinoDoc doc)
    {
      string key = Localization.LocalizeString("Containers", this, 2367);

      // Builds the text from a new view model on every List choice, so it reflects the containers
      // as they are at that moment. Each container line is followed by tab-indented lines, one per
      // child, labelled Toolbar or Panel according to IsToolBar.
      void List()
      {
        var builder = new System.Text.StringBuilder();
        foreach (var item in new CollectionsViewModel().Items)
        {
          builder.AppendLine(item.Text);
          foreach (var child in item.Collection.Items)
          {
            if (child.IsToolBar)
              builder.AppendLine(string.Format(Localization.LocalizeString("\tToolbar:\t{0}", this, 2368), child.LocalizedText));
            else
              builder.AppendLine(string.Format(Localization.LocalizeString("\tPanel:\t{0}", this, 2369), child.LocalizedText));
          }
        }

        var title = Localization.LocalizeString("Containers", this, 2370);
        UnsafeNativeMethods.CRhinoTextOut_ShowDialog(builder.ToString(), title, false);
      }

      using (var getter = new Rhino.Input.Custom.GetOption())
      {
        getter.SetCommandPrompt(key);
        getter.AcceptNothing(true);
        int listIndex = getter.AddOption(Localization.LocalizeCommandOptionName("List", 2371));
        int showIndex = getter.AddOption(Localization.LocalizeCommandOptionName("Show", 2372));

        getter.Get();
        while (getter.CommandResult() == Result.Success && getter.Result() != Rhino.Input.GetResult.Nothing)
        {
          // Any result that is neither an option nor Nothing, such as typed text, just prompts
          // again.
          if (getter.Result() == Rhino.Input.GetResult.Option && getter.Option() is not null)
          {
            var option = getter.Option();
            if (option.Index == listIndex)
              List();
            else if (option.Index == showIndex)
            {
              // A non-success result from Show returns at once and ends the loop; success goes
              // back to the prompt.
              var result = ScriptShow(doc);
              if (result != Result.Success)
                return result;
            }
          }
          getter.Get();
        }
        return getter.CommandResult();
      }
    }

    public Result ScriptShow(RhinoDoc doc)
    {
      string inputString = string.Empty;
      var result = Rhino.Input.RhinoGet.GetString(Localization.LocalizeString("Container name", this, 2331), false, ref inputString);
      if (result != Result.Success)
        return result;

      // The return value of TryParse is not used. Text that is not a Guid leaves guidId as
      // Guid.Empty, and whenever the id lookup gives null, the same text is tried as a container
      // name.
      Guid.TryParse(inputString, out Guid guidId);
      var container = TabPanelCollections.FromDockBarId(guidId) ?? TabPanelCollections.FromName(inputString);

      if (container == null)
      {
        Rhino.RhinoApp.WriteLine(Localization.LocalizeString("Container not found", this, 2332));
        return Result.Failure;
      }

      var getOpt = new Rhino.Input.Custom.GetOption();
      getOpt.SetCommandPrompt(Localization.LocalizeString("Container visibility", this, 2333));
      getOpt.AcceptNothing(true);
      getOpt.SetDefaultString(Localization.LocalizeString("Toggle", this, 2334));
      int optShow = getOpt.AddOption(Localization.LocalizeCommandOptionName("Show", this, 2445));
      int optHide = getOpt.AddOption(Localization.LocalizeCommandOptionName("Hide", this, 2446));
      int optToggle = getOpt.AddOption(Localization.LocalizeCommandOptionName("Toggle", this, 2447));
      getOpt.Get();
      if (getOpt.CommandResult() != Result.Success)
        return getOpt.CommandResult();

      bool visible = container.State(doc).IsVisible;
      GetResult rc = getOpt.Result();

      switch (rc)
      {
        // Enter and typed text both toggle, matching the Toggle default shown in the prompt. An
        // unknown option index, or any other result, returns Result.Nothing and leaves visibility
        // unchanged.
        case GetResult.Nothing:
        case GetResult.String:
          visible = !visible;
          break;

        case GetResult.Option:
          if (getOpt.OptionIndex() == optShow)
            visible = true;
          else if (getOpt.OptionIndex() == optHide)
            visible = false;
          else if (getOpt.OptionIndex() == optToggle)
            visible = !visible;
          else
            return Result.Nothing;
          break;

        default:
          return Result.Nothing;
      }

      // Checked against the current state, so a container already in the requested state is
      // neither shown again nor followed by a layout recalculation. The message below is still
      // printed. Example: for a hidden container with Show chosen, visible becomes true and
      // differs, so the bar is shown and the layout recomputed.
      if (visible != container.State(doc).IsVisible)
      {
        TabPanelDockBars.Show(doc, container.DockBarId, visible);
        TabPanelDockBars.RecalculateRhinoLayout(doc);
      }

      if (visible)
        Rhino.RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Container '{0}' shown", this, 2338), container.Name));
      else
        Rhino.RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Container '{0}' hidden", this, 2339), container.Name));

      return Result.Success;
    }
  }
}
