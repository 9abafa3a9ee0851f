// Stand-in for the host's toolbar file comparison: a toolbar file on disk against the loaded file of the same id, each
// difference in toolbars, their items, macros and menus listed.
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.RuiCompare
{
  public class RuiCompareDialog : Rhino.UI.Forms.CommandDialog
  {
    RuiCompareDialog(string fileName, List<string> differences)
    {
      Title = "Compare " + fileName;
      Differences = differences;
      Content = new ListBox { DataStore = differences };
    }

    public List<string> Differences { get; }

    /// <summary>Shows the differences of the file from the loaded one; Failure when it can't be read or no file of its id
    /// is loaded.</summary>
    public static Result ShowFor(string fileName, Window owner)
    {
      var read = AssembledSerialization.TryDeserialize(fileName, out var file);
      if (!read.IsSuccess)
      {
        foreach (var message in read.Messages)
          RhinoApp.WriteLine(message);
        return Result.Failure;
      }
      if (!RuiCache.GlobalInstance.TryGetRuiFile(file.Id, out var loaded))
      {
        RhinoApp.WriteLine("No toolbar file with the id of '{0}' is loaded.", fileName);
        return Result.Failure;
      }
      using (var dialog = new RuiCompareDialog(fileName, Compare(loaded, file)))
        return dialog.ShowModal(owner ?? RhinoEtoApp.MainWindow);
    }

    /// <summary>What the second file has different from the first.</summary>
    public static List<string> Compare(RuiFile loaded, RuiFile other)
    {
      var list = new List<string>();
      foreach (var t in other.Toolbars)
      {
        var mine = loaded.Toolbars.FirstOrDefault(x => x.Id == t.Id);
        if (mine == null)
          list.Add("Toolbar added: " + t.Name.GetText());
        else
        {
          if (mine.Name.GetText() != t.Name.GetText())
            list.Add("Toolbar renamed: " + mine.Name.GetText() + " -> " + t.Name.GetText());
          if (!mine.Items.Select(i => i.Id).SequenceEqual(t.Items.Select(i => i.Id)))
            list.Add("Toolbar items changed: " + t.Name.GetText());
        }
      }
      foreach (var t in loaded.Toolbars.Where(t => other.Toolbars.All(x => x.Id != t.Id)))
        list.Add("Toolbar removed: " + t.Name.GetText());
      foreach (var m in other.Macros)
      {
        var mine = loaded.Macros.FirstOrDefault(x => x.Id == m.Id);
        if (mine == null)
          list.Add("Macro added: " + m.Script);
        else if (mine.Script != m.Script)
          list.Add("Macro changed: " + mine.Script + " -> " + m.Script);
      }
      foreach (var m in loaded.Macros.Where(m => other.Macros.All(x => x.Id != m.Id)))
        list.Add("Macro removed: " + m.Script);
      foreach (var m in other.Menus.Where(m => loaded.Menus.All(x => x.Id != m.Id)))
        list.Add("Menu added: " + m.Name.GetText());
      foreach (var m in loaded.Menus.Where(m => other.Menus.All(x => x.Id != m.Id)))
        list.Add("Menu removed: " + m.Name.GetText());
      return list;
    }
  }
}
