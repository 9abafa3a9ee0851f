// Stand-in for the host print dialog's view model: the printer, page, view and output choices,
// with the view capture settings built from them.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.Forms.ViewModels
{
  /// <summary>
  /// Builds two built-in printer definitions (a 72 dpi PDF writer and an image writer), and the
  /// page size index is read from and written to whichever printer is selected. Update must run
  /// before BuildViewCaptureSettings or GetPrintFileOptions, because they read the document serial
  /// number, view list and layout items that Update fills. LoadSettings and SaveSettings round-trip
  /// six values, and LoadSettings sets DisplayColor true only when neither PrintColor nor
  /// BlackAndWhite is set. Capture turns the page's millimetres into pixels at the chosen dpi,
  /// swaps width and height to match Portrait, and fits the model to the page only when
  /// PlotScaleSelectedIndex is 1. For example, with no page size and a Resolution of 300, the
  /// default 215.9 x 279.4 mm page gives 2550 x 3300 pixels in portrait, or 3300 x 2550 in
  /// landscape.
  /// </summary>
  public class PrintOptionsViewModel
  {
    /// <summary>The serial numbers of the layouts picked in the layouts panel for the next print.</summary>
    public static System.Collections.Generic.List<uint> LayoutsPanelSelectedPages { get; set; } = new System.Collections.Generic.List<uint>();
    public PrintOptionsViewModel()
    {
      var pdf = new PrinterDefinition { Name = "Rhino PDF", IsRhinoPdf = true, Dpi = 72 };
      pdf.PageSizes.Add(new RcPageSize { Name = "Letter", Width = 8.5, Height = 11, Units = UnitSystem.Inches });
      pdf.PageSizes.Add(new RcPageSize { Name = "A4", Width = 210, Height = 297 });
      pdf.PageSizes.Add(new RcPageSize { Name = "Custom", Width = 210, Height = 297, IsCustomDimensionInput = true });
      var image = new PrinterDefinition { Name = "Image File", IsImagePrinter = true };
      image.PageSizes.Add(new RcPageSize { Name = "Letter", Width = 8.5, Height = 11, Units = UnitSystem.Inches });
      Printers = new List<PrinterDefinition> { pdf, image };
      PrinterDescriptions = Printers.Select(p => new ImageListItem { Key = p.Name, Text = p.Name }).ToList();
    }

    /// <summary>Index 0 is the PDF writer, 1 the image writer, the rest system printers (none here).</summary>
    public List<PrinterDefinition> Printers { get; }
    public List<ImageListItem> PrinterDescriptions { get; }
    public int PrinterSelectedIndex { get; set; }
    public PrinterDefinition SelectedPrinter => Printers.ElementAtOrDefault(PrinterSelectedIndex);

    public uint DocumentSerialNumber { get; private set; }
    public int Copies { get; set; } = 1;
    public bool VectorOutput { get; set; } = true;
    public bool UseLayoutSizeForPdfPageSize { get; set; }
    public bool ShowPrintLog { get; set; }

    // Page
    public int PageSizeSelectedIndex
    {
      get => SelectedPrinter?.SelectedPageSizeIndex ?? 0;
      set { if (SelectedPrinter != null) SelectedPrinter.SelectedPageSizeIndex = value; }
    }
    public bool Portrait { get; set; } = true;
    public bool ShowCustomPaperSizeControls => SelectedPrinter?.SelectedPageSize?.IsCustomDimensionInput ?? false;
    public int CustomPaperSizeUnitsSelectedIndex { get; set; } = 2;
    public UnitSystem CustomPaperSizeUnitSystem { get; set; } = UnitSystem.Millimeters;
    public double CustomPaperWidthBinding { get; set; } = 210;
    public double CustomPaperHeightBinding { get; set; } = 297;
    public double Resolution { get; set; } = 300;
    public int ResolutionDotsSelectedIndex { get; set; }
    public double ImageWidth { get; set; } = 8.5;
    public double ImageHeight { get; set; } = 11;
    public int ImageUnitsSelectedIndex { get; set; }
    public double ImageResolution { get; set; } = 300;

    // Color
    public bool DisplayColor { get; set; } = true;
    public bool PrintColor { get; set; }
    public bool BlackAndWhite { get; set; }
    public double ScaleX { get; set; } = 1.0;
    public double ScaleY { get; set; } = 1.0;

    // View and layouts
    public List<ImageListItem> ViewAndLayoutNames { get; private set; } = new List<ImageListItem>();
    public int SelectedViewIndex { get; set; }
    public bool SingleViewPrint { get; set; } = true;
    public bool MultipleLayouts { get; set; }
    public bool MultiFileExportEnabled { get; set; }
    public ObservableCollection<PageViewItem> PageViewItems { get; set; } = new ObservableCollection<PageViewItem>();
    public IList<int> SelectedLayouts { get; set; }
    public List<OrderedLayoutPageSelection> OrderedMultipleLayoutPageSelections { get; set; } = new List<OrderedLayoutPageSelection>();
    public bool Extents { get; set; }
    public bool Viewport { get; set; } = true;
    public bool Window { get; set; }

    // Scale
    public List<KeyValuePair<string, string>> PlotScaleList { get; } = new List<KeyValuePair<string, string>>
    {
      new KeyValuePair<string, string>("Scale", "scale"),
      new KeyValuePair<string, string>("Fit", "scale to fit"),
    };
    public int PlotScaleSelectedIndex { get; set; } = 1;
    public double OnPaperValue { get; set; } = 1.0;
    public UnitSystem OnPaperUnits { get; set; } = UnitSystem.Millimeters;
    public double InModelValue { get; set; } = 1.0;
    public UnitSystem InModelUnits { get; set; } = UnitSystem.Millimeters;

    // Margins and position
    public int MarginsListSelectedIndex { get; set; }
    public int MarginUnitsSelectedIndex { get; set; } = 2;
    public double MarginLeftBinding { get; set; }
    public double MarginRightBinding { get; set; }
    public double MarginTopBinding { get; set; }
    public double MarginBottomBinding { get; set; }
    public double MarginWidthBinding { get; set; }
    public double MarginHeightBinding { get; set; }
    public bool MarginLeftValueVisible => MarginsListSelectedIndex == 0 || MarginsListSelectedIndex == 1;
    public bool MarginTopValueVisible => MarginsListSelectedIndex == 0 || MarginsListSelectedIndex == 1;
    public bool MarginRightValueVisible => MarginsListSelectedIndex == 0;
    public bool MarginBottomValueVisible => MarginsListSelectedIndex == 0;
    public bool MarginWidthValueVisible => MarginsListSelectedIndex == 1;
    public bool MarginHeightValueVisible => MarginsListSelectedIndex == 1;
    public bool CenteredCheckBox { get; set; } = true;
    public int OffsetXyUnitSelectedIndex { get; set; } = 2;
    public int OffsetXyFromSelectedIndex { get; set; }
    public double OffsetX { get; set; }
    public double OffsetY { get; set; }

    // Line weights and linetypes
    public bool MatchPatternDefinition { get; set; } = true;
    public int LinetypeUnitSourceSelectedIndex { get; set; }
    public double WireThickenessScale { get; set; } = 1.0;
    /// <summary>Default line widths by their text; the values in millimeters, negative for "no print".</summary>
    public Dictionary<string, double> DefaultLineWidth { get; } = new Dictionary<string, double>
    {
      { "No Print", -1.0 }, { "Hairline", 0.0 }, { "0.13", 0.13 }, { "0.18", 0.18 }, { "0.25", 0.25 }, { "0.35", 0.35 }, { "0.5", 0.5 }, { "0.7", 0.7 }, { "1.0", 1.0 },
    };
    public int DefaultLineWidthSelectedIndex { get; set; } = 4;
    public bool DefaultLineWidthHasUnit => (DefaultLineWidth.ElementAtOrDefault(DefaultLineWidthSelectedIndex).Value) > 0;
    public bool ApplyDisplayModeWidthScales { get; set; }
    public double PointObjects { get; set; } = 0.5;
    public double ArrowHeadSize { get; set; } = 2.0;
    /// <summary>In tenths of a point.</summary>
    public double TextDotScale { get; set; } = 1.0;

    // Visibility
    public bool BackgroundColor { get; set; }
    public bool BackgroundBitmap { get; set; }
    public bool Wallpaper { get; set; }
    public bool Lights { get; set; }
    public bool ClippingPlanes { get; set; }
    public bool OnlySelectedObjects { get; set; }
    public bool LockedObjects { get; set; } = true;
    public bool Grid { get; set; }
    public bool GridAxes { get; set; }
    public bool Margins { get; set; }
    public string HeaderText { get; set; } = string.Empty;
    public string FooterText { get; set; } = string.Empty;
    public int NotesTextOptionsSelectedIndex { get; set; }
    public int FilenameTextOptionsSelectedIndex { get; set; }

    /// <summary>Fills the view and layout lists from the document.</summary>
    public void Update(uint documentSerialNumber, PersistentSettings settings, bool selectedObjectsOnly)
    {
      DocumentSerialNumber = documentSerialNumber;
      if (selectedObjectsOnly) OnlySelectedObjects = true;
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      ViewAndLayoutNames = new List<ImageListItem>();
      PageViewItems = new ObservableCollection<PageViewItem>();
      if (doc == null) return;
      foreach (var view in doc.Views.GetViewList(true, true))
        ViewAndLayoutNames.Add(new ImageListItem { Key = view.MainViewport.Id.ToString(), Text = view.MainViewport.Name });
      var active = doc.Views.ActiveView;
      if (active != null) SelectedViewIndex = Math.Max(0, ViewAndLayoutNames.FindIndex(i => i.Key == active.MainViewport.Id.ToString()));
      foreach (var page in doc.Views.GetPageViews().OrderBy(p => p.PageNumber))
        PageViewItems.Add(new PageViewItem { PageViewName = page.PageName, PageName = page.PageName, PageNumber = page.PageNumber + 1, ViewGuid = page.MainViewport.Id, RuntimeSerialNumber = page.RuntimeSerialNumber });
    }

    /// <summary>Reads the printer and output choices saved by SaveSettings.</summary>
    public void LoadSettings(PersistentSettings settings)
    {
      if (settings == null) return;
      PrinterSelectedIndex = settings.GetInteger("PrinterSelectedIndex", PrinterSelectedIndex);
      VectorOutput = settings.GetBool("VectorOutput", VectorOutput);
      PrintColor = settings.GetBool("PrintColor", PrintColor);
      BlackAndWhite = settings.GetBool("BlackAndWhite", BlackAndWhite);
      DisplayColor = !PrintColor && !BlackAndWhite;
      Portrait = settings.GetBool("Portrait", Portrait);
      ShowPrintLog = settings.GetBool("ShowPrintLog", ShowPrintLog);
    }

    public void SaveSettings(PersistentSettings settings)
    {
      if (settings == null) return;
      settings.SetInteger("PrinterSelectedIndex", PrinterSelectedIndex);
      settings.SetBool("VectorOutput", VectorOutput);
      settings.SetBool("PrintColor", PrintColor);
      settings.SetBool("BlackAndWhite", BlackAndWhite);
      settings.SetBool("Portrait", Portrait);
      settings.SetBool("ShowPrintLog", ShowPrintLog);
    }

    /// <summary>With a single layout checked, its name; the file takes it as default name.</summary>
    public bool UseSingleLayoutNameForPrint(out string layoutName)
    {
      var chosen = MultipleLayouts ? PageViewItems.Where(p => p.Checked).ToList() : new List<PageViewItem>();
      layoutName = chosen.Count == 1 ? chosen[0].PageName : null;
      return layoutName != null;
    }

    /// <summary>The window to print is picked in a view; with no one to pick, the whole view is taken.</summary>
    public Commands.Result GetPrintWindow(bool fromScript) { Window = true; Viewport = Extents = false; return Commands.Result.Success; }

    /// <summary>The capture of the selected view on the selected page, with the chosen output options.</summary>
    public Display.ViewCaptureSettings BuildViewCaptureSettings(bool forPreview, bool forPrinting)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      if (doc == null) return null;
      var key = ViewAndLayoutNames.ElementAtOrDefault(SelectedViewIndex)?.Key;
      var view = (Guid.TryParse(key, out var id) ? doc.Views.Find(id) : null) ?? doc.Views.ActiveView;
      return Capture(doc, view);
    }

    /// <summary>One capture for each checked layout.</summary>
    public List<PrintFileOptions> GetPrintFileOptions()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      var list = new List<PrintFileOptions>();
      if (doc == null) return list;
      foreach (var item in PageViewItems.Where(p => p.Checked))
        list.Add(new PrintFileOptions { Vcs = Capture(doc, doc.Views.Find(item.ViewGuid)), PageName = item.PageName });
      return list;
    }

    Display.ViewCaptureSettings Capture(RhinoDoc doc, Display.RhinoView view)
    {
      var dpi = SelectedPrinter?.IsRhinoPdf == true ? 72.0 : Resolution;
      var page = SelectedPrinter?.SelectedPageSize;
      double w = page == null ? 215.9 : page.IsCustomDimensionInput ? CustomPaperWidthBinding * RhinoMath.UnitScale(CustomPaperSizeUnitSystem, UnitSystem.Millimeters) : page.WidthMm;
      double h = page == null ? 279.4 : page.IsCustomDimensionInput ? CustomPaperHeightBinding * RhinoMath.UnitScale(CustomPaperSizeUnitSystem, UnitSystem.Millimeters) : page.HeightMm;
      if (Portrait != (h >= w)) { var t = w; w = h; h = t; }
      var size = new Size((int)Math.Round(w / 25.4 * dpi), (int)Math.Round(h / 25.4 * dpi));
      var vcs = new Display.ViewCaptureSettings
      {
        Document = doc,
        Resolution = dpi,
        DrawSelectedObjectsOnly = OnlySelectedObjects,
        RasterMode = !VectorOutput,
        DrawBackground = BackgroundColor,
        DrawGrid = Grid,
        DrawAxis = GridAxes,
        DrawMargins = Margins,
        DrawClippingPlanes = ClippingPlanes,
        ApplyDisplayModeThicknessScales = ApplyDisplayModeWidthScales,
      };
      vcs.SetLayout(size, new Rectangle(Point.Empty, size));
      vcs.SetViewport(view?.MainViewport ?? new Display.RhinoViewport());
      if (PlotScaleSelectedIndex == 1) vcs.SetModelScaleToFit(false);
      return vcs;
    }
  }
}
