/*
 * Registers a PDF export file type with Rhino and writes documents to PDF through
 * PdfDocumentWriter. WriteFile sends headless documents to WriteHeadless, which captures one
 * letter-sized page from the active or a new plan viewport. Otherwise the print dialog supplies a
 * list of page options. These are either added as pages to one writer and written to the chosen
 * file, or written one page per file into that file's folder. Whether layers become PDF optional
 * content groups depends on an advanced setting and the first page's raster mode.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.FileIO;
using Rhino.PlugIns;
using Xfinium.Pdf;
using Xfinium.Pdf.Graphics;
using Rhino.UI;
using Rhino.UI.Forms;
using System.Drawing;
using Rhino.UI.Forms.ViewModels;
using Rhino.Display;
using Rhino.Geometry;

namespace ExportPDF
{
  public class ExportPdfPlugIn : FileExportPlugIn
  {
    /// <summary>
    /// Returns a new writer on every call, so callers never share writer state.
    /// </summary>
    public override object GetPlugInObject()
    {
      return new PdfDocumentWriter();
    }

    protected override FileTypeList AddFileTypes(FileWriteOptions options)
    {
      return new FileTypeList("PDF (*.pdf)", "pdf");
    }

    protected override WriteFileResult WriteFile(string filename, int index, RhinoDoc doc, FileWriteOptions options)
    {
      if (doc.IsHeadless)
        return this.WriteHeadless(filename, doc);

      PdfDocumentWriter pdf = FilePdf.Create() as PdfDocumentWriter;
      if (pdf == null)
        return WriteFileResult.Failure;

      // Only a setting value of exactly 1 exports layers as optional content groups; any other
      // value turns them off.
      int nLayerGroups = UnsafeNativeMethods.CRhAdvancedSettings_GetInt(Rhino.Runtime.AdvancedSetting.PDFLayerGroups);
      pdf.LayersAsOptionalContentGroups = (1 == nLayerGroups);

      List<PrintFileOptions> printingFileOptions = PrintDialogUi.EtoExportPdfPrintOptions(doc.RuntimeSerialNumber, Settings, options.WriteSelectedObjectsOnly);
      // A null list means the user cancelled the dialog. An empty list falls through to the
      // Failure return below.
      if (printingFileOptions == null)
        return WriteFileResult.Cancelled;

      var first = printingFileOptions.FirstOrDefault();
      if (first == null)
        return WriteFileResult.Failure;

      // Only the first page's raster mode is checked, and it turns off layer groups for the whole
      // document.
      if (first.Vcs.RasterMode)
      {
        pdf.LayersAsOptionalContentGroups = false;
      }

      // A single page always goes into the chosen filename, even when multi-file saving is
      // enabled.
      if (!first.EnableMultiFileSaving || printingFileOptions.Count == 1)
      {
        var strSaving = Localization.LocalizeString("Saving view info to pdf ", 2);
        foreach (var po in printingFileOptions)
        {
          RhinoApp.WriteLine(strSaving + " " + po.PageName);
          var vcs = po.Vcs;
          vcs.DrawSelectedObjectsOnly = options.WriteSelectedObjectsOnly;
          pdf.AddPage(vcs);
        }

        pdf.Write(filename);
        return WriteFileResult.Success;
      }

      var prefix = Path.GetFileNameWithoutExtension(filename);

      var folderName = Path.GetDirectoryName(filename);
      if (folderName == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Failed to save to path", 3147));
        return WriteFileResult.Failure;
      }

      // Names are matched to options by index, so fileNames[i] must belong to
      // printingFileOptions[i].
      var fileNames = PrintFileOptions.ComposeFileNames(printingFileOptions, prefix, ".pdf");

      for (var i = 0; i < printingFileOptions.Count; i++)
      {
        var printOption = printingFileOptions[i];

        // A fresh writer for each file keeps every PDF to just its own page.
        pdf = FilePdf.Create() as PdfDocumentWriter;
        if (pdf == null)
          return WriteFileResult.Failure;

        pdf.AddPage(printOption.Vcs);

        var fileName = fileNames[i];
        var path = Path.Combine(folderName, fileName);
        pdf.Write(path);
        // Success is judged by the file existing after Write. The loop stops at the first missing
        // file and leaves the files already written in place.
        if (File.Exists(path))
          RhinoApp.WriteLine("File saved successfully " + path);
        else
        {
          RhinoApp.WriteLine("Failed to save " + path);
          return WriteFileResult.Failure;
        }
      }

      return WriteFileResult.Success;
    }

    private WriteFileResult WriteHeadless(string filename, RhinoDoc doc)
    {
      // At 72 units per inch the page is 8.5 * 72 = 612 by 11 * 72 = 792, US letter in points.
      const double res = 72;
      var vcs = new ViewCaptureSettings
      {
        Document = doc,
      };

      int width = (int)(8.5 * res);
      int height = (int)(11.0 * res);
      Size size = new Size(width, height);
      RhinoViewport vp;
      // The active view's viewport is resized and zoomed to extents. Without an active view, a new
      // viewport is set to a plan view of the world XY plane at the origin.
      var mainView = doc.Views.ActiveView;
      if (mainView != null)
      {
        vp = mainView.MainViewport;
        vp.Size = size;
        vp.ZoomExtents();
      }
      else
      {
        vp = new RhinoViewport();
        vp.Size = new Size(size.Width, size.Height);
        vp.SetToPlanView(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, true);
      }

      vcs.Resolution = res;
      // UnitScale gives the millimeter length of one printer point.
      vcs.DefaultPrintWidthMillimeters = RhinoMath.UnitScale(UnitSystem.PrinterPoints, UnitSystem.Millimeters);
      
      var inRect = new System.Drawing.Rectangle(new System.Drawing.Point(0, 0), size);

      vcs.SetLayout(size, inRect);
      vcs.SetViewport(vp);
      vcs.SetModelScaleToFit(true);
      vcs.DrawBackground = false;
      vcs.DrawGrid = false;
      vcs.DrawAxis = false;

      var pdf = FilePdf.Create() as PdfDocumentWriter;
      if (pdf == null)
        return WriteFileResult.Failure;

      int nLayerGroups = UnsafeNativeMethods.CRhAdvancedSettings_GetInt(Rhino.Runtime.AdvancedSetting.PDFLayerGroups);
      // Headless export always writes layers as ordinary content, whatever the advanced setting
      // says.
      pdf.LayersAsOptionalContentGroups = false;

      pdf.AddPage(vcs);
      pdf.Write(filename);
      return WriteFileResult.Success;
      

    }
  }
}
