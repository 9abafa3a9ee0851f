// Stand-in for the host's web browser dock panel: an Eto web view showing the model's address
// (nothing is fetched on the headless platform).
using System;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("0D5F2DCF-2E6B-4E3A-9C25-6A50B8A3E1C7")]
  public class WebBrowserPanel : Panel
  {
    public static Guid PanelId => typeof(WebBrowserPanel).GUID;
    /// <summary>Registers the panel with the host once.</summary>
    public static void Register()
    {
      if (!Panels.IsPanelRegistered(PanelId))
        Panels.RegisterPanel(null, typeof(WebBrowserPanel), "Web Browser", (System.Drawing.Icon)null, PanelType.System);
    }
    readonly WebView m_view = new WebView();
    public WebBrowserPanel()
    {
      Content = m_view;
      DataContext = WebBrowserViewModel.Instance;
      Navigate();
      WebBrowserViewModel.Instance.PropertyChanged += (s, e) => Navigate();
    }
    /// <summary>The address the panel shows.</summary>
    public string Address { get; private set; }
    void Navigate()
    {
      Address = WebBrowserViewModel.Instance.Address;
      if (Uri.TryCreate(Address, UriKind.Absolute, out Uri uri)) m_view.Url = uri;
    }
  }
}
