// Stand-in for the CAD host's PDF file writer: the writer itself comes from the loaded PDF export
// plug-in.
using System.Linq;

namespace Rhino.FileIO
{
  public abstract class FilePdf
  {
    /// <summary>A new writer from the first loaded plug-in that offers one, or null.</summary>
    public static FilePdf Create()
    {
      foreach (var plugin in PlugIns.PlugIn.Loaded.ToList())
      {
        var pdf = plugin.GetPlugInObject() as FilePdf;
        if (pdf != null) return pdf;
      }
      return null;
    }

    /// <summary>Document layers become PDF layers (optional content groups).</summary>
    public bool LayersAsOptionalContentGroups { get; set; }

    public abstract int AddPage(Display.ViewCaptureSettings settings);
    public abstract void Write(string filename);
    public abstract void Write(System.IO.Stream stream);
  }
}
