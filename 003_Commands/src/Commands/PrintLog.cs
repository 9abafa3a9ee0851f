using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Forms.ViewModels;

namespace Commands.Commands
{
  /// <summary>
  /// Records debugging information for the Print dialog and the print that it starts.
  /// 
  /// Diagnostics are off by default to avoid the cost of logging. Turn Enabled on while
  /// investigating a problem, then reproduce it. While it is on, every entry is also
  /// written to the command line, and the log is shown when EndPrint is called.
  /// 
  /// Every write is recorded in the order that it happened. The settings snapshot is the
  /// only thing that is overwritten by later writes.
  /// 
  /// The log is memory only. It has no size cap and is discarded after it is shown, or
  /// when the logging is turned on or off.
  /// </summary>
  static class PrintLog
  {
    const string NativeCallbackName = nameof(PrintLog);
    static readonly string g_detail_indent = new string(' ', 16);
    static readonly object g_lock = new object();
    static readonly StringBuilder g_log = new StringBuilder();

    static string g_settings;
    static Exception g_last_exception;
    static bool g_enabled;

    /// <summary>
    /// Turns the diagnostics on or off.
    /// 
    /// Off by default. Either change discards the log. Turning it on registers the native
    /// message callback and the exception report handler; turning it off releases them.
    /// </summary>
    public static bool Enabled
    {
      get { return g_enabled; }
      set
      {
        // Setting the current value again returns early, so the log is not cleared and the
        // callbacks are not registered twice.
        if (g_enabled == value)
          return;

        g_enabled = value;
        // The log is discarded on both transitions, so entries from an earlier session never mix
        // with a new one.
        Clear();

        if (value)
        {
          HostUtils.RegisterNamedCallback(NativeCallbackName, OnNativeMessage);
          HostUtils.OnExceptionReport += OnExceptionReport;
        }
        else
        {
          HostUtils.RemoveNamedCallback(NativeCallbackName);
          // Besides removing the managed callback, the native side is handed a zero pointer under
          // the same name, so it holds no procedure for this callback name.
          UnsafeNativeMethods.RHC_RhRegisterNamedCallbackProc(NativeCallbackName, IntPtr.Zero);
          HostUtils.OnExceptionReport -= OnExceptionReport;
        }
      }
    }

    /// <summary>
    /// Files a message in the log and writes it to RhinoApp.WriteLine.
    /// </summary>
    public static void Write(string message)
    {
      if (!g_enabled || string.IsNullOrEmpty(message))
        return;

      // Normalizing CRLF first keeps a stray carriage return off the end of each line. The first
      // line is the entry's title and the rest are tab-separated label/value details.
      var lines = message.Replace("\r\n", "\n").Split('\n');
      // Alignment runs outside the lock, because it touches only this message's lines.
      var details = AlignDetails(lines);

      // The lock keeps the timestamp line and its detail lines of one entry together in the log
      // when writes come from more than one thread.
      lock (g_lock)
      {
        g_log.Append(DateTime.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture))
             .Append("  ")
             .AppendLine(lines[0]);

        foreach (var detail in details)
          g_log.Append(g_detail_indent).AppendLine(detail);
      }

      // The command line gets the same title and details, with a shorter indent and no timestamp.
      RhinoApp.WriteLine($"Print log: {lines[0]}");
      foreach (var detail in details)
        RhinoApp.WriteLine($"    {detail}");
    }

    /// <summary>
    /// Files an exception and remembers it so that OnExceptionReport can recognize a
    /// report for the same exception that arrives later.
    /// </summary>
    public static void WriteException(Exception ex)
    {
      if (!g_enabled || ex == null)
        return;

      // Remembered before writing, so that the report HostUtils may raise for this same exception
      // is skipped in OnExceptionReport rather than logged twice.
      g_last_exception = ex;
      Write($"Error: exception\nMessage\t{ex.Message}\n{ex}");
    }

    public static void BeginPrint()
    {
      Write("Print dialog opened");
    }

    /// <summary>
    /// Records which of the dialog's buttons the user chose.
    /// </summary>
    public static void WriteDialogClosed(Result result)
    {
      string button;
      switch (result)
      {
        case Result.Success: button = "Print"; break;
        case Result.Cancel: button = "Cancel"; break;
        case Result.Nothing: button = "Close"; break;
        default: button = result.ToString(); break;
      }

      Write($"Print dialog closed\nButton\t{button}");
    }

    /// <summary>
    /// Records the selected printer's settings and the view capture settings of each page,
    /// and keeps a snapshot of what the Print dialog itself shows: paper size, orientation,
    /// resolution, copies, scale, margins and visibility options.
    ///
    /// Each call overwrites the snapshot.
    /// </summary>
    public static void WriteDialogState(IList<PrintFileOptions> pages)
    {
      if (!g_enabled)
        return;

      try
      {
        var vm = PrintInterfaceTable.ViewModel;
        var printer = vm?.SelectedPrinter;

        if (printer == null)
        {
          Write("Error: no printer selected in the Print dialog");
          return;
        }

        var destination = printer.IsRhinoPdf ? "Rhino PDF" :
                          printer.IsImagePrinter ? "image file" :
                          "printer";
        var size = printer.SelectedPageSize;

        var sb = new StringBuilder("Print settings");
        sb.Append($"\nPrinter\t{printer.Name}");
        sb.Append($"\nDestination type\t{destination}");
        sb.Append($"\nPaper\t{size?.Name}");
        sb.Append(FormattableString.Invariant($"\nPaper width\t{size?.WidthMm:0.#} mm"));
        sb.Append(FormattableString.Invariant($"\nPaper height\t{size?.HeightMm:0.#} mm"));
        sb.Append($"\nOrientation\t{Orientation(vm.Portrait)}");
        sb.Append($"\nPrinter orientation\t{Orientation(printer.IsPortraitOrientation)}");
        sb.Append(FormattableString.Invariant($"\nResolution\t{printer.Dpi:0} dpi"));
        sb.Append(FormattableString.Invariant($"\nCopies\t{vm.Copies}"));
        sb.Append($"\nOutput\t{(vm.VectorOutput ? "vector" : "raster")}");
        sb.Append($"\nMultiple layouts\t{(vm.MultipleLayouts ? "yes" : "no")}");

        Write(sb.ToString());

        if (pages != null)
        {
          for (int i = 0; i < pages.Count; i++)
            Write(Describe(i + 1, pages[i]?.Vcs));
        }

        // The dialog state is kept as a snapshot and shown on its own page of the log.
        var dialog = DescribeDialog(vm, printer);

        lock (g_lock)
          g_settings = dialog;
      }
      catch (Exception ex)
      {
        Write($"Error: could not read the Print dialog settings\nMessage\t{ex.Message}");
      }
    }

    /// <summary>
    /// Ends the log and shows it, then discards it.
    /// 
    /// Does nothing while logging is off.
    /// </summary>
    public static void EndPrint()
    {
      if (!g_enabled)
        return;

      // A failure while showing the log is reported on the command line, and the log is cleared
      // afterwards either way.
      try
      {
        ShowLog();
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine($"Print log: could not show the log: {ex.Message}");
      }

      Clear();
    }

    static string Orientation(bool portrait) => portrait ? "portrait" : "landscape";

    /// <summary>
    /// Describes the view capture settings of one printed page, with sizes in millimeters.
    /// </summary>
    static string Describe(int number, ViewCaptureSettings settings)
    {
      // A page without capture settings still produces an entry, so the page numbering in the log
      // stays continuous.
      if (settings == null)
        return FormattableString.Invariant($"Error: page {number} has no view capture settings");

      settings.GetMargins(UnitSystem.Millimeters, out double left, out double top, out double right, out double bottom);
      double dpi = settings.Resolution;

      // A value that cannot be converted to millimeters is reported as such rather than as
      // a size.
      string Millimeters(int dots) => dpi > 0
        ? (dots * 25.4 / dpi).ToString("0.#", CultureInfo.InvariantCulture) + " mm"
        : "unknown";

      // Any mapping other than Extents or Window is reported as the view.
      string area = settings.ViewArea switch
      {
        ViewCaptureSettings.ViewAreaMapping.Extents => "extents",
        ViewCaptureSettings.ViewAreaMapping.Window => "window",
        _ => "view",
      };

      var media_size = settings.MediaSize;
      var crop = settings.CropRectangle;

      var sb = new StringBuilder(FormattableString.Invariant($"Page {number}"));
      sb.Append($"\nValid\t{(settings.IsValid ? "yes" : "no")}");
      sb.Append($"\nViewport\t{settings.GetViewport()?.Name ?? "not found"}");

      // Which area the page captured, and its paper size.
      sb.Append($"\nArea\t{area}");
      sb.Append($"\nPaper width\t{Millimeters(media_size.Width)}");
      sb.Append($"\nPaper height\t{Millimeters(media_size.Height)}");
      sb.Append($"\nPrintable width\t{Millimeters(crop.Width)}");
      sb.Append($"\nPrintable height\t{Millimeters(crop.Height)}");

      // Margins come back from GetMargins already in millimeters and need no resolution.
      sb.Append(FormattableString.Invariant($"\nLeft margin\t{left:0.#} mm"));
      sb.Append(FormattableString.Invariant($"\nTop margin\t{top:0.#} mm"));
      sb.Append(FormattableString.Invariant($"\nRight margin\t{right:0.#} mm"));
      sb.Append(FormattableString.Invariant($"\nBottom margin\t{bottom:0.#} mm"));
      sb.Append(FormattableString.Invariant($"\nResolution\t{dpi:0} dpi"));
      sb.Append($"\nOutput\t{(settings.RasterMode ? "raster" : "vector")}");

      return sb.ToString();
    }

    // Every value the Print dialog shows, grouped by the dialog's sections.
    static string DescribeDialog(PrintOptionsViewModel vm, PrinterDefinition printer)
    {
      var lines = new List<string> { "Print dialog settings" };

      // The list is passed by ref only to match these local helpers' signatures; the helpers add
      // to the same list either way.
      static void Section(string name, ref List<string> lines)
      {
        // The blank line before each section heading is kept as is by AlignDetails, because a line
        // without a tab is passed through unchanged.
        lines.Add(string.Empty);
        lines.Add(name);
      }

      static void Row(string label, string value, ref List<string> lines)
      {
        // The two-space indent sets rows apart from section headings. The label width is measured
        // with the indent included, so the values still line up.
        lines.Add($"  {label}\t{value}");
      }

      Section("Destination", ref lines);
      Row("Printer", printer.Name, ref lines);

      // Image printers take a pixel or unit size and their own resolution instead of a paper size,
      // so the paper rows are replaced.
      if (printer.IsImagePrinter)
      {
        Row("Image size", $"{Number(vm.ImageWidth)} x {Number(vm.ImageHeight)} " +
          Pick(vm.ImageUnitsSelectedIndex, "inches", "centimeters", "millimeters", "pixels"), ref lines);
        Row("Image resolution", $"{Number(vm.ImageResolution)} " +
          Pick(vm.ResolutionDotsSelectedIndex, "dots/inch", "dots/centimeter"), ref lines);
      }
      else
      {
        Row("Size", printer.SelectedPageSize?.Name, ref lines);
        if (vm.ShowCustomPaperSizeControls)
        {
          Row("Custom size", $"{Number(vm.CustomPaperWidthBinding)} x " +
            $"{Number(vm.CustomPaperHeightBinding)} " +
            Pick(vm.CustomPaperSizeUnitsSelectedIndex, "inches", "centimeters", "millimeters", "pixels"), ref lines);
        }
        if (printer.IsRhinoPdf)
          Row("Use layout page size", YesNo(vm.UseLayoutSizeForPdfPageSize), ref lines);
        if (printer.ShowResolutionControls)
          Row("Resolution", $"{Number(vm.Resolution)} " +
            Pick(vm.ResolutionDotsSelectedIndex, "dots/inch", "dots/centimeter"), ref lines);

        Row("Orientation", Orientation(vm.Portrait), ref lines);
        // The copies row appears only when the printer shows its hardware properties button.
        if (printer.ShowHardwarePropertiesButton)
          Row("Copies", vm.Copies.ToString(CultureInfo.InvariantCulture), ref lines);
        Row("Output type", vm.VectorOutput ? "vector" : "raster", ref lines);
      }

      Row("Output color", vm.PrintColor ? "print color" :
        vm.BlackAndWhite ? "black and white" : "display color", ref lines);

      Section("View and Output Scale", ref lines);
      if (vm.MultipleLayouts)
      {
        Row("Multiple layouts", "yes", ref lines);
        Row("Layouts", string.Join(", ", vm.PageViewItems.Where(p => p.Checked).Select(p => p.PageName)), ref lines);
      }
      else
      {
        // ElementAtOrDefault keeps an out-of-range selected index from throwing; the row value is
        // then empty.
        Row("View", vm.ViewAndLayoutNames.ElementAtOrDefault(vm.SelectedViewIndex)?.Text, ref lines);
        Row("Area", vm.Window ? "window" : vm.Extents ? "extents" : "view", ref lines);
      }

      // ElementAtOrDefault on this list returns a default entry when the index is out of range,
      // and its Value is what appears in the row.
      Row("Scale", vm.PlotScaleList.ElementAtOrDefault(vm.PlotScaleSelectedIndex).Value, ref lines);
      Row("On paper", $"{Number(vm.OnPaperValue)} {vm.OnPaperUnits}", ref lines);
      Row("In model", $"{Number(vm.InModelValue)} {vm.InModelUnits}", ref lines);

      Section("Margins and Position", ref lines);
      // Each name matches the position of an item in the dialog's margins list. Reordering these
      // arguments relabels the logged value.
      Row("Margins", Pick(vm.MarginsListSelectedIndex, "margins", "top, left, width, height",
        "top, right, width, height", "bottom, left, width, height",
        "bottom, right, width, height", "centered, width, height"), ref lines);
      Row("Margin units", Pick(vm.MarginUnitsSelectedIndex, "inches", "centimeters", "millimeters", "pixels"), ref lines);

      // Only the margins that the selected margins-list item exposes.
      if (vm.MarginTopValueVisible) Row("Top", Number(vm.MarginTopBinding), ref lines);
      if (vm.MarginLeftValueVisible) Row("Left", Number(vm.MarginLeftBinding), ref lines);
      if (vm.MarginRightValueVisible) Row("Right", Number(vm.MarginRightBinding), ref lines);
      if (vm.MarginBottomValueVisible) Row("Bottom", Number(vm.MarginBottomBinding), ref lines);
      if (vm.MarginWidthValueVisible) Row("Width", Number(vm.MarginWidthBinding), ref lines);
      if (vm.MarginHeightValueVisible) Row("Height", Number(vm.MarginHeightBinding), ref lines);

      Row("Centered", YesNo(vm.CenteredCheckBox), ref lines);
      if (!vm.CenteredCheckBox)
      {
        // This unit list has only three entries. A fourth index would be logged as its number.
        string unit = Pick(vm.OffsetXyUnitSelectedIndex, "inches", "centimeters", "millimeters");
        Row("Offset from", Pick(vm.OffsetXyFromSelectedIndex, "lower left", "upper left", "lower right", "upper right"), ref lines);
        Row("Offset X", $"{Number(vm.OffsetX)} {unit}", ref lines);
        Row("Offset Y", $"{Number(vm.OffsetY)} {unit}", ref lines);
      }

      Section("Linetypes and Line Widths", ref lines);
      Row("Linetype", vm.MatchPatternDefinition ? "match pattern definition" : "match viewport display", ref lines);
      Row("Linetype units", Pick(vm.LinetypeUnitSourceSelectedIndex, "page lengths", "model lengths"), ref lines);
      Row("Scale by", Number(vm.WireThickenessScale), ref lines);
      string line_width = vm.DefaultLineWidth.ElementAtOrDefault(vm.DefaultLineWidthSelectedIndex).Key;
      Row("Default line width", vm.DefaultLineWidthHasUnit ? $"{line_width} mm" : line_width, ref lines);
      Row("Apply display mode scales", YesNo(vm.ApplyDisplayModeWidthScales), ref lines);
      Row("Point objects", $"{Number(vm.PointObjects)} mm", ref lines);
      Row("Arrowhead size", $"{Number(vm.ArrowHeadSize)} mm", ref lines);
      Row("Text dot scale", Number(vm.TextDotScale), ref lines);

      Section("Visibility", ref lines);
      Row("Background color", YesNo(vm.BackgroundColor), ref lines);
      Row("Background bitmap", YesNo(vm.BackgroundBitmap), ref lines);
      Row("Wallpaper", YesNo(vm.Wallpaper), ref lines);
      Row("Lights", YesNo(vm.Lights), ref lines);
      Row("Clipping planes", YesNo(vm.ClippingPlanes), ref lines);
      Row("Only selected objects", YesNo(vm.OnlySelectedObjects), ref lines);
      Row("Locked objects", YesNo(vm.LockedObjects), ref lines);
      Row("Grid", YesNo(vm.Grid), ref lines);
      Row("Grid axes", YesNo(vm.GridAxes), ref lines);
      Row("Margins", YesNo(vm.Margins), ref lines);
      Row("Notes", Pick(vm.NotesTextOptionsSelectedIndex, "none", "top", "bottom"), ref lines);
      Row("Filename", Pick(vm.FilenameTextOptionsSelectedIndex, "none", "top", "bottom"), ref lines);

      if (printer.IsThirdPartyPrinter)
      {
        Section("Printer Details", ref lines);
        Row("Type", printer.Name, ref lines);
        Row("Paper type", printer.SelectedPageDescription, ref lines);
        Row("Printable area", printer.PrintableAreaDescription, ref lines);
        Row("Scale X", Number(printer.ScaleX), ref lines);
        Row("Scale Y", Number(printer.ScaleY), ref lines);
      }

      // The heading is written on its own line because AlignDetails leaves out the first line.
      var sb = new StringBuilder(lines[0]).AppendLine();
      foreach (var detail in AlignDetails(lines.ToArray()))
        sb.AppendLine(detail);

      return sb.ToString();
    }

    static string Number(double value) => value.ToString("0.###", CultureInfo.InvariantCulture);
    static string YesNo(bool value) => value ? "yes" : "no";

    /// <summary>
    /// Names a pick-list index, falling back to the number when it is out of range.
    /// </summary>
    static string Pick(int index, params string[] names)
    {
      // Out-of-range indices, including -1 for no selection, are logged as the number. For
      // example, Pick(5, "a", "b") gives "5".
      return index >= 0 && index < names.Length
        ? names[index]
        : index.ToString(CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// Lines up the tab-separated labels and values of every line after the first.
    ///
    /// The first line is not part of the result.
    /// </summary>
    static List<string> AlignDetails(string[] lines)
    {
      // IndexOf returns -1 for a line without a tab, so such lines never widen the label column.
      // When no line has a tab, the width stays 0.
      int label_width = 0;
      for (int i = 1; i < lines.Length; i++)
        label_width = Math.Max(label_width, lines[i].IndexOf('\t'));

      var aligned = new List<string>();
      for (int i = 1; i < lines.Length; i++)
      {
        int tab = lines[i].IndexOf('\t');
        // A tab at position 0 means there is no label, so the line is kept as is rather than
        // padded. For example, with a width of 6, "Copies\t2" becomes "Copies  2" and "Paper\tA4"
        // becomes "Paper   A4".
        aligned.Add(tab <= 0 ? lines[i]
          : lines[i].Substring(0, tab).PadRight(label_width) + "  " + lines[i].Substring(tab + 1));
      }

      return aligned;
    }

    public static void Clear()
    {
      lock (g_lock)
      {
        g_log.Clear();
        g_settings = null;
      }

      // Set outside the lock, as it is in WriteException.
      g_last_exception = null;
    }

    static void OnNativeMessage(object sender, NamedParametersEventArgs args)
    {
      if (args.TryGetString("message", out var message))
        Write(message);
    }

    static void OnExceptionReport(string source, Exception ex)
    {
      // Reports for the exception that WriteException last filed are skipped, because it is
      // already in the log.
      if (ex == null || ex == g_last_exception)
        return;

      Write($"Error: exception\nSource\t{source}\nMessage\t{ex.Message}\n{ex}");
    }

    static void ShowLog()
    {
      string content;
      string settings;
      // The log and snapshot are copied under the lock, so the dialog works on a stable copy while
      // other threads keep writing.
      lock (g_lock)
      {
        content = g_log.ToString();
        settings = g_settings;
      }

      // When nothing was logged, no window is shown.
      if (string.IsNullOrEmpty(content))
        return;

      var system_info = SystemInformation();
      var system_header = SystemInformationHeader(system_info);
      // The events page begins with the app and system header, so a copy of that page alone still
      // identifies where it came from.
      var text = system_header + Environment.NewLine + content;

      var tabs = new TabControl();
      var page_texts = new List<string>();

      void AddTab(string title, string page_text)
      {
        tabs.Pages.Add(new TabPage { Text = title, Content = LogTextArea(page_text) });
        page_texts.Add(page_text);
      }

      AddTab(LOC.STR("Events"), text);

      // The settings are the dialog state that the events were logged against.
      if (!string.IsNullOrEmpty(settings))
        AddTab(Localization.LocalizeString("Settings", 2954), system_header + Environment.NewLine + settings);

      AddTab(LOC.STR("System Info"), system_info);

      // Only the visible page is copied, so that only the tabs carrying a given kind of
      // information end up in a bug report.
      var copy_button = new Button { Text = Localization.LocalizeString("Copy", 4027) };
      // page_texts is filled in the same order as the tabs, so the selected tab index finds its
      // own text. With no tab selected, the events page is copied.
      copy_button.Click += (sender, e) => new Clipboard().Text =
        tabs.SelectedIndex >= 0 ? page_texts[tabs.SelectedIndex] : text;

      Button save_button = new Button { Text = Localization.LocalizeString("Save As...", 1632) };
      save_button.Click += (sender, e) =>
      {
        var dialog = new SaveFileDialog();
        dialog.Filters.Add(new FileFilter(LOC.STR("Text Files"), ".txt"));
        dialog.FileName = "RhinoPrintLog.txt";

        if (dialog.ShowDialog(save_button) != DialogResult.Ok)
          return;

        try
        {
          // The events page, with the settings and system information appended.
          var file = new StringBuilder(text);
          if (!string.IsNullOrEmpty(settings))
            file.AppendLine().Append(settings);
          file.AppendLine().AppendLine("System information").Append(system_info);

          System.IO.File.WriteAllText(dialog.FileName, file.ToString());
        }
        catch (Exception ex)
        {
          RhinoApp.WriteLine($"Print log: could not save the log: {ex.Message}");
        }
      };

      var dlg = new CommandDialog
      {
        Title = LOC.STR("Print log"),
        Content = tabs,
        ButtonOptions = new TableLayout(new TableRow(copy_button, save_button)) { Spacing = new Size(5, 5) },
        Buttons = CommandDialog.ShowButtons.Single,
        Resizable = true,
        SavePosition = false,
        MinimumSize = new Size(500, 300),
        Size = new Size(900, 550),
      };
      dlg.ShowModal(RhinoEtoApp.MainWindow);
    }

    static string SystemInformation()
    {
      // StringHolder wraps a native string and is disposed here to release it after the text is
      // copied out.
      using (var sh = new StringHolder())
      {
        UnsafeNativeMethods.CRhinoApp_GetSystemInformation(sh.NonConstPointer());
        // Native line endings are normalized to the platform's newline, so the paragraph split in
        // SystemInformationHeader finds its breaks.
        return (sh.ToString() ?? string.Empty)
          .Replace("\r\n", "\n")
          .Replace("\n", Environment.NewLine);
      }
    }

    // First two paragraphs of the system information, which identify the app and the
    // operating system that the log was produced on.
    static string SystemInformationHeader(string systemInformation)
    {
      string paragraph_break = Environment.NewLine + Environment.NewLine;
      // A limit of 3 keeps everything after the second break in the third piece, so only the first
      // two paragraphs are joined back. Text with no break at all is returned whole.
      var paragraphs = systemInformation.Split(new[] { paragraph_break }, 3, System.StringSplitOptions.None);
      return string.Join(paragraph_break, paragraphs.Take(2)) + Environment.NewLine;
    }

    static TextArea LogTextArea(string text) => new TextArea
    {
      Text = text,
      ReadOnly = true,
      Wrap = false,
      Font = Eto.Drawing.Fonts.Monospace(SystemFonts.Default().Size),
    };
  }
}
