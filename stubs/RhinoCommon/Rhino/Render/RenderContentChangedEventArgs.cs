// Stand-in for the host's render content change event data.
namespace Rhino.Render
{
  public class RenderContentChangedEventArgs : RenderContentEventArgs
  {
    internal RenderContentChangedEventArgs(RenderContent content, RenderContent.ChangeContexts cc) : base(content) { ChangeContext = cc; }
    public RenderContent.ChangeContexts ChangeContext { get; }
  }
}
