// Stand-in for the host's selection-filter dock panel: its buttons follow the SelectionFilter button settings.
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [System.Runtime.InteropServices.Guid("6b1b9c7e-3f0a-4d52-9a55-0c1f4e2d8a31")]
  public class SelectionFilterUi : Panel
  {
    static readonly List<SelectionFilterUi> s_open = new List<SelectionFilterUi>();

    /// <summary>The panel's id, as the panel registry keys it.</summary>
    public static System.Guid PanelId => new System.Guid("6b1b9c7e-3f0a-4d52-9a55-0c1f4e2d8a31");

    public SelectionFilterUi()
    {
      LoadSettings();
      s_open.Add(this);
    }

    /// <summary>How the buttons show, their icon size, whether they stretch and the colour of checked buttons, as last read from the settings.</summary>
    public string ButtonDisplay { get; private set; }
    public int IconSize { get; private set; }
    public bool StretchButtons { get; private set; }
    public Eto.Drawing.Color? CheckedColor { get; private set; }

    void LoadSettings()
    {
      var ps = PersistentSettings.RhinoAppSettings;
      ButtonDisplay = ps.GetString("SelectionFilterButtonDisplay", "Dynamic");
      IconSize = ps.GetInteger("SelectionFilterIconSize", 18);
      StretchButtons = ps.GetBool("SelectionFilterStretchButtons", true);
      CheckedColor = ps.GetBool("SelectionFilterUseCheckedColor", false) ? OSnapButtonToggle.GetSelectionFilterCheckedColor(false) : (Eto.Drawing.Color?)null;
    }

    /// <summary>Makes the open panels take up the current settings.</summary>
    public static void RefreshOpenPanels()
    {
      foreach (var panel in s_open)
        panel.LoadSettings();
    }
  }
}
