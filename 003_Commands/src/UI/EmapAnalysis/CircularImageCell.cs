/*
 * Paints each row's bound image clipped to an ellipse, so the picture shows as a circle inset from
 * the cell edges.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;

namespace Commands.UI.EmapAnalysis
{
  public class CircularImageCell : DrawableCell
  {
    public IndirectBinding<Image> ImageBinding { get; set; }

    public CircularImageCell(IndirectBinding<Image> imageBinding)
    {
      this.ImageBinding = imageBinding;
    }

    protected override void OnPaint(CellPaintEventArgs e)
    {
      base.OnPaint(e);

      var image = ImageBinding.GetValue(e.Item);
      if (image != null)
      {
        var r = e.ClipRectangle;
        var padding = 3.0f;
        // Each side is inset by padding: a 40 by 40 cell at (0,0) gives a 34 by 34 ellipse at
        // (3,3).
        var rr = new RectangleF(r.X + padding, r.Y + padding, r.Width - (2 * padding), r.Height - (2 * padding));

        var path = new GraphicsPath();
        path.AddEllipse(rr);
        e.Graphics.SetClip(path);

        e.Graphics.DrawImage(image, rr);
      }
    }
  }
}
