/*
 * Keeps a notifications panel in step with NotificationCenter.Notifications and gives the user a
 * command to hide, show or toggle it. The static constructor runs once for the type and subscribes
 * to CollectionChanged. Each change recomputes the highest severity and swaps the panel icon to
 * match. For anything above Info, it also opens the panel if it is not already visible. The
 * instance constructor registers the panel with the plug-in and stores itself for Instance, and
 * RunCommand only opens or closes that registered panel.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using Rhino.Commands;
using Rhino;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Runtime.Notifications;
using Rhino.UI;
using Commands.UI;
using Rhino.Resources.Assets.Rhino.SystemDrawing;
using static Rhino.UI.Localization;

namespace Commands.Commands
{
    public class NotificationsCommand : Command
    {
        private static NotificationsCommand _instance;

        private static ModalQueueWatcher _modalWatcher;

        /// <summary>
        /// Managed thread id of whichever thread first touched this type, captured in the static
        /// constructor; the collection handler compares every change against it.
        /// </summary>
        private static int _mainThreadId;

        public NotificationsCommand()
        {
            // Registered with the default icon; the collection handler later replaces the icon
            // through ChangePanelIcon, keyed by the panel type.
            Panels.RegisterPanel(PlugIn, typeof(NotificationsPanel), LocalizeString("Notifications", 1295), (System.Reflection.Assembly)null, ResourceIds.Tabs_NotificationsDefaultSvg, PanelType.System);

            _instance = this;
        }


        static NotificationsCommand()
        {
            _modalWatcher = new ModalQueueWatcher(NotificationCenter.Notifications);
            _mainThreadId = Thread.CurrentThread.ManagedThreadId;
            NotificationCenter.Notifications.CollectionChanged += (sender, e) =>
            {
                // The exception is thrown inside the event handler, so it propagates out of the
                // event invocation on the offending thread; nothing is marshalled to the main
                // thread.
                if (Thread.CurrentThread.ManagedThreadId != _mainThreadId)
                    throw new InvalidOperationException($"Notifications must be accessed from the main thread. It was accessed from thread id {Thread.CurrentThread.ManagedThreadId}");

                // Scanned from the whole collection on every change, so removing the worst
                // notification lowers the icon again; e.g. Info plus Warning gives Warning, and
                // once the Warning is removed, Info.
                var maxSeverity = _GetMaxSeverity();
                Panels.ChangePanelIcon(typeof(NotificationsPanel), IconResourceString(maxSeverity));

                // The panel opens automatically only for severities greater than Info, only once
                // tab panels are initialized, and only while it is not visible, so later changes
                // do not reopen an already shown panel.
                if (maxSeverity > Notification.Severity.Info && Rhino.UI.Internal.TabPanels.NamedCallbacks.TabPanelsInitialized && !Panels.IsPanelVisible(NotificationsPanel.PanelId, false))
                {
                    // Ids of three other panels, used only to find a dock bar that the
                    // notifications panel can join.
                    var prop_id = new Guid("{ 0xf8fb4f9,  0xc213, 0x4a6e, { 0x8e, 0x79, 0xb, 0xec, 0xe0, 0x2d, 0xf8, 0x2a  } }");
                    var layout_id = new Guid("{ 0x34ffb674, 0xc504, 0x49d9, { 0x9f, 0xcd, 0x99, 0xcc, 0x81, 0x1d, 0xcd, 0xa2 } }");
                    var render_id = new Guid("{ 0x3610bf83, 0x47d,  0x4f7f, { 0x93, 0xfd, 0x16, 0x3e, 0xa3, 0x5, 0xb4, 0x93  } }");

                    var initializedPanels = Panels.GetOpenPanelIds();

                    // Tries the dock bars of prop_id, layout_id and render_id in that order and
                    // opens the notifications panel in the first that is not Guid.Empty; with none
                    // found it falls back to the panel's default dock state.
                    if (Panels.PanelDockBar(prop_id) != Guid.Empty)
                        Panels.OpenPanel(Panels.PanelDockBar(prop_id), NotificationsPanel.PanelId, false);
                    else
                    if (Panels.PanelDockBar(layout_id) != Guid.Empty)
                        Panels.OpenPanel(Panels.PanelDockBar(layout_id), NotificationsPanel.PanelId, false);
                    else
                    if (Panels.PanelDockBar(render_id) != Guid.Empty)
                        Panels.OpenPanel(Panels.PanelDockBar(render_id), NotificationsPanel.PanelId, false);
                    else // default dock state
                        Panels.OpenPanel(NotificationsPanel.PanelId, false);
                }
            };
        }

        private static Notification.Severity _GetMaxSeverity()
        {
            // Starting from Default means an empty collection yields Default, which maps to the
            // default icon.
            var maxSeverity = Notification.Severity.Default;
            foreach (var notification in NotificationCenter.Notifications)
            {
                // Relies on the numeric order of the Severity values; a level replaces the running
                // maximum only if it is strictly greater.
                if (notification.SeverityLevel > maxSeverity)
                    maxSeverity = notification.SeverityLevel;
            }

            return maxSeverity;
        }

        private static string IconResourceString(Notification.Severity maxSeverity)
        {
            switch (maxSeverity)
            {
                case Notification.Severity.Default:
                    return ResourceIds.Tabs_NotificationsDefaultSvg;
                case Notification.Severity.Info:
                    return ResourceIds.Tabs_NotificationsInfoSvg;
                case Notification.Severity.Warning:
                    return ResourceIds.Tabs_NotificationsWarningSvg;
                // Error and Serious share one icon, so these five severities map to four icons.
                case Notification.Severity.Error:
                case Notification.Severity.Serious:
                    return ResourceIds.Tabs_NotificationsSeriousSvg;
            }
            // We shouldn't get here unless the SDK needs to be updated with a new Notification.Severity levels:
            return ResourceIds.Tabs_NotificationsDefaultSvg;
        }

        private static System.Drawing.Icon IconFromNotificationSeverity(Notification.Severity maxSeverity)
        {
            var iconResourceString = IconResourceString(maxSeverity);
            return Icons.TryGet(iconResourceString);
        }

        public static NotificationsCommand Instance => _instance;

        public override string EnglishName => LOC.COMMANDNAME("Notifications");

        /// <summary>
        /// Interactive runs ask for Hide, Show or Toggle; any other run mode simply opens the panel
        /// without prompting.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Guid panelId = NotificationsPanel.PanelId;
            if (RunMode.Interactive == mode)
            {
                // Visibility is read once before the prompt, and every option below acts on that
                // snapshot.
                bool visible = Panels.IsPanelVisible(panelId, true);
                var go = new GetOption();
                go.SetCommandPrompt(LocalizeString("Choose notifications visibility", 1377));
                var hide_index = go.AddOption(LocalizeCommandOptionName("Hide", 1948));
                var show_index = go.AddOption(LocalizeCommandOptionName("Show", 2174));
                var toggle_index = go.AddOption(LocalizeCommandOptionName("Toggle", 2175));
                go.Get();

                // A cancelled or otherwise unsuccessful prompt passes its own result back as the
                // command result.
                if (go.CommandResult() != Result.Success)
                    return go.CommandResult();

                var option = go.Option();
                if (null == option)
                    return Result.Failure;

                int i = option.Index;
                // Hide and Show act only when the state differs, so choosing the current state
                // changes nothing; Toggle always flips it.
                if (i == hide_index)
                {
                    if (visible)
                        Panels.ClosePanel(panelId);
                }
                else if (i == show_index)
                {
                    if (!visible)
                        Panels.OpenPanel(panelId);
                }
                else if (i == toggle_index)
                {
                    if (visible)
                        Panels.ClosePanel(panelId);
                    else
                        Panels.OpenPanel(panelId);
                }
            }
            else
            {
                Panels.OpenPanel(panelId);
            }

            return Result.Success;
        }
    }
}
