// Stand-in for the CAD host's print dialogs: with no one to answer them, each is taken as accepted
// with its defaults: one letter page (8.5 x 11 in at 72 dpi) of the active view, scaled to fit.
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.UI.Forms
{
  public static class PrintDialogUi
  {
    public static List<ViewModels.PrintFileOptions> EtoExportPdfPrintOptions(uint documentSerialNumber, PersistentSettings settings, bool selectedObjectsOnly)
    {
      var page = DefaultPage(documentSerialNumber, selectedObjectsOnly);
      if (page == null) return null;
      var name = page.Document.Views.ActiveView?.MainViewport.Name ?? "Top";
      return new List<ViewModels.PrintFileOptions> { new ViewModels.PrintFileOptions { Vcs = page, PageName = name } };
    }

    public static Display.ViewCaptureSettings[] EtoExportSvgArray(uint documentSerialNumber, PersistentSettings settings, FileIO.FileWriteOptions options)
    {
      var page = DefaultPage(documentSerialNumber, options != null && options.WriteSelectedObjectsOnly);
      return page == null ? null : new[] { page };
    }

    /// <summary>The PDF export dialog, accepted with its default pages.</summary>
    public static List<ViewModels.PrintFileOptions> EtoExportPdf(uint documentSerialNumber, PersistentSettings settings) { return EtoExportPdfPrintOptions(documentSerialNumber, settings, false); }
    /// <summary>The SVG export dialog, accepted with its default page.</summary>
    public static Display.ViewCaptureSettings EtoExportSvg(uint documentSerialNumber, PersistentSettings settings) { return DefaultPage(documentSerialNumber, false); }

    static Display.ViewCaptureSettings DefaultPage(uint documentSerialNumber, bool selectedObjectsOnly)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null) return null;
      const double dpi = 72;
      var size = new Size((int)(8.5 * dpi), (int)(11 * dpi));
      var vcs = new Display.ViewCaptureSettings { Document = doc, Resolution = dpi, DrawSelectedObjectsOnly = selectedObjectsOnly };
      vcs.SetLayout(size, new Rectangle(Point.Empty, size));
      vcs.SetViewport(doc.Views.ActiveView?.MainViewport ?? new Display.RhinoViewport());
      vcs.SetModelScaleToFit(false);
      return vcs;
    }
  }
}
