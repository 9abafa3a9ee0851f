// Stand-in for the host's result of a render preview.
namespace Rhino.Render
{
  public enum PreviewRenderResult { Success = 0, Failed = 1, Cancelled = 2 }
}
