// Stand-in for the host's choice of how a view shows clipping planes: clipped with sections, or the sections only.
namespace Rhino.DocObjects
{
  public enum ViewSectionBehavior { ClipAndSection = 0, SectionOnly = 1 }
}
