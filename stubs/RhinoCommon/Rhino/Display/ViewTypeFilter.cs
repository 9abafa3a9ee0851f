// Stand-in for the host's choice of view kinds a view list holds.
namespace Rhino.Display
{
  [System.Flags]
  public enum ViewTypeFilter
  {
    None = 0,
    Model = 1,
    Page = 2,
    UVEditor = 4,
    BlockEditor = 8,
    ModelStyleViews = Model | UVEditor | BlockEditor,
    All = ModelStyleViews | Page
  }
}
