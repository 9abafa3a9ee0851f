// Stand-in for the host's dock bar browser: a check box per dock bar; OK shows and hides them as checked.
using System;
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelDockBarsBrowser : Rhino.UI.Forms.CommandDialog
  {
    readonly Dictionary<Guid, CheckBox> m_boxes = new Dictionary<Guid, CheckBox>();

    TabPanelDockBarsBrowser(RhinoDoc doc)
    {
      Title = "Dock Bars";
      var layout = new StackLayout();
      TabPanelDockBars.Enumerate((id, bar) =>
      {
        var box = new CheckBox { Text = bar.IsCommandDockBar ? "Command" : Panels.GetCaption(id), Checked = bar.Visible(doc) };
        m_boxes[id] = box;
        layout.Items.Add(box);
      });
      Content = layout;
    }

    /// <summary>Shows the browser; with OK every dock bar whose box changed is shown or hidden.</summary>
    public static Rhino.Commands.Result Browse(RhinoDoc doc, Window parent)
    {
      var dialog = new TabPanelDockBarsBrowser(doc);
      var rc = dialog.ShowModal(parent ?? RhinoEtoApp.MainWindow);
      if (rc != Rhino.Commands.Result.Success)
        return rc;
      bool changed = false;
      foreach (var pair in dialog.m_boxes)
        if ((pair.Value.Checked == true) != TabPanelDockBars.IsDockBarVisible(pair.Key))
          changed |= TabPanelDockBars.Show(doc, pair.Key, pair.Value.Checked == true);
      if (changed)
        TabPanelDockBars.RecalculateRhinoLayout(doc);
      return rc;
    }
  }
}
