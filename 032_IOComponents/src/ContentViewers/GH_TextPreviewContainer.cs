/*
 * Shows a string as centred text in the preview, using the colours and font of a default panel
 * properties object created for this container. The background is filled first at the given alpha,
 * and then the text is drawn without trimming. Dispose releases that font.
 */
using System.Drawing;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;

namespace IOComponents.ContentViewers
{
  public class GH_TextPreviewContainer : GH_PreviewContainer
  {
    readonly string m_text;
    readonly GH_PanelProperties m_properties;

    public GH_TextPreviewContainer(IGH_ActiveObject owner, string text) :
      base(owner)
    {
      m_text = text;
      m_properties = new GH_PanelProperties();
    }

    public override void Dispose()
    {
      // The properties object is created in the constructor and owned here, so its font is
      // released with the container.
      m_properties.Font?.Dispose();
      base.Dispose();
    }

    public override string Message { get { return "Text"; } }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      Color c = m_properties.InferredBackColour;
      using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, c)))
      {
        G.FillRectangle(B, region);
      }

      // Text is drawn crisp when the canvas is at unit horizontal zoom, and smooth when it is
      // scaled.
      if (G.Transform.Elements[0].Equals(1.0f))
      {
        G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
      }
      else
      {
        G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;
      }
      
      using (SolidBrush b = new SolidBrush(Color.FromArgb(alpha, m_properties.InferredForeColour)))
      using (StringFormat f = new StringFormat
      {
        Alignment = StringAlignment.Center,
        LineAlignment = StringAlignment.Center,
        Trimming = StringTrimming.None
      })
      {
        G.DrawString(
          s: m_text,
          font: m_properties.Font,
          brush: b,
          layoutRectangle: region,
          format: f);
      }

      return true;
    }
  }
}
