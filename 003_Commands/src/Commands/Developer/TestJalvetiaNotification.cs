/*
 * Hidden command that adds a critical-severity test notification, with a fixed title and message,
 * to Rhino's notification center, then reports success.
 */
using Eto.Drawing;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestJalvetiaNotification  : Command
  {
    public override string EnglishName => "TestJalvetiaNotification";


    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Notification notification = new Notification();
      notification.SeverityLevel = Notification.Severity.Critical;
      notification.Title = "Critical!";
      notification.Message = "Whoops, just a test..";

      // The title, message and severity are all set before the notification is added.
      NotificationCenter.Notifications.Add(notification);

      return Result.Success;
    }
  }
}
