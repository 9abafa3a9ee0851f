// Stand-in for the host's document table of render materials.
namespace Rhino.Render
{
  public sealed class RenderMaterialTable : RenderContentTable<RenderMaterial>
  {
    internal RenderMaterialTable(RhinoDoc doc) : base(doc) { }
  }
}
