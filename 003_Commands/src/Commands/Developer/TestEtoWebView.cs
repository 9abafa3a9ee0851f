/*
 * Hidden command that opens a resizable modal dialog with an address box above a web view.
 * Pressing Enter in the box navigates to its text, and each page load writes the loading address
 * back into the box and selects it.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using System;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestEtoWebView : Rhino.Commands.Command
  {
    /// <summary>
    /// Holds the web view on the command instance; each run replaces it.
    /// </summary>
    WebView webView;

    public override string EnglishName => nameof(TestEtoWebView);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var dlg = new Dialog()
      {
        ClientSize = new Eto.Drawing.Size(400, 400),
        Resizable = true,
        Maximizable = true,
        Minimizable = true
      };

      this.webView = new WebView
      {
        Url = new Uri("https://html5test.com"),
      };

      var urlBox = new TextBox
      {
        PlaceholderText = "Enter url",
        AutoSelectMode = AutoSelectMode.Always
      };
      urlBox.KeyDown += (sender, e) =>
      {
        if (e.KeyData == Keys.Enter)
        {
          var text = ((TextBox)sender).Text;
          if (!text.Contains("://"))
            text = text.Insert(0, "http://");
          // Text that does not form a URI leaves the current page in place; Enter is marked
          // handled either way.
          if (Uri.TryCreate(text, UriKind.RelativeOrAbsolute, out Uri result))
          {
            webView.Url = result;
          }
          e.Handled = true;
        }
      };

      // Links followed inside the page also update the box, which keeps it showing the address
      // being loaded.
      webView.DocumentLoading += (sender, e) =>
      {
        urlBox.Text = e.Uri.ToString();
        urlBox.SelectAll();
      };

      dlg.Content = new TableLayout(
        (TableRow)urlBox,
        webView);

      dlg.ShowModal(RhinoEtoApp.MainWindow);

      return Result.Success;
    }
  }
}
