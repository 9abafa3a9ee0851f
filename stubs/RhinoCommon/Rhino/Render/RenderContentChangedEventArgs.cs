// Stand-in for the host's render content change event data.
namespace Rhino.Render
{
  public class RenderContentChangedEventArgs : RenderContentEventArgs
  {
    internal RenderContentChangedEventArgs(RenderContent content, RenderContent.ChangeContexts cc, RenderContent oldContent = null) : base(content) { ChangeContext = cc; OldContent = oldContent; }
    public RenderContent.ChangeContexts ChangeContext { get; }
    /// <summary>The content as it was before the change (null when not known).</summary>
    public RenderContent OldContent { get; }
  }
}
