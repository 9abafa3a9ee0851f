/*
 * Command that shows or hides a per-document panel for document user text. The constructor
 * registers the panel and records the static instance. When run from a script, the command asks
 * for Hide, Show or Toggle; otherwise it just opens the panel.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.ObjectProperties;

namespace RhinoUserText.Commands
{
  public class DocumentText : Command
  {
    static DocumentText _instance;
    public DocumentText()
    {
      Rhino.UI.Panels.RegisterPanel(PlugIn, typeof(UserStringsPanelControl), Rhino.UI.Localization.LocalizeString("Document User Text", 1264), null, Rhino.Resources.ResourceIds.Tabs_TabDocumentUsertextSvg, PanelType.PerDoc);
      // Instance returns the most recently constructed command object, or null before any
      // construction.
      _instance = this;
    }

    public static DocumentText Instance
    {
      get { return _instance; }
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("DocumentText"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var id = UserStringsPanelControl.PanelId;
      bool visible = Rhino.UI.Panels.IsPanelVisible(id, true);
      if (mode == RunMode.Scripted)
      {
        var go = new GetOption();
        go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Choose document text option", 1265));
        int hide = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Hide", 1448));
        int show = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Show", 1449));
        int toggle = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Toggle", 1450));
        go.Get();
        // A cancelled or otherwise unsuccessful get ends the command with that same result.
        if (go.CommandResult() != Result.Success) return go.CommandResult();
        var option = go.Option();
        if (option == null) return Result.Failure;
        int idx = option.Index;
        // Options are told apart by the indexes AddOption returned. Hide and Show check visibility
        // first, so asking for the current state does nothing.
        if (idx == hide)
        {
          if (visible)
            Rhino.UI.Panels.ClosePanel(id);
        }
        else if (idx == show)
        {
          if (!visible)
            Rhino.UI.Panels.OpenPanel(id);
        }
        else if (idx == toggle)
        {
          if (visible)
            Rhino.UI.Panels.ClosePanel(id);
          else
            Rhino.UI.Panels.OpenPanel(id);
        }
      }
      else
      {
        // Interactive runs always open the panel and never close it.
        Rhino.UI.Panels.OpenPanel(id);
      }
      return Result.Success;
    }

  }
}
