// Stand-in for the host's web browser panel model: the address shown.
namespace Rhino.UI.DialogPanels
{
  public class WebBrowserViewModel : ViewModel
  {
    public static WebBrowserViewModel Instance { get; } = new WebBrowserViewModel();
    string m_address = "about:blank";
    public string Address
    {
      get { return m_address; }
      set { SetProperty(value ?? string.Empty, ref m_address); }
    }
  }
}
