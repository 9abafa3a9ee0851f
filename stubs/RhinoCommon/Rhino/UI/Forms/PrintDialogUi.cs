// Stand-in for the CAD host's print dialogs: with no one to answer them, each is taken as accepted
// with its defaults: one letter page (8.5 x 11 in at 72 dpi) of the active view, scaled to fit.
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.UI.Forms
{
  public class PrintDialogUi
  {
    /// <summary>The print dialog of the document, with its view model set up from the saved settings (shown by nobody in the stand-in).</summary>
    public PrintDialogUi(uint documentSerialNumber, PersistentSettings settings)
    {
      ViewModel = ViewModels.PrintInterfaceTable.GetViewModelForPrinting(settings, false);
      ViewModel.Update(documentSerialNumber, settings, false);
    }
    /// <summary>The dialog's print settings.</summary>
    public ViewModels.PrintOptionsViewModel ViewModel { get; }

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

    /// <summary>The print dialog, accepted with the saved settings (and the caller's changes); its view model is kept in PrintInterfaceTable.</summary>
    public static Commands.Result ShowPrintDialog(string title, uint documentSerialNumber, PersistentSettings settings, bool selectedObjectsOnly, bool modal, System.Action<ViewModels.PrintOptionsViewModel> configure)
    {
      if (RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) == null) return Commands.Result.Failure;
      var vm = ViewModels.PrintInterfaceTable.GetViewModelForPrinting(settings, selectedObjectsOnly);
      vm.Update(documentSerialNumber, settings, selectedObjectsOnly);
      configure?.Invoke(vm);
      ViewModels.PrintInterfaceTable.ViewModel = vm;
      return Commands.Result.Success;
    }

    /// <summary>The PDF save dialog, accepted with its default: the name in the document's folder, or the temporary folder.</summary>
    public static Eto.Forms.DialogResult ShowSavePdfFileDialog(string defaultName, uint documentSerialNumber, out string path)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      var folder = string.IsNullOrEmpty(doc?.Path) ? System.IO.Path.GetTempPath() : System.IO.Path.GetDirectoryName(doc.Path);
      path = System.IO.Path.Combine(folder, defaultName + ".pdf");
      return Eto.Forms.DialogResult.Ok;
    }

    /// <summary>True when the file exists and cannot be opened for writing.</summary>
    public static bool IsPdfInUse(string path)
    {
      if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path)) return false;
      try { using (System.IO.File.Open(path, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)) return false; }
      catch (System.IO.IOException) { return true; }
      catch (System.UnauthorizedAccessException) { return true; }
    }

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
