// Stand-in for the host's viewport mouse hook: subclasses override the handlers; no viewport sends events here.
namespace Rhino.UI
{
  public abstract class MouseCallback
  {
    bool m_enabled;
    public bool Enabled { get { return m_enabled; } set { m_enabled = value; } }
    protected virtual void OnMouseDown(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseUp(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseMove(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseDoubleClick(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseEnter(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseLeave(MouseCallbackEventArgs e) { }
    protected virtual void OnMouseHover(MouseCallbackEventArgs e) { }
  }
}
