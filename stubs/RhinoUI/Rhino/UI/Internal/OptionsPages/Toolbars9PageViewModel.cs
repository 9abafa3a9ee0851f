// Stand-in for the host's toolbar options page, as typed on the command line: lists the loaded toolbar files, and opens,
// closes or saves them until Enter.
using System;
using System.Linq;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.OptionsPages
{
  public class Toolbars9PageViewModel : ViewModel
  {
    public Toolbars9PageViewModel(RhinoDoc doc) { Document = doc; }

    public RhinoDoc Document { get; }

    public void RunScript()
    {
      while (true)
      {
        foreach (var file in RuiCache.GlobalInstance.Files)
          RhinoApp.WriteLine("  {0}  {1}", file.Alias, file.FilePath);
        var go = new GetOption();
        go.SetCommandPrompt("Toolbar files");
        go.AcceptNothing(true);
        int open = go.AddOption("Open"), close = go.AddOption("Close"), save = go.AddOption("Save");
        if (go.Get() != GetResult.Option)
          return;
        var index = go.OptionIndex();
        if (index == save)
        {
          foreach (var file in RuiCache.GlobalInstance.Files)
            if (!new RuiFileSerializer(file).TrySerialize())
              RhinoApp.WriteLine("'{0}' was not saved.", file.Alias);
          continue;
        }
        var name = string.Empty;
        if (RhinoGet.GetString(index == open ? "Toolbar file to open" : "Toolbar file to close", false, ref name) != Rhino.Commands.Result.Success)
          return;
        if (index == open)
        {
          if (ToolBarFileController.LinkToFile(name) == null)
            RhinoApp.WriteLine("'{0}' was not opened.", name);
        }
        else if (index == close)
        {
          var file = RuiCache.GlobalInstance.Files.FirstOrDefault(f => string.Equals(f.Alias, name, StringComparison.OrdinalIgnoreCase));
          if (file == null || !RuiCache.GlobalInstance.TryRemoveRuiFile(file, !string.IsNullOrEmpty(file.FilePath)))
            RhinoApp.WriteLine("'{0}' was not closed.", name);
        }
      }
    }
  }
}
