/*
 * A floating, non-resizable-state window hosting a web view. The view loads a chat page whose
 * query string carries the installation type and the days until expiration. After loading, the
 * form is placed near the main window's bottom-right corner and kept inside the screen's working
 * area. Its web view is disposed when the form closes.
 */
using System;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;

namespace Commands.Commands
{
  internal class ChatForm : Form
  {
    private const string DefaultUrl = "https://news.example/e-news/chat-test/";
    private const int Offset = 20;

    public ChatForm()
    {
      Maximizable = false;
      Minimizable = false;
      ShowInTaskbar = false;
      MinimumSize = new Size(400, 550);
      WebView = new WebView { Url = ChatUri() };
      this.UseRhinoStyle();
      Content = new TableLayout(new TableRow[] { WebView });
    }

    public WebView WebView { get; private set; }

    protected override void OnLoadComplete(EventArgs args)
    {
      base.OnLoadComplete(args);
      SetFloatingLocationAndSize();
    }

    protected override void OnClosing(CancelEventArgs args)
    {
      base.OnClosing(args);
      // Disposing here and setting the property to null makes later null-conditional uses skip the
      // view.
      WebView?.Dispose();
      WebView = null;
    }

    private Uri ChatUri()
    {
      // Worked example: an installation type value of 2 and 30 days append "?type=2&days=30" to
      // the base address.
      return new Uri(string.Format("{0}?type={1}&days={2}", DefaultUrl, (int)RhinoApp.InstallationType, RhinoApp.DaysUntilExpiration));
    }

    private void SetFloatingLocationAndSize()
    {
      var main_window = RhinoEtoApp.MainWindow;
      if (main_window == null)
        return;

      // Uses MinimumSize (400 by 550), so the form always opens at its minimum size.
      var size = MinimumSize;
      var bottom_right = main_window.Bounds.BottomRight;
      // Worked example: a main-window bottom-right of (1920, 1080) gives a top-left of (1920-420,
      // 1080-570) = (1500, 510).
      var location = new Point(bottom_right.X - (size.Width + Offset), bottom_right.Y - (size.Height + Offset));
      // Falls back to the main window's screen, then to the primary screen, when no screen
      // contains the computed point.
      var working_area = (Screen.FromPoint(location) ?? main_window.Screen ?? Screen.PrimaryScreen).WorkingArea;
      var bounds = new RectangleF(location, size);

      // Each check shifts the bounds to keep an Offset margin inside the working area. Example: a
      // Right of 1900 against a working-area Right of 1900 gives 1920 > 1900, so it shifts by -20.
      // Left and top are checked last, so they win if the form cannot fit.
      if (bounds.Right + Offset > working_area.Right)
        bounds.Offset(working_area.Right - (bounds.Right + Offset), 0f);

      if (bounds.Bottom + Offset > working_area.Bottom)
        bounds.Offset(0f, working_area.Bottom - (bounds.Bottom + Offset));

      if (bounds.Left + Offset < working_area.Left)
        bounds.Offset(working_area.Left - (bounds.Left + Offset), 0f);

      if (bounds.Top + Offset < working_area.Top)
        bounds.Offset(0f, working_area.Top - (bounds.Top + Offset));

      Location = Rhino.UI.Internal.TabPanels.ExtensionMethods.ToEtoPoint(bounds.TopLeft);
      Width = (int)bounds.Width;
      Height = (int)bounds.Height;
    }
  }
}
