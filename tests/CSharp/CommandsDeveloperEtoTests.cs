/*
 * These tests run the Eto developer commands in a session on the headless platform. `Showing`
 * sends each `Window` shown during an action to a handler. `ClickOk` presses the first "OK"
 * button, while a handler that clicks nothing lets the dialog return without OK. Global state the
 * commands change — `UseEtoCommandUI`, the platform's colour dialog handlers, and
 * `TestCheckSslVersion.CheckAddress` — is saved first and put back in finally blocks, so later
 * tests start from the same settings. The TLS test answers the check from a local `HttpListener`
 * on a free loopback port.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Eto.Forms;
using Eto.Headless;
using Rhino.UI;
using Rhino.UI.Forms;
using Xunit;

namespace Tests
{
  /// <summary>The Eto developer commands of part 003 (command UI, style features, colour dialog, number box, rich text areas, TLS check), run from
  /// the host's command registry on the headless platform.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperEtoTests
  {
    /// <summary>Runs the action; each window shown meanwhile goes to the handler.</summary>
    static void Showing(Action action, Action<Window> onShown)
    {
      // Only windows reach the handler; other widgets shown are passed by unanswered.
      EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is Window w) onShown(w); };
      HeadlessPlatform.Showing += answer;
      // The handler is removed even if the action throws, so it can't answer dialogs of later
      // tests.
      try { action(); }
      finally { HeadlessPlatform.Showing -= answer; }
    }

    /// <summary>
    /// `First` throws if the window has no "OK" button, failing the test at that point.
    /// </summary>
    static void ClickOk(Window w) => w.Children.OfType<Button>().First(b => b.Text == "OK").PerformClick();

    [Fact]
    public void EtoCommandUiSavesTheChosenCommandUiAndOffersItsFeaturesOnlyForEto()
    {
      using (var s = new CommandsTests.Session())
      {
        // The setting persists beyond the test, so it is restored in the finally block.
        var saved = CommandPanels.UseEtoCommandUI;
        try
        {
          string title = null;
          // Options are processed in order: Legacy and then Eto each print a restart notice,
          // Features opens the dialog, and "" ends the command with Eto chosen.
          Showing(() => s.Run("-TestEtoCommandUI UseEto=Legacy UseEto=Eto Features \"\""), w => { title = w.Title; ClickOk(w); });
          Assert.Contains("Now using Legacy command UI. Restart Rhino to take effect.", s.Text);
          Assert.Contains("Now using Eto command UI. Restart Rhino to take effect.", s.Text);
          Assert.Equal("Toggle Command UI Features", title);
          Assert.True(CommandPanels.UseEtoCommandUI);
          Assert.Contains("Command TestEtoCommandUI: Success", s.Text);

          // The next run starts from the saved choice: Enter keeps it.
          CommandPanels.UseEtoCommandUI = false;
          // Enter keeps the choice just set to false rather than falling back to Eto.
          s.Run("-TestEtoCommandUI \"\"");
          Assert.False(CommandPanels.UseEtoCommandUI);
        }
        finally { CommandPanels.UseEtoCommandUI = saved; }
      }
    }

    [Fact]
    public void EtoStyleFeaturesAnswersWithTheFlagsDialogsResult()
    {
      using (var s = new CommandsTests.Session())
      {
        string title = null;
        // Pressing OK in the flags dialog makes the command succeed.
        Showing(() => s.Run("TestEtoStyleFeatures"), w => { title = w.Title; ClickOk(w); });
        Assert.Equal("Toggle Eto Style Features", title);
        Assert.Contains("Command TestEtoStyleFeatures: Success", s.Text);

        // Closed without OK, the command is cancelled.
        Showing(() => s.Run("TestEtoStyleFeatures"), w => { });
        Assert.Contains("Command TestEtoStyleFeatures: Cancel", s.Text);
      }
    }

    [Fact]
    public void UseEtoColorDialogRoutesColourRequestsAndEtoColourDialogsToTheHostsDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        var platform = Eto.Platform.Instance;
        // The current colour dialog handler is kept so the platform can be put back after the
        // command replaces it.
        var savedHandler = platform.Find(typeof(ColorDialog.IHandler));
        try
        {
          // Running the command installs the routing that the two requests below go through.
          s.Run("TestUseEtoColorDialog");

          // A colour request opens the host's dialog with the request's title and colour; OK gives the colour picked.
          RhinoColorDialog shown = null;
          var color = System.Drawing.Color.FromArgb(255, 10, 20, 30);
          bool ok = false;
          Showing(() => ok = Dialogs.ShowColorDialog(ref color, false, "Pick a colour"), w =>
          {
            shown = Assert.IsType<RhinoColorDialog>(w);
            // The request's colour (10,20,30), with its alpha of 255, arrives as the dialog's
            // starting colour.
            Assert.Equal(Eto.Drawing.Color.FromArgb(10, 20, 30), shown.Color);
            shown.Color = Eto.Drawing.Colors.Red;
            ClickOk(w);
          });
          Assert.Equal("Pick a colour", shown.Title);
          Assert.True(ok);
          // Red comes back as ARGB 255,255,0,0 through the `ref` argument.
          Assert.Equal(System.Drawing.Color.FromArgb(255, 255, 0, 0).ToArgb(), color.ToArgb());

          // Cancel leaves the colour as it was.
          Showing(() => ok = Dialogs.ShowColorDialog(ref color, false, null), w => { });
          Assert.False(ok);
          Assert.Equal(System.Drawing.Color.FromArgb(255, 255, 0, 0).ToArgb(), color.ToArgb());

          // Eto's own colour dialog now opens the host's.
          var etoDialog = new ColorDialog { Color = Eto.Drawing.Colors.Blue };
          DialogResult result = DialogResult.None;
          // The cast to `Window` selects the `ShowDialog` overload that takes an owner window.
          Showing(() => result = etoDialog.ShowDialog((Window)null), w =>
          {
            var dialog = Assert.IsType<RhinoColorDialog>(w);
            Assert.Equal(Eto.Drawing.Colors.Blue, dialog.Color);
            dialog.Color = Eto.Drawing.Colors.Green;
            ClickOk(w);
          });
          Assert.Equal(DialogResult.Ok, result);
          // OK copies the host dialog's green back into Eto's dialog.
          Assert.Equal(Eto.Drawing.Colors.Green, etoDialog.Color);
        }
        finally
        {
          // Removing the custom dialog and restoring both handlers stops the routing from reaching
          // other tests.
          Dialogs.SetCustomColorDialog(null);
          platform.Add(typeof(ColorDialog.IHandler), savedHandler);
          platform.Add(typeof(ColorListDialog.IHandler), null);
        }
      }
    }

    [Fact]
    public void FontDialogReportsThePlatformsDefaultFontOrTheOneChosen()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestFontDialogAc");
        // With no handler attached, the dialog returns unanswered: ok is False and the font is the
        // platform's sans default. The size is left unchecked.
        Assert.Contains("ok:False, fam:" + Eto.Drawing.FontFamilies.SansFamilyName + ", fac:Regular, sz:", s.Text);
        Assert.Contains("Command TestFontDialogAc: Success", s.Text);

        EventHandler<ShowingEventArgs> choose = (sender, e) =>
        {
          ((FontDialog)e.Widget).Font = new Eto.Drawing.Font(Eto.Drawing.FontFamilies.SerifFamilyName, 14, Eto.Drawing.FontStyle.Bold);
          e.Result = DialogResult.Ok;
        };
        HeadlessPlatform.Showing += choose;
        try { s.Run("TestFontDialogAc"); }
        finally { HeadlessPlatform.Showing -= choose; }
        // After OK with a 14-point bold serif font, the command prints it twice: once as "face"
        // and once on the "ok:True" line as "fac".
        Assert.Contains("fam:" + Eto.Drawing.FontFamilies.SerifFamilyName + ", face:Bold, sz:14", s.Text);
        Assert.Contains("ok:True, fam:" + Eto.Drawing.FontFamilies.SerifFamilyName + ", fac:Bold, sz:14", s.Text);
      }
    }

    [Fact]
    public void NumericUpDownWithTextReportsAValueChangedInItsBox()
    {
      using (var s = new CommandsTests.Session())
      {
        string title = null;
        Showing(() => s.Run("TestNumericUpDownWithText"), w =>
        {
          title = w.Title;
          // The box under test is the one showing up to six decimals; it is bound to the view model's value.
          var box = w.Children.OfType<Rhino.UI.Controls.NumericUpDownWithUnitParsing>().Single(b => b.MaximumDecimalPlaces == 6);
          box.Value = 2.5;
          // A label bound to the same value shows 2.5 at once.
          Assert.Contains(w.Children.OfType<Label>(), l => l.Text == "2.5");
        });
        Assert.Equal("NumericUpDownWithLabel Test", title);
        // A changed value makes the command report True; the untouched run below reports False.
        Assert.Contains("Value changed(True)", s.Text);

        // Closed untouched, the value is the same.
        Showing(() => s.Run("TestNumericUpDownWithText"), w => { });
        Assert.Contains("Value changed(False)", s.Text);
      }
    }

    [Fact]
    public void TextAreaAndExtendedRichTextAreaShowTheirRichTextAreas()
    {
      using (var s = new CommandsTests.Session())
      {
        Dialog<Rhino.Commands.Result> dialog = null;
        Showing(() => s.Run("TextArea"), w =>
        {
          dialog = Assert.IsType<CommandDialog>(w);
          // The dialog's content is the rich text area section.
          Assert.IsType<Eto.Test.Sections.Controls.RichTextAreaSection>(dialog.Content);
          ((CommandDialog)w).OkButton.PerformClick();
        });
        Assert.Equal("TextArea Test", dialog.Title);
        Assert.Contains("Command TextArea: Success", s.Text);

        // The test application's window opens modeless, in the host's style.
        Eto.ExtendedRichTextArea.TestApp.MainForm form = null;
        // The window is modeless, so the command returns with it still open; the finally block
        // closes it.
        Showing(() => s.Run("TestEtoExtendedRichTextArea"), w => form = Assert.IsType<Eto.ExtendedRichTextArea.TestApp.MainForm>(w));
        try
        {
          Assert.Equal("RhinoStyle", form.Style);
          Assert.True(form.Visible);
          Assert.Contains("Command TestEtoExtendedRichTextArea: Success", s.Text);
        }
        finally { form?.Close(); }
      }
    }

    [Fact]
    public void CheckSslProtocolPrintsTheTlsVersionTheCheckAnswers()
    {
      using (var s = new CommandsTests.Session())
      {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        // Binding to port 0 lets the system choose a free port. The listener is then stopped so
        // `HttpListener` can take that port.
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var saved = global::Commands.Commands.Developer.TestCheckSslVersion.CheckAddress;
        using (var listener = new HttpListener())
        {
          listener.Prefixes.Add($"http://localhost:{port}/");
          listener.Start();
          // The listener serves one request, answers it with fixed JSON, and returns the path that
          // was asked for.
          var served = Task.Run(() =>
          {
            var context = listener.GetContext();
            var body = Encoding.UTF8.GetBytes("{\"tls_version\":\"TLS 1.2\",\"rating\":\"Probably Okay\"}");
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
            return context.Request.Url.AbsolutePath;
          });
          try
          {
            // The command reads this static address, so it is pointed at the local server and
            // restored afterwards.
            global::Commands.Commands.Developer.TestCheckSslVersion.CheckAddress = $"http://localhost:{port}/a/check";
            s.Run("TestCheckSslProtocol Default");
            // `Result` waits for the request and checks the command asked for the path given in
            // the address.
            Assert.Equal("/a/check", served.Result);
          }
          finally
          {
            global::Commands.Commands.Developer.TestCheckSslVersion.CheckAddress = saved;
            listener.Stop();
          }
        }
        // The server's TLS version in the output comes from the JSON served above.
        Assert.Contains("TLS Version (server):   TLS 1.2", s.Text);
        Assert.Contains("TLS Version (client):   ", s.Text);
        Assert.Contains("Command TestCheckSslProtocol: Success", s.Text);
      }
    }
  }
}
