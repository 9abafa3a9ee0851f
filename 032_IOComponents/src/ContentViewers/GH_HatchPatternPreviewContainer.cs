using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Drafting;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// Preview of a hatch pattern: its lines drawn over the tile (a solid pattern fills it).
  /// </summary>
  public class GH_HatchPatternPreviewContainer : GH_PreviewContainer
  {
    private readonly ModelHatchPattern m_pattern;

    public GH_HatchPatternPreviewContainer(IGH_ActiveObject owner, ModelHatchPattern pattern) : base(owner)
    {
      m_pattern = pattern;
    }

    public override string Message { get { return m_pattern.Name.ToString(); } }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      var pattern = m_pattern.ToHatchPattern();
      if (pattern == null)
        return false;

      RenderSolidBackground(G, region, alpha, Color.White);
      if (pattern.FillType == Rhino.DocObjects.HatchPatternFillType.Solid)
      {
        RenderSolidBackground(G, region, alpha, Color.Black);
        return true;
      }

      // Preview lines run from the bottom left of the tile, y upwards.
      var lines = pattern.CreatePreviewGeometry((int)region.Width, (int)region.Height, 0.0);
      using (var pen = new Pen(Color.FromArgb(alpha, Color.Black), 1f))
      {
        foreach (var line in lines)
          G.DrawLine(pen, region.Left + (float)line.FromX, region.Bottom - (float)line.FromY, region.Left + (float)line.ToX, region.Bottom - (float)line.ToY);
      }
      return true;
    }
  }
}
