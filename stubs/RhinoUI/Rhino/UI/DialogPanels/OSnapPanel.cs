// Stand-in for the host's object-snap dock panel: its buttons follow the OSnap button settings.
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  public class OSnapPanel : Panel
  {
    static readonly List<OSnapPanel> s_open = new List<OSnapPanel>();

    public OSnapPanel()
    {
      LoadSettings();
      s_open.Add(this);
    }

    /// <summary>How the buttons show, their icon size and whether they stretch, as last read from the settings.</summary>
    public string ButtonDisplay { get; private set; }
    public int IconSize { get; private set; }
    public bool StretchButtons { get; private set; }

    void LoadSettings()
    {
      var ps = PersistentSettings.RhinoAppSettings;
      ButtonDisplay = ps.GetString("OSnapButtonDisplay", "Dynamic");
      IconSize = ps.GetInteger("OSnapIconSize", 18);
      StretchButtons = ps.GetBool("OSnapStretchButtons", true);
    }

    /// <summary>Makes the open panels take up the current settings.</summary>
    public static void RefreshOpenPanels()
    {
      foreach (var panel in s_open)
        panel.LoadSettings();
    }
  }
}
