/*
 * Checks that the PDF export plug-in, once loaded into a host command registry, lets a headless
 * document with a line, a circle and a text dot export to PDF. The file is then inspected with the
 * external pdfinfo and pdftoppm programs, and the rendered page's dark pixels are counted. Run
 * starts each program, joins its output and fails the test on a non-zero exit code.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Rhino;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  public class ExportPDFTests
  {
    [Fact]
    public void HeadlessDocumentExportsToAPdfAReaderDraws()
    {
      var registry = new Host.CommandRegistry();
      var log = new StringWriter();
      registry.LoadAssembly(typeof(ExportPDF.ExportPdfPlugIn).Assembly, log);
      // The registry writes a result line per plug-in to the log, so the load is confirmed before
      // the document exports.
      Assert.Contains("ExportPDF.ExportPdfPlugIn (ExportPDF): Success", log.ToString());

      var doc = RhinoDoc.CreateHeadless(null);
      doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(100, 0, 0));
      doc.Objects.AddCircle(new Circle(new Point3d(50, 60, 0), 30));
      doc.Objects.AddTextDot("Dot (1)", new Point3d(50, 60, 0));

      // A fresh folder per run keeps the page*.png search below from finding images of other runs.
      var folder = Path.Combine(Path.GetTempPath(), "pdf_" + Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(folder);
      var file = Path.Combine(folder, "drawing.pdf");
      Assert.True(doc.Export(file));

      // Letter page at 72 dpi: 612 x 792 points.
      var info = Run("pdfinfo", "\"" + file + "\"");
      Assert.Matches(@"Pages:\s+1\n", info);
      Assert.Contains("612 x 792 pts", info);

      // At 18 dpi a 612-point page renders 612 / 72 * 18 = 153 pixels wide, which the width
      // assertion checks; pdftoppm names its image from the page prefix.
      Run("pdftoppm", "-r 18 -png \"" + file + "\" \"" + Path.Combine(folder, "page") + "\"");
      var png = Directory.GetFiles(folder, "page*.png");
      Assert.Single(png);
      int dark = 0;
      using (var image = new Bitmap(png[0]))
      {
        Assert.Equal(153, image.Width);
        for (int x = 0; x < image.Width; x++)
          for (int y = 0; y < image.Height; y++)
            if (image.GetPixel(x, y).GetBrightness() < 0.5f) dark++;
      }
      // Pixels with brightness below 0.5 count as dark; more than 50 shows the drawing reached the
      // page rather than a blank sheet.
      Assert.True(dark > 50, "the page shows the drawing (" + dark + " dark pixels)");
      Directory.Delete(folder, true);
    }

    static string Run(string program, string arguments)
    {
      // Both streams are redirected so a failure message can carry whatever the program printed.
      var info = new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
      using (var p = Process.Start(info))
      {
        // Standard output is read to its end before standard error, and the two are joined into
        // the text that the pdfinfo assertions match.
        var output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
        p.WaitForExit();
        Assert.True(p.ExitCode == 0, program + ": " + output);
        return output;
      }
    }
  }
}
