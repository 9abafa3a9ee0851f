using System.Drawing;
using System.IO;
using Grasshopper.Kernel;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// Preview of a file: an image file shows its picture, any other file its name.
  /// </summary>
  public class GH_FilePreviewContainer : GH_ImagePreviewContainer
  {
    private readonly FileInfo m_file;

    public GH_FilePreviewContainer(IGH_ActiveObject owner, FileInfo file) : base(owner)
    {
      m_file = file;
    }

    public override string Message { get { return m_file.Name; } }

    protected override Image CreateImage(Size size)
    {
      try
      {
        // The file is read into memory so it stays free to be written while it is shown.
        using (var stream = new MemoryStream(File.ReadAllBytes(m_file.FullName)))
        using (var image = Image.FromStream(stream))
          return ClampImage(new Bitmap(image), size);
      }
      catch (System.Exception e) when (e is IOException || e is System.ArgumentException || e is System.UnauthorizedAccessException)
      {
        // Not an image, or no longer readable.
        return null;
      }
    }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      if (base.Render(G, region, alpha))
        return true;

      RenderSolidBackground(G, region, alpha, Color.White);
      using (var brush = new SolidBrush(Color.FromArgb(alpha, Color.Black)))
      using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
        G.DrawString(m_file.Name, Grasshopper.Kernel.GH_FontServer.Standard, brush, region, format);
      return true;
    }
  }
}
