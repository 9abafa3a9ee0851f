/*
 * Exports a Rhino document to SVG files through one of three paths, chosen by WriteFile: a
 * headless capture with fixed settings, a native print-export dialog, or an Eto print dialog that
 * can yield several pages. Each path builds ViewCaptureSettings, turns them into an XmlDocument
 * with ViewCapture.CaptureToSvg, and writes it through SaveXmlWithCultureInfoSet. That helper
 * switches the thread culture around the write so numbers are formatted with a fixed culture. The
 * native path keeps the last capture settings in a static field so the next export's dialog starts
 * from them.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Xml;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.PlugIns;
using static Rhino.RhinoApp;
using Rhino.Runtime;
using static Rhino.Runtime.Interop;
using Rhino.UI;
using static Rhino.UI.Localization;

namespace Export_SVG
{
  public class ExportSvgPlugIn : FileExportPlugIn
  {
    /// <summary>
    /// When true, interactive exports go through the native print dialog instead of the Eto dialog.
    /// </summary>
    readonly bool UseMfcDialog;
    /// <summary>
    /// Static, so it is shared by all plug-in instances and lasts between exports; it is null until
    /// the first native-dialog export completes.
    /// </summary>
    static ViewCaptureSettings _savedSettings;

    /// <summary>
    /// Returns a pointer to a native array of print settings, or IntPtr.Zero when the user cancels;
    /// the last argument may be IntPtr.Zero when there are no saved settings.
    /// </summary>
    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern IntPtr RhinoPrintExportDialog_Show2([MarshalAs(UnmanagedType.LPWStr)] string title, [MarshalAs(UnmanagedType.U1)] bool exportSelected, IntPtr constPtrPrintInfo);

    /// <summary>
    /// Helpers to create, free, count and index the native print-settings array returned by the
    /// dialog.
    /// </summary>
    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern IntPtr CRhinoPrintInfoArray_New();
    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern void CRhinoPrintInfoArray_Delete(IntPtr p);
    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern int CRhinoPrintInfoArray_Count(IntPtr p);
    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern IntPtr CRhinoPrintInfoArray_Item(IntPtr p, int index);

    [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
    internal static extern void CRhinoPrintInfo_PageSize(IntPtr constPrintInfo, ref int pageWidth, ref int pageHeight, ref double dpi, ref int cropLeft, ref int cropTop, ref int cropRight, ref int cropBottom);

    /// <summary>
    /// Registers a single file type, so every export this plug-in receives is an SVG export.
    /// </summary>
    protected override FileTypeList AddFileTypes(Rhino.FileIO.FileWriteOptions options)
    {
      var rc = new FileTypeList();
      rc.AddFileType("Scalable Vector Graphics (*.svg)", "svg");
      return rc;
    }

    /// <summary>
    /// Xsd for svg doesn't like numbers as "1.9999999eâ10". So we have to save xml with CultureInfo.GetCultureInfo("en-US").
    /// </summary>
    static void SaveXmlWithCultureInfoSet(XmlDocument xmldoc, string filename)
    {
      var usCultureInfo = CultureInfo.GetCultureInfo("en-US");
      // The current culture is captured before the switch so it can be put back once the file is
      // written.
      var oldCI = Thread.CurrentThread.CurrentCulture;
      if (usCultureInfo != null) {
        Thread.CurrentThread.CurrentCulture = usCultureInfo;
      }
      var xmlSettings = new XmlWriterSettings();
      // Passing false omits the UTF-8 byte order mark at the start of the file.
      xmlSettings.Encoding = new UTF8Encoding(false);
      xmlSettings.Indent = true;
      using (XmlWriter writer = XmlWriter.Create(filename, xmlSettings))
        xmldoc.Save(writer);

      if (usCultureInfo != null) {
        Thread.CurrentThread.CurrentCulture = oldCI;
      }
    }

    protected override WriteFileResult WriteFile(string filename, int index, Rhino.RhinoDoc doc, Rhino.FileIO.FileWriteOptions options)
    {
      var title = LocalizeString("Export SVG", 1);
      // Any of these flags means no dialog can be shown, so fixed default settings are used
      // instead.
      if (IsRunningHeadless || options.SuppressDialogBoxes || doc.IsHeadless) {
        return WriteFileHeadless(filename, title, doc, options);
      }
      return UseMfcDialog ? WriteFileMfcPrint(filename, title, doc, options) : WriteFileEtoPrint(filename, doc, options);
    }

    WriteFileResult WriteFileEtoPrint(string filename, Rhino.RhinoDoc doc, Rhino.FileIO.FileWriteOptions options)
    {
      try {
        var captureSettings = Rhino.UI.Forms.PrintDialogUi.EtoExportSvgArray(doc.RuntimeSerialNumber, Settings, options);

        if (captureSettings == null) {
          return WriteFileResult.Cancel;
        }

        XmlDocument xmldoc;
        // Starts at 2 because the first page keeps the chosen name; for "plan.svg" with three
        // pages the files are "plan.svg", "plan_2.svg" and "plan_3.svg".
        var pageNumber = 2;
        var pastFirst = false;

        foreach(var c in captureSettings)
        {
          // Each capture must be tied to the exported document before CaptureToSvg can draw it.
          c.Document = doc;

          xmldoc = ViewCapture.CaptureToSvg(c);

          if (xmldoc == null) {
            return WriteFileResult.Failure;
          }
          if (captureSettings.Length > 1) {
            var name = Path.GetFileNameWithoutExtension(filename);
            var directory = Path.GetDirectoryName(filename);
            if (directory == null)
              return WriteFileResult.Failure;
            var newName = filename;
            if (pastFirst) {
              newName = Path.Combine(directory, name + "_" + pageNumber + ".svg");
            }
            // Any existing file with the target name is removed before the new one is written.
            if (File.Exists(newName)) {
              File.Delete(newName);
            }

            SaveXmlWithCultureInfoSet(xmldoc, newName);

            // Only the extra pages get a message, since their names differ from the one the user
            // typed.
            if ((File.Exists(newName) & pastFirst)) {
              WriteLine(LocalizeString("File successfully saved as", 2) + " " + newName);
            }

            if (pastFirst) {
              pageNumber += 1;
            }

            pastFirst = true;
          } else {
            SaveXmlWithCultureInfoSet(xmldoc, filename);
          }
        }
      }
      catch (Exception e) {
        WriteLine(e.Message);
        return WriteFileResult.Failure;
      }

      return WriteFileResult.Success;
    }

    static WriteFileResult WriteFileMfcPrint(string filename, string title, Rhino.RhinoDoc doc, Rhino.FileIO.FileWriteOptions options)
    {
      var savedsettings = IntPtr.Zero;
      if (_savedSettings != null) {
        savedsettings = NativeNonConstPointer(_savedSettings);
      }
      // Passes the previous export's settings, or IntPtr.Zero on the first export, to prefill the
      // dialog.
      var result = RhinoPrintExportDialog_Show2(title, options.WriteSelectedObjectsOnly, savedsettings);

      if (IntPtr.Zero == result) {
        return WriteFileResult.Cancel;
      }

      // This path handles exactly one page; an array with zero or several entries is a failure.
      if (CRhinoPrintInfoArray_Count(result) != 1) {
        return WriteFileResult.Failure;
      }

      // The assignment keeps these settings in _savedSettings so the next dialog reopens with
      // them.
      var xmldoc = ViewCapture.CaptureToSvg(_savedSettings = ViewCaptureFromPointer(CRhinoPrintInfoArray_Item(result, 0)));

      if (xmldoc == null) {
        return WriteFileResult.Failure;
      }

      CRhinoPrintInfoArray_Delete(result);

      SaveXmlWithCultureInfoSet(xmldoc, filename);

      return WriteFileResult.Success;
    }

    static WriteFileResult WriteFileHeadless(string filename, string title, Rhino.RhinoDoc doc, Rhino.FileIO.FileWriteOptions options)
    {
      var c = new ViewCaptureSettings {
        Document = doc
      };

      // The headless layout is a fixed square of 10000 by 10000 pixels.
      var captureWidth = 10000;
      var captureHeight = 10000;

      var captureSize = new Size(captureWidth, captureHeight);
      var dataRect = new Rectangle(new System.Drawing.Point(0, 0), captureSize);
      // With no active view, a new viewport is built as a plan view of the XY plane at the origin,
      // sized to the layout.
      RhinoViewport viewport = doc.Views.ActiveView?.MainViewport;
      if (viewport == null)
      {
        viewport = new RhinoViewport();
        viewport.Size = new Size(captureSize.Width, captureSize.Height);
        viewport.SetToPlanView(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, true);
      }
      // Printer points to millimetres is 25.4 / 72, about 0.353, so the result is about 0.353 *
      // 300 / 72, roughly 1.47.
      c.DefaultPrintWidthMillimeters = RhinoMath.UnitScale(UnitSystem.PrinterPoints, UnitSystem.Millimeters) * 300.0 / 72.0;
      c.SetLayout(captureSize, dataRect);
      c.SetViewport(viewport);
      // Scales the model so the whole drawing fits the layout, with background, grid and axes left
      // out.
      c.SetModelScaleToFit(true);
      c.DrawBackground = false;
      c.DrawGrid = false;
      c.DrawAxis = false;

      var svg = ViewCapture.CaptureToSvg(c);

      if (svg == null) {
        return WriteFileResult.Failure;
      }

      SaveXmlWithCultureInfoSet(svg, filename);

      return WriteFileResult.Success;
    }
  }
}
