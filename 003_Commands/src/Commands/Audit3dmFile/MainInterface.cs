/*
 * Hosts the audit window: a treemap and a file navigator side by side in a horizontal splitter,
 * nested above a fixed-height overview panel in a vertical splitter. Assigning ViewModel hands the
 * same model to all three views and subscribes to its threshold and layer-organization events,
 * whose handlers run on the UI thread through Application.Invoke. Resizes of the treemap panel are
 * debounced by a 200 ms one-shot timer before the new padded size reaches the treemap. OnClosed
 * stops the timer, cancels the token, releases view resources and the audited file, then detaches
 * the model.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using System;
using System.Threading;
using System.Timers;

namespace Commands.Commands.Audit3dmFile
{
    public class MainInterface : Form
    {
        /// <summary>
        /// Once OnClosed has disposed and nulled the source, this returns CancellationToken.None
        /// instead of touching a disposed source.
        /// </summary>
        public CancellationToken LegacyLogCancellationToken => m_legacyLogCts?.Token ?? CancellationToken.None;

        public AuditViewModel ViewModel
        {
            get { return m_viewModel; }
            // The old model is unsubscribed before it is replaced, so a detached model no longer
            // calls into this form. Assigning null also clears the model on all three views.
            set
            {
                if (m_viewModel != null)
                {
                    m_viewModel.RuntimeThresholdChanged -= OnRuntimeThresholdChanged;
                    m_viewModel.LayerOrganizationChanged -= OnLayerOrganizationChanged;
                }
                m_viewModel = value;
                TreeMapView.ViewModel = value;
                FileNavigatorView.ViewModel = value;
                FileOverviewPanel.ViewModel = value;
                if (m_viewModel != null)
                {
                    m_viewModel.RuntimeThresholdChanged += OnRuntimeThresholdChanged;
                    m_viewModel.LayerOrganizationChanged += OnLayerOrganizationChanged;
                }
            }
        }

        void OnRuntimeThresholdChanged(long threshold)
        {
            // The refresh is marshalled onto the UI thread, so it runs there whichever thread
            // raises the event.
            Eto.Forms.Application.Instance.Invoke(() =>
            {
                FileNavigatorView?.RefreshForThreshold(threshold);
            });
        }

        void OnLayerOrganizationChanged()
        {
            Eto.Forms.Application.Instance.Invoke(() =>
            {
                FileNavigatorView?.RebuildPreservingState();

                // The treemap partition changes without a panel resize, so
                // recompute it and redraw at the panel's current size.
                if (TreeMapView != null && TreeMapPanel != null)
                {
                    TreeMapView.UpdateTreemap();
                    var size = TreeMapPanel.Size;
                    // Uses the same padding math as the resize timer. For example, an 800×600
                    // panel gives the treemap 780×580.
                    int width = size.Width - MapPadding * 2;
                    int height = size.Height - MapPadding * 2;
                    TreeMapView.UpdateSize(new Size(width, height));
                }
            });
        }

        public FileOverviewPanel FileOverviewPanel { get; private set; }
        /// <summary>
        /// Created lazily on first access as a read-only, non-wrapping text area.
        /// </summary>
        public TextArea EventLog => m_eventLog ?? (m_eventLog = new TextArea { Size = new Size(100, 100), ReadOnly = true, Wrap = false });
        public FileNavigatorView FileNavigatorView { get; set; }
        Panel TreeMapPanel { get; set; }
        public int MapPadding => 10;
        public TreeMapView TreeMapView { get; private set; }

        TextArea m_eventLog;
        System.Timers.Timer m_resizeTimer;
        private CancellationTokenSource m_legacyLogCts = new CancellationTokenSource();
        /// <summary>
        /// Set while the timer callback pushes a size to the treemap, so size changes raised by
        /// that update do not restart the timer.
        /// </summary>
        bool m_isUpdating;
        AuditViewModel m_viewModel;
        const int OverviewPanelHeight = 175;
        const int AuditPanelMinimumHeight = 350;
        const int NavigatorWidth = 400;
        const int TreeMapMinimumWidth = 450;

        public MainInterface()
        {
            this.UseRhinoStyle();


            Title = Localization.LocalizeString("Audit 3dm File", 2271);
            Icon = Audit3dmFileIcons.Audit3dmFileIcon;
            ShowInTaskbar = true;

            // Falls back to the primary screen when there is no Rhino main window. On a 1920×1080
            // working area the target is 1632×918, which the preferred size below clips to
            // 1260×900.
            var workingArea = (RhinoEtoApp.MainWindow?.Screen ?? Screen.PrimaryScreen).WorkingArea;
            double ratio = 0.85;

            int targetWidth = (int)(workingArea.Width * ratio);
            int targetHeight = (int)(workingArea.Height * ratio);

            // Preferred maximum client size
            var preferredSize = new Size(1260, 900);

            // Max width is min of our preferred size and 85% of the usable screen area
            var clientSize = new Size(Math.Min(preferredSize.Width, targetWidth), Math.Min(preferredSize.Height, targetHeight));
            ClientSize = clientSize;

            // Set minimum client size
            MinimumSize = new Size(900, 600);

            // Allow resizing by the user
            Resizable = true;

            // The views must exist before MainContent runs, because it places the treemap and
            // reads the navigator and overview content.
            TreeMapView = new TreeMapView();
            FileNavigatorView = new FileNavigatorView();
            FileOverviewPanel = new FileOverviewPanel();
            Content = MainContent();

            // Add deferred resize handler
            this.m_resizeTimer = new System.Timers.Timer(200.0); // 200ms delay
            // A one-shot timer, combined with the Stop/Start in the panel's SizeChanged handler,
            // fires only once, 200 ms after the last resize in a burst.
            this.m_resizeTimer.AutoReset = false;
            this.m_resizeTimer.Elapsed += (sender, e) =>
            {
                // System.Timers.Timer raises Elapsed on a thread-pool thread, so the size update
                // is marshalled to the UI thread.
                Eto.Forms.Application.Instance.Invoke(() =>
                {
                    if (this.m_isUpdating) return;
                    this.m_isUpdating = true;
                    try
                    {
                        if (TreeMapView != null)
                        {
                            var size = TreeMapPanel.Size;
                            int width = size.Width - MapPadding * 2;
                            int height = size.Height - MapPadding * 2;
                            var newSize = new Size(width, height);
                            TreeMapView.UpdateSize(newSize);
                        }
                    }
                    finally
                    {
                        this.m_isUpdating = false;
                    }
                });
            };
        }

        Control MainContent()
        {
            var treeMapPanel = new Panel
            {
                Content = TreeMapView
            };

            TreeMapPanel = treeMapPanel;

            var overviewPanelHeight = OverviewPanelHeight;
            var auditPanelHeight = AuditPanelMinimumHeight;
            // With Panel2 fixed, the overview keeps its height when the window resizes, and
            // RelativePosition gives its starting height.
            var splitter = new Splitter
            {
                Panel1MinimumSize = auditPanelHeight,
                Panel2MinimumSize = overviewPanelHeight,
                Orientation = Orientation.Vertical,
                FixedPanel = SplitterFixedPanel.Panel2,
                RelativePosition = OverviewPanelHeight,
                Panel1 = AuditPanel(),
                Panel2 = FileOverviewPanel.Content
            };

            // Add handler for map panel resize
            treeMapPanel.SizeChanged += (sender, e) =>
            {
                // Ignores size changes caused by the timer callback's own update.
                if (m_isUpdating) return;

                // Use deferred update
                if (m_resizeTimer != null)
                {
                    // Stop followed by Start restarts the countdown, so a continuous drag yields a
                    // single treemap update.
                    m_resizeTimer.Stop();
                    m_resizeTimer.Start();
                }
            };

            return splitter;
        }

        Control AuditPanel()
        {
            var mainContent = new Splitter
            {
                Panel1MinimumSize = TreeMapMinimumWidth,
                Panel2MinimumSize = NavigatorWidth,
                FixedPanel = SplitterFixedPanel.Panel1,
                Panel1 = TreeMapPanel,
                Panel2 = FileNavigatorView.FileNavigatorTreeGridView.Content
            };

            // ClientSize was set in the constructor before Content, so this leaves NavigatorWidth
            // for the navigator, but never gives the treemap less than its minimum. At 1260 wide
            // that is 860 minus the splitter width.
            mainContent.Position = Math.Max(TreeMapMinimumWidth, ClientSize.Width - NavigatorWidth - mainContent.SplitterWidth);

            return mainContent;
        }

        protected override void OnLoadComplete(EventArgs e)
        {
            base.OnLoadComplete(e);
            if (Rhino.Runtime.HostUtils.RunningOnWindows)
            {
                FileNavigatorView?.FileNavigatorTreeGridView?.FileNavTree?.Focus();
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            // Raises the window whenever it receives focus.
            BringToFront();
        }

        protected override void OnWindowStateChanged(EventArgs e)
        {
            base.OnWindowStateChanged(e);
            Log.Write(this, "StateChanged: {0}", WindowState);
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
            Log.Write(this, "Closing");
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            // Stop the resize timer and cancel the legacy log token.
            m_resizeTimer?.Stop();
            // The timer is stopped and disposed first, so it cannot schedule another resize after
            // the views release their resources.
            m_resizeTimer?.Dispose();
            m_resizeTimer = null;
            m_legacyLogCts?.Cancel();
            m_legacyLogCts?.Dispose();
            m_legacyLogCts = null;

            // Release the pattern-brush, gradient, and texture-brush handles.
            TreeMapView?.DisposeResources();
            FileOverviewPanel?.DisposeResources();

            // Release the file, then detach the view model; the setter
            // unsubscribes from its events.
            ViewModel?.ReleaseFileAndReset();
            // The file is released before the reference is dropped, because after this assignment
            // the setter has already unsubscribed and cleared the model from all three views.
            ViewModel = null;

            Log.Write(this, "Closed");
        }
    }
}
