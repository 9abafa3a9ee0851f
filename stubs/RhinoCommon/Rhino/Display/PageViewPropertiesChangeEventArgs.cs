// Stand-in for what the host tells when a layout's properties (name, size, number) change.
namespace Rhino.Display
{
  public class PageViewPropertiesChangeEventArgs : System.EventArgs
  {
    internal PageViewPropertiesChangeEventArgs(RhinoPageView pageView) { PageView = pageView; Document = pageView?.Document; }
    public RhinoPageView PageView { get; }
    public RhinoDoc Document { get; }
  }
}
