using Rhino;
using Rhino.Commands;
using System.Text;
using Rhino.Display;
using Rhino.Runtime;
using System.Drawing;
using System.IO;
using System.Xml;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class CopyToClipboardSvgCommand : Command
  {
    // Captures the 2D view contents of a document in SVG format, saves it
    // to a temporary file and passes the file path back in the arguments.
    //
    public static void SvgToClipboard(object sender, NamedParametersEventArgs args)
    {
      if (!args.TryGetUnsignedInt("docId", out uint docId))
        return;

      var doc = RhinoDoc.FromRuntimeSerialNumber(docId);

      var settings = new ViewCaptureSettings
      {
        Document = doc,
        Resolution = 72
      };

      // Set Image size
      var size = new Size(2550, 3300);
      settings.SetLayout(size, new Rectangle(0, 0, size.Width, size.Height));
      settings.SetModelScaleToFit(false);

      // Zoom extents
      var vp = new RhinoViewport();
      if (args.TryGetViewport("viewport", out var viewportInfo))
      {
        vp.SetViewProjection(viewportInfo, true);
      }

      vp.Size = size;
      vp.ZoomBoundingBox(doc.Objects.BoundingBox);
      settings.SetViewport(vp);

      XmlDocument xml_of_view = ViewCapture.CaptureToSvg(settings);

      // We need to pass a path back to the command, because the clipboard
      // canot be accessed at all from threads other than the STA UI thread.
      var tempfile = Path.GetTempFileName();
      xml_of_view.Save(tempfile);
      args.Set("path", tempfile);
    }

    public override string EnglishName => "CopySvgToClipboard";

    /// <summary>
    /// A StringWriter reports UTF-16 by default. Overriding Encoding makes the saved XML declare
    /// UTF-8, which matches the bytes placed on the clipboard.
    /// </summary>
    private class ExtendedStringWriter : StringWriter
    {
      public ExtendedStringWriter(StringBuilder sb) : base(sb) { }
      public override Encoding Encoding => Encoding.UTF8;
    }

    /// <summary>
    /// Captures only the selected objects in the active viewport.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var settings = new ViewCaptureSettings
      {
        DrawSelectedObjectsOnly = true,
        Resolution = 72
      };

      // Set Image size
      var size = new Size(2550, 3300);
      settings.SetLayout(size, new Rectangle(0, 0, size.Width, size.Height));
      settings.SetModelScaleToFit(false);

      settings.SetViewport(doc.Views.ActiveView.ActiveViewport);

      XmlDocument xml_of_view = ViewCapture.CaptureToSvg(settings);

      var sb = new StringBuilder();
      var sw = new ExtendedStringWriter(sb);
      xml_of_view.Save(sw);

      // Write data with a Stream pointed at a region of memory
      string clip = sb.ToString();
      MemoryStream svgstream = new MemoryStream(
        Encoding.UTF8.GetBytes(clip)
      );

      // Microsoft clipboard doesn't support type image/svg+xml (that I can find anyway)
      // http://www.iana.org/assignments/media-types/image/svg+xml
      // Inkscape's thing seems non-standard, but close enough
      System.Windows.Forms.Clipboard.SetData("image/x-inkscape-svg", svgstream);

      return Result.Success;
    }
  }
}
