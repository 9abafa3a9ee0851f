// Stand-in for the host's command help dock panel: it names the help page of a topic.
using System;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("B6C1D2E3-4F5A-4B6C-9D7E-8F9A0B1C2D3E")]
  public class CommandHelpPanel : Panel
  {
    public CommandHelpPanel() { Instance = this; Content = new Label(); }
    /// <summary>The panel last created, or null before one is.</summary>
    public static CommandHelpPanel Instance { get; private set; }
    /// <summary>Sets the page address of a help topic (the topic's relative page); false when there is no topic.</summary>
    public bool CommandHelpUrl(string topic, ref string helpUrl, bool useDefault, out bool isLocal)
    {
      isLocal = false;
      if (string.IsNullOrEmpty(topic)) return false;
      helpUrl = topic;
      return true;
    }
  }
}
