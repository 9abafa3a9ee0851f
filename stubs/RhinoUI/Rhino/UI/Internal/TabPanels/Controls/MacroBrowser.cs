// Stand-in for the host's macro browser: a list of the macros of every loaded toolbar file, with the picked macro's
// script to edit.
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class MacroBrowser : Rhino.UI.Forms.CommandDialog
  {
    MacroBrowser(Guid fileId, Guid macroId, bool allowEditing)
    {
      Title = "Macros";
      Macros = RuiCache.GlobalInstance.Files.SelectMany(f => f.Macros.Select(m => new MacroController(f, m))).ToList();
      List = new ListBox { DataStore = Macros };
      Script = new TextArea { ReadOnly = !allowEditing };
      List.SelectedIndexChanged += (s, e) => Script.Text = (List.SelectedValue as MacroController)?.Macro.Script ?? string.Empty;
      Script.TextChanged += (s, e) =>
      {
        if (allowEditing && List.SelectedValue is MacroController macro)
          macro.Macro.Script = Script.Text;
      };
      List.SelectedIndex = Macros.FindIndex(m => m.FileId == fileId && m.Id == macroId);
      Content = new StackLayout { Items = { List, Script } };
    }

    public List<MacroController> Macros { get; }
    public ListBox List { get; }
    public TextArea Script { get; }

    /// <summary>Shows the browser with the given macro picked; the picked macro on OK (the stand-in picks one at a
    /// time), else none.</summary>
    public static Result Show(Window owner, Guid fileId, Guid macroId, bool multipleSelection, bool allowEditing, out MacroController[] macros)
    {
      var dialog = new MacroBrowser(fileId, macroId, allowEditing);
      var rc = dialog.ShowModal(owner ?? RhinoEtoApp.MainWindow);
      macros = rc == Result.Success && dialog.List.SelectedValue is MacroController picked ? new[] { picked } : new MacroController[0];
      return rc;
    }
  }
}
