// Stand-in for the host's layout group: a named, sortable group of a document's layouts (page views).
using System.Linq;

namespace Rhino.DocObjects
{
  public class PageViewGroup : ModelComponent
  {
    public PageViewGroup() { }
    public override ModelComponentType ComponentType => ModelComponentType.PageViewGroup;
    public string Description { get; set; }
    /// <summary>Whether the group shows its layouts in the layouts panel.</summary>
    public bool IsExpanded { get; set; } = true;
    /// <summary>The place of the group among the document's groups.</summary>
    public int SortIndex { get; internal set; } = -1;
    /// <summary>The layouts in the group.</summary>
    public Display.RhinoPageView[] GetMembers()
    {
      if (Document == null || Index < 0) return new Display.RhinoPageView[0];
      return Document.Views.GetPageViews().Where(p => p.IsInPageViewGroup(Index)).ToArray();
    }
    public void CopyAttributesFrom(PageViewGroup other)
    {
      if (other == null) return;
      Name = other.Name; Description = other.Description; IsExpanded = other.IsExpanded;
    }
  }
}
