/*
 * Shows a web page in a borderless Rhino-styled window whose caption bar is built here and can
 * collapse, minimize, maximize, restore, close and drag the form. All size changes go through
 * SetState, which tracks the current FormState, the expanded state that a rolled-up form returns
 * to, and the bounds last seen in Normal state. The web view's load events keep the back/forward
 * buttons in step and store the last http(s) page in the supplied settings, so the next form opens
 * there. On closing, the form returns to Normal before saving its position, then unhooks and
 * disposes the web view.
 */
using System;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;


using Command = Rhino.Commands.Command;
using DialogResult = Eto.Forms.DialogResult;
namespace Commands.TestCommands
{
// Custom-chrome dialog: Rhino's caption bar with collapse/minimize/maximize/close caption
// buttons. Double-clicking the caption collapses/expands; the minimize button also
// collapses/expands but parks the collapsed form near the bottom-left corner of Rhino's
// main window (like a minimized window). Dragging a maximized form restores it and drags.
class GettingStartedForm : Form
{
    const string ExpandedGlyph = "▾", CollapsedGlyph = "▸";
    const string MinimizeGlyph = "─", MaximizeGlyph = "□", RestoreGlyph = "❐", CloseGlyph = "✕";
    const string CollapseHint = "Double-click the title bar to collapse";
    const string ExpandHint = "Double-click the title bar to expand";
    const int HeaderHeight = 30;
    const int MinExpandedHeight = 420;
    const int MinWidth = 720;
    const int MinimizedWidth = 360;
    const int DefaultWidth = 900;
    const int DefaultHeight = 620;
    const int Offset = 24;
    const int CaptionButtonWidth = 32;
    const int ChevronWidth = 24;
    const int ResizeBorder = 6;

    /// <summary>
    /// Collapsed and Minimized are the two "rolled up" states (see IsRolledUp), in which only the
    /// caption is shown; Normal and Maximized are expanded.
    /// </summary>
    enum FormState { Normal, Collapsed, Minimized, Maximized }

    readonly PersistentSettings settings;
    readonly string lastUrlKey;
    readonly string doNotShowKey;
    readonly string startUrl;
    string homeUrl;
    Panel body;
    CaptionButton collapseButton;
    CaptionButton minimizeButton, maximizeButton;
    Label hintLabel;
    Button backButton, forwardButton;
    FormState state = FormState.Normal;
    /// <summary>
    /// SetState only ever assigns Normal or Maximized here, because it records the state being left
    /// only when that state was expanded.
    /// </summary>
    FormState restoreState = FormState.Normal;   // what an expand returns to
    /// <summary>
    /// Bounds the form had in Normal state; seeded after load and refreshed each time the form
    /// leaves Normal, then reused when it returns.
    /// </summary>
    Rectangle normalBounds;
    bool dragging;
    /// <summary>
    /// Cursor position minus form location at mouse-down, in screen coordinates, so the form moves
    /// with the cursor without jumping.
    /// </summary>
    PointF dragOffset;

    public GettingStartedForm(PersistentSettings settings, string lastUrlKey, string doNotShowKey, string url)
    {
        this.settings = settings;
        this.lastUrlKey = lastUrlKey;
        this.doNotShowKey = doNotShowKey;
        homeUrl = url;

        // Start where last time ended up; first run starts at the given url.
        var lastUrl = settings.GetString(lastUrlKey, string.Empty);
        // A blank or whitespace stored URL (including the first run, where the empty default is
        // returned) falls back to the given url.
        startUrl = string.IsNullOrWhiteSpace(lastUrl) ? url : lastUrl;

        Title = "Getting Started with Rhino";
        Maximizable = false;
        Minimizable = false;
        ShowInTaskbar = false;
        Resizable = true;
        // Native chrome is removed; the caption bar built by CreateHeader supplies the title and
        // the window buttons.
        WindowStyle = WindowStyle.None;
        Padding = 0;
        MinimumSize = new Size(MinWidth, MinExpandedHeight);
        Size = new Size(DefaultWidth, DefaultHeight);
        Topmost = false;
        Owner = RhinoEtoApp.MainWindowForOwner;
        Style = "borderless-drop-shadow";

        // The web view is created before the layout because CreateBody puts it in a row.
        WebView = new WebView();
        WebView.DocumentLoaded += OnDocumentLoaded;
        WebView.Navigated += OnNavigated;

        var layout = new TableLayout();
        layout.Rows.Add(new TableRow(CreateHeader()));
        layout.Rows.Add(new TableRow(CreateBody()) { ScaleHeight = true });
        Content = layout;

        this.UseRhinoStyle();
        // Must run after CreateHeader (called when building the layout), since it writes to the
        // caption buttons and hint label created there.
        UpdateCaption();
        Navigate(startUrl);
    }

    public WebView WebView { get; private set; }

    // Raise an already-open form: bring an expanded form forward; open a rolled-up
    // form (collapsed or minimized) back up to its last expanded size.
    public void Present()
    {
        // Rolled-up forms return to restoreState, so a form collapsed from Maximized comes back
        // maximized.
        if (IsRolledUp(state))
            SetState(restoreState);
        BringToFront();
    }

    public void ChangeHome(string url)
    {
        // Home now points here too; the stored last URL changes only once the page has loaded,
        // through OnDocumentLoaded.
        homeUrl = url;
        Navigate(url);
    }

    /// <summary>The caption bar — Rhino standard chrome with caption buttons.</summary>
    Control CreateHeader()
    {
        // Strip order (left to right): collapse chevron nearest the title -> minimize -> maximize -> close.
        collapseButton = new CaptionButton(ExpandedGlyph, "Collapse", new Size(ChevronWidth, HeaderHeight));
        collapseButton.Click += (_, __) => ToggleCollapsed();

        minimizeButton = new CaptionButton(MinimizeGlyph, "Minimize", new Size(CaptionButtonWidth, HeaderHeight));
        minimizeButton.Click += (_, __) => ToggleMinimized();

        maximizeButton = new CaptionButton(MaximizeGlyph, "Maximize", new Size(CaptionButtonWidth, HeaderHeight));
        maximizeButton.Click += (_, __) => ToggleMaximized();

        var closeButton = new CaptionButton(CloseGlyph, "Close", new Size(CaptionButtonWidth, HeaderHeight))
        {
            HoverColor = Color.FromArgb(232, 17, 35),          // Windows close-button red
            HoverTextColor = Colors.White,
        };
        closeButton.Click += (_, __) => Close();

        var titleLabel = new Label
        {
            Text = Title,
            Font = SystemFonts.Bold(),
            TextColor = ThemeSettings.Content.Text.Enabled,
            VerticalAlignment = VerticalAlignment.Center
        };

        hintLabel = new Label
        {
            Text = CollapseHint,
            TextColor = ThemeSettings.Content.Text.Disabled,
            VerticalAlignment = VerticalAlignment.Center
        };

        var buttons = new StackLayout
        {
            Orientation = Orientation.Horizontal,
            VerticalContentAlignment = VerticalAlignment.Center,
            Spacing = 0,
            Items =
            {
                minimizeButton,
                maximizeButton,
                closeButton,
            },
        };

        var caption = new Panel
        {
            Height = HeaderHeight,
            BackgroundColor = ThemeSettings.Content.Background,
            Padding = new Padding(4, 0, 0, 0),
            Content = new StackLayout
            {
                Orientation = Orientation.Horizontal,
                VerticalContentAlignment = VerticalAlignment.Center,
                Spacing = 6,
                Items =
                {
                    collapseButton,
                    titleLabel,
                    new StackLayoutItem(null, true),   // Empty space between the label and hint label
                    hintLabel,
                    buttons,
                },
            },
        };

        // The labels get the same handlers as the panel so a drag or double-click on the title
        // text also works; the caption buttons are not hooked and keep their own clicks.
        HookCaptionGestures(caption);
        HookCaptionGestures(titleLabel);
        HookCaptionGestures(hintLabel);

        return caption;
    }

    /// <summary>Back/forward/refresh/home buttons above the web view.</summary>
    Control CreateNavigation()
    {
        backButton = new Button
        {
            Text = "←",
            ToolTip = "Back",
            Width = CaptionButtonWidth,
            Enabled = false
        };
        // Null-conditional because OnClosing disposes the web view and sets it to null.
        backButton.Click += (_, __) => WebView?.GoBack();

        forwardButton = new Button
        {
            Text = "→",
            ToolTip = "Forward",
            Width = CaptionButtonWidth,
            Enabled = false
        };
        forwardButton.Click += (_, __) => WebView?.GoForward();

        var refreshButton = new Button { Text = "↻", ToolTip = "Reload", Width = CaptionButtonWidth };
        refreshButton.Click += (_, __) => WebView?.Reload();

        var homeButton = new Button { Text = "⌂", ToolTip = "Home", Width = CaptionButtonWidth };
        homeButton.Click += (_, __) => Navigate(homeUrl);

        return new StackLayout
        {
            Orientation = Orientation.Horizontal,
            VerticalContentAlignment = VerticalAlignment.Center,
            Spacing = 4,
            Items =
            {
                backButton,
                forwardButton,
                refreshButton,
                homeButton,
            },
        };
    }

    Control CreateBody()
    {
        var doNotShow = new CheckBox
        {
            Text = "Do not show this panel again",
            Checked = settings.GetBool(doNotShowKey, false),
        };
        // Checked is nullable; an indeterminate value is saved as false. The setting is written on
        // every change, not on close.
        doNotShow.CheckedChanged += (_, __) =>
            settings.SetBool(doNotShowKey, doNotShow.Checked ?? false);

        body = new Panel
        {
            Padding = new Padding(6, 0, 6, 6),
            Content = new TableLayout
            {
                Spacing = new Size(0, 6),
                Rows =
                {
                    new TableRow(CreateNavigation()),
                    new TableRow((Control)WebView) { ScaleHeight = true },
                    new TableRow(doNotShow),
                },
            },
        };

        return body;
    }

    void HookCaptionGestures(Control control)
    {
        // Clearing dragging stops the second press of the double-click from carrying on a drag
        // after the size change; Handled keeps the event from going further.
        control.MouseDoubleClick += (_, e) => { dragging = false; ToggleCollapsed(); e.Handled = true; };
        control.MouseDown += (_, e) =>
        {
            if (e.Buttons != MouseButtons.Primary) return;
            dragging = true;
            dragOffset = Mouse.Position - Location;
        };
        control.MouseUp += (_, __) => dragging = false;
        control.MouseMove += (_, e) =>
        {
            if (!dragging) return;
            // If the primary button was released without a MouseUp reaching these controls, the
            // drag ends here instead of following the cursor.
            if (!Mouse.Buttons.HasFlag(MouseButtons.Primary))
            {
                dragging = false;
                return;
            }
            if (state == FormState.Maximized)                  // "restore down" while dragging
            {
                // Where the cursor sits across the maximized width, as a fraction. Example: cursor
                // at 960 on a 1920-wide form gives 0.5; once restored to 900 wide, dragOffset.X
                // becomes 450, so the cursor keeps the same relative spot.
                var fraction = (Mouse.Position.X - Location.X) / Math.Max(Width, 1);
                SetState(FormState.Normal);
                dragOffset = new PointF(fraction * Width, dragOffset.Y);
            }
            // Moves the form so the grab point stays under the cursor.
            Location = Point.Round(Mouse.Position - dragOffset);
        };
    }

    /// <summary>Double-clicking the title bar: collapse the form, or expand it again.</summary>
    void ToggleCollapsed() => SetState(IsRolledUp(state) ? restoreState : FormState.Collapsed);

    /// <summary>
    /// A second click on minimize returns to the expanded state saved in restoreState.
    /// </summary>
    void ToggleMinimized() => SetState(state == FormState.Minimized ? restoreState : FormState.Minimized);

    /// <summary>
    /// Restoring from Maximized always goes to Normal, which uses normalBounds.
    /// </summary>
    void ToggleMaximized() => SetState(state == FormState.Maximized ? FormState.Normal : FormState.Maximized);

    static bool IsRolledUp(FormState value) => value is FormState.Collapsed or FormState.Minimized;

    void SetState(FormState next)
    {
        // Setting the same state does nothing, so normalBounds and restoreState are left as they
        // are.
        if (next == state) return;

        // Leaving a collapsed form that will return to Normal keeps the saved height but takes its
        // current location and width, because a collapsed form can be moved and resized in width.
        if (state == FormState.Normal)
            normalBounds = Bounds;
        else if (state == FormState.Collapsed && restoreState == FormState.Normal)
            normalBounds = new(Location, new Size(Width, normalBounds.Height));  // Widen while collapsed

        // Going from Collapsed to Minimized or back keeps restoreState; only leaving an expanded
        // state records it.
        if (IsRolledUp(next))
        {
            if (!IsRolledUp(state)) restoreState = state;
        }
        else restoreState = next;

        state = next;

        Rectangle target;
        switch (next)
        {
            case FormState.Collapsed:
                // Collapsing keeps the top-left corner and width and shrinks the height to the
                // caption.
                target = new(Location, new Size(Width, HeaderHeight));
                break;

            case FormState.Minimized:
                // Minimizing uses a fixed 360 x 30 strip at the parked spot, clamped so it stays
                // on screen.
                target = ClampToScreen(new Rectangle(ParkedLocation(), new Size(MinimizedWidth, HeaderHeight)));
                break;

            case FormState.Maximized:
                // Maximized fills the working area of the screen the form is on.
                target = Rectangle.Round(Screen.WorkingArea);
                break;

            default:
                // Normal restores the saved bounds, clamped in case the screens changed or the
                // form was moved off them.
                target = ClampToScreen(normalBounds);
                break;
        }

        // Collapsed form can shrink to the bare caption; expanded forms stay WebView-usable.
        var rolledUp = IsRolledUp(next);
        var minimum = rolledUp
            ? new Size(MinimizedWidth, HeaderHeight)
            : new Size(MinWidth, MinExpandedHeight);

        Size = Bounds.Size;  // Fix the bounds first.

        // Rolling up lowers MinimumSize before shrinking the bounds so the larger minimum cannot
        // hold the form above caption height; expanding shows the body and grows the bounds before
        // the larger minimum is applied.
        if (rolledUp)
        {
            MinimumSize = minimum;
            Bounds = target;
            body!.Visible = false;
        }
        else
        {
            body!.Visible = true;
            Bounds = target;
            MinimumSize = minimum;
        }

        UpdateCaption();
    }

    void UpdateCaption()
    {
        var rolledUp = IsRolledUp(state);
        collapseButton.Glyph = rolledUp ? CollapsedGlyph : ExpandedGlyph;
        collapseButton.ToolTip = rolledUp ? "Expand" : "Collapse";
        collapseButton.Invalidate();

        hintLabel.Text = rolledUp ? ExpandHint : CollapseHint;

        // The hint is shown in every state except Minimized.
        hintLabel.Visible = state != FormState.Minimized;

        var minimized = state == FormState.Minimized;
        // The minimize and maximize buttons both switch to the restore glyph while their own state
        // is active.
        minimizeButton.Glyph = minimized ? RestoreGlyph : MinimizeGlyph;
        minimizeButton.ToolTip = minimized ? "Restore" : "Minimize";
        minimizeButton.Invalidate();

        var maximized = state == FormState.Maximized;
        maximizeButton.Glyph = maximized ? RestoreGlyph : MaximizeGlyph;
        maximizeButton.ToolTip = maximized ? "Restore Down" : "Maximize";
        maximizeButton.Invalidate();
    }

    void UpdateNavigation()
    {
        // After the web view is disposed both buttons are disabled.
        backButton.Enabled = WebView?.CanGoBack ?? false;
        forwardButton.Enabled = WebView?.CanGoForward ?? false;
    }

    /// <summary>Parking spot for the minimized form: bottom-left corner of the main window (or the screen).</summary>
    Point ParkedLocation()
    {
        var main = RhinoEtoApp.MainWindow;
        // Without a main window the screen's working area is used.
        var area = main is not null ? main.Bounds : Rectangle.Round(Screen.WorkingArea);

        // Example: main bounds with Left 0 and Bottom 1000 give (24, 946), an inset of 24 from the
        // left and bottom edges.
        return new Point(area.Left + Offset, area.Bottom - HeaderHeight - Offset);
    }

    // Keep a rectangle inside its screen's working area (the screen it mostly occupies).
    static Rectangle ClampToScreen(Rectangle bounds)
    {
        // Width and height are cut to the area first so that the shifts below can fit it; left and
        // top are checked last, so they win when a side still sticks out. Example: area 1920 x
        // 1040 at the origin and bounds (1800, 900, 900, 620) give (1020, 420, 900, 620).
        var area = Screen.FromRectangle(bounds).WorkingArea;
        var r = new RectangleF(bounds.X, bounds.Y, bounds.Width, bounds.Height);

        if (r.Width > area.Width) r.Width = area.Width;
        if (r.Height > area.Height) r.Height = area.Height;
        if (r.Right > area.Right) r.X = area.Right - r.Width;
        if (r.Bottom > area.Bottom) r.Y = area.Bottom - r.Height;
        if (r.Left < area.Left) r.X = area.Left;
        if (r.Top < area.Top) r.Y = area.Top;

        return Rectangle.Round(r);
    }

    void Navigate(string url)
    {
        // Relative or malformed URLs are ignored, as are calls after the web view is disposed.
        if (WebView is not null && Uri.TryCreate(url, UriKind.Absolute, out var uri))
            WebView.Url = uri;
    }

    void OnNavigated(object sender, WebViewLoadedEventArgs args) => UpdateNavigation();

    void OnDocumentLoaded(object sender, WebViewLoadedEventArgs args)
    {
        // Only a finished page load updates the stored URL; a Navigated event only refreshes the
        // buttons.
        RememberUrl(args?.Uri);
        UpdateNavigation();
    }

    void RememberUrl(Uri uri)
    {
        // Only absolute http or https addresses are stored; other schemes, such as local files,
        // leave the stored URL as it was.
        if (null == uri || !uri.IsAbsoluteUri) return;
        if (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps) return;

        settings.SetString(lastUrlKey, uri.AbsoluteUri);
    }

    protected override void OnLoadComplete(EventArgs args)
    {
        base.OnLoadComplete(args);
        // The default corner placement goes first, so a position applied by RestorePosition takes
        // precedence over it; normalBounds then starts from the final bounds.
        SetDefaultLocationAndSize();
        this.RestorePosition();
        normalBounds = Bounds;
    }

    protected override void OnClosing(CancelEventArgs args)
    {
        base.OnClosing(args);
        // Stores the page being shown on close, in case its load event never fired.
        RememberUrl(WebView?.Url);
        SetState(FormState.Normal);       // A parked form must not record the chip placement.
        this.SavePosition();

        // Unhooking and setting WebView to null makes the null-conditional button handlers and
        // UpdateNavigation do nothing afterwards.
        if (WebView is not null)
        {
            WebView.DocumentLoaded -= OnDocumentLoaded;
            WebView.Navigated -= OnNavigated;
            WebView.Dispose();
            WebView = null;
        }
    }

    // Default placement: the bottom-right corner of the main window, inset by Offset.
    void SetDefaultLocationAndSize()
    {
        var main = RhinoEtoApp.MainWindow;
        if (main is null) return;

        var size = new Size(DefaultWidth, DefaultHeight);
        var br = main.Bounds.BottomRight;
        // Example: main window bottom-right at (1920, 1040) gives (996, 396) for a 900 x 620 form
        // inset by 24.
        var location = new Point { X = br.X - (size.Width + Offset), Y = br.Y - (size.Height + Offset) };

        Bounds = ClampToScreen(new Rectangle(location, size));
    }
    }
}
