// Stand-in for the host's document table of render environments.
namespace Rhino.Render
{
  public sealed class RenderEnvironmentTable : RenderContentTable<RenderEnvironment>
  {
    internal RenderEnvironmentTable(RhinoDoc doc) : base(doc) { }
  }
}
