using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino.Runtime.Notifications;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI
{
  /// <summary>
  /// Support for RhinoCommon's PanelHost class. 
  /// </summary>
  [Guid("9A0FA999-295D-4D77-B160-074FA2CD8E6D")]
  public class NotificationsPanel : Panel, IHelp
  {
    /// <summary>
    /// Gets the Guid for this panel type. Required.
    /// </summary>
    public static System.Guid PanelId => typeof(NotificationsPanel).GUID;

    /// <summary>
    /// Gets the the title of this panel.
    /// </summary>
    public string Title => GetType().Name;

    /// <summary>
    /// Same help page that F1 opens inside the grid.
    /// </summary>
    public string HelpUrl => "commands/notifications.htm";

    /// <summary>
    /// The document serial number is not used; every panel shows the application-wide notification
    /// collection.
    /// </summary>
    public NotificationsPanel(uint documentSerialNumber)
    {
      var grid = new NotificationsGridView(NotificationCenter.Notifications);

        Content = new RhinoPanelTableLayout
        {
          Rows =
          {
            grid,
          }
        };
    }
  }
}
