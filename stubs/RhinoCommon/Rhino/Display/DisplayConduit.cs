// Stand-in for the host's display conduit: it can be switched on and off; nothing is drawn, so the
// host never calls its drawing overrides.
namespace Rhino.Display
{
  public abstract class DisplayConduit
  {
    protected DisplayConduit() { }
    bool m_enabled;
    public bool Enabled
    {
      get { return m_enabled; }
      set { m_enabled = value; }
    }
    public DisplayConduitSpaceFilter SpaceFilter { get; set; }
    protected virtual void CalculateBoundingBox(CalculateBoundingBoxEventArgs e) { }
    protected virtual void CalculateBoundingBoxZoomExtents(CalculateBoundingBoxEventArgs e) { }
    protected virtual void PreDrawObjects(DrawEventArgs e) { }
    protected virtual void PreDrawObject(DrawObjectEventArgs e) { }
    protected virtual void PostDrawObjects(DrawEventArgs e) { }
    protected virtual void DrawForeground(DrawEventArgs e) { }
    protected virtual void DrawOverlay(DrawEventArgs e) { }
    protected virtual void ObjectCulling(CullObjectEventArgs e) { }
  }
}
