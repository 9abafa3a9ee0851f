using System.Drawing;
using Grasshopper.Kernel;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// The container of a viewer that received nothing it can show: a plain white tile.
  /// </summary>
  public class GH_EmptyPreviewContainer : GH_PreviewContainer
  {
    public GH_EmptyPreviewContainer(IGH_ActiveObject owner) : base(owner)
    {
    }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      RenderSolidBackground(G, region, alpha, Color.White);
      return true;
    }
  }
}
