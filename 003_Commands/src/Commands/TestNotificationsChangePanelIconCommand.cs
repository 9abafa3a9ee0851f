/*
 * Hidden command that switches the notifications panel icon between two icons on each run; the
 * per-instance flag starts false, so the first run shows the warning icon and the next the serious
 * one.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Resources;
using Rhino.UI;
using Commands.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.Hidden)]
    public class TestNotificationsChangePanelIconCommand : Command
    {
        public override string EnglishName => "TestNotificationsChangePanelIcon";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Panels.ChangePanelIcon(typeof(NotificationsPanel), IconPath(UseDefaultIcon));
            UseDefaultIcon = !UseDefaultIcon;
            return Result.Success;
        }

        private bool UseDefaultIcon { get; set; }

        private string IconPath(bool useDefault)
        {
            return useDefault ? ResourceIds.NotificationsSeriousPanelIco : ResourceIds.NotificationsWarningPanelIco;

        }
    }
}
