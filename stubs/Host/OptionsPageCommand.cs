// Stand-in for the CAD host program: its OptionsPage command, which shows the Options page the
// loaded plug-ins register under the typed English name; -OptionsPage runs the page's script.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Host
{
  public class OptionsPageCommand : Command
  {
    public override string EnglishName { get { return "OptionsPage"; } }

    /// <summary>The Options pages of the loaded plug-ins, in their load order.</summary>
    internal static List<OptionsDialogPage> Pages()
    {
      return Rhino.PlugIns.PlugIn.Loaded.SelectMany(p => p.GetOptionsDialogPages()).ToList();
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string name = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Options page", false, ref name);
      if (rc != Result.Success) return rc;
      // A leading underscore asks for the English name, which is the one kept here.
      name = name.TrimStart('_');
      var page = Pages().FirstOrDefault(p => string.Equals(p.EnglishPageTitle, name, StringComparison.OrdinalIgnoreCase));
      if (page == null)
      {
        RhinoApp.WriteLine("Unknown options page: {0}", name);
        return Result.Failure;
      }
      if (mode == RunMode.Scripted) return page.RunScript(doc, mode);
      return ShowPages(new[] { page }, page.LocalPageTitle) ? Result.Success : Result.Cancel;
    }

    /// <summary>
    /// A dialog with a tab a page holding its control; OK applies every page, Cancel cancels them.
    /// True when applied.
    /// </summary>
    internal static bool ShowPages(IList<OptionsDialogPage> pages, string title)
    {
      var tabs = new Eto.Forms.TabControl();
      foreach (var page in pages)
        tabs.Pages.Add(new Eto.Forms.TabPage { Text = page.LocalPageTitle, Content = page.PageControl as Eto.Forms.Control });
      // A page is activated when its tab is shown.
      int shown = -1;
      Action activate = () =>
      {
        if (shown == tabs.SelectedIndex) return;
        if (shown >= 0) pages[shown].OnActivate(false);
        shown = tabs.SelectedIndex;
        if (shown >= 0) pages[shown].OnActivate(true);
      };
      tabs.SelectedIndexChanged += (s, e) => activate();
      tabs.SelectedIndex = 0;
      activate();

      var dialog = new Eto.Forms.Dialog<bool> { Title = title };
      var ok = new Eto.Forms.Button { Text = "OK" };
      var cancel = new Eto.Forms.Button { Text = "Cancel" };
      ok.Click += (s, e) => { if (pages.All(p => p.OnApply())) dialog.Close(true); };
      cancel.Click += (s, e) => dialog.Close(false);
      dialog.DefaultButton = ok; dialog.AbortButton = cancel;
      dialog.Content = new Eto.Forms.TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { new Eto.Forms.TableRow(tabs) { ScaleHeight = true }, new Eto.Forms.TableLayout(new Eto.Forms.TableRow(null, ok, cancel)) } };
      if (dialog.ShowModal()) return true;
      foreach (var page in pages) page.OnCancel();
      return false;
    }
  }
}
