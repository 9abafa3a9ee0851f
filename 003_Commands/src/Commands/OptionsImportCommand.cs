/*
 * Implements the OptionsImport command, which reads a saved options file and applies the option
 * sections the user picks. RunCommand gets a file name from a dialog or the command line. It
 * unpacks .rhsettings archives through HandleSettingsFile and checks the file header with a native
 * call, falling back to display-mode import. It then collects one flag per section, either from
 * OptionsImportDialog or from command-line toggles, and passes the indices of the chosen sections
 * to the native importer. The three section-name switches line up by enum value, so a section
 * added to one has to be added to all three.
 */
#pragma warning disable CA1416 // Validate platform compatibility

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;

namespace Commands.Commands
{
  /// <summary>
  /// RunCommand works in two modes. Interactive runs use file and section dialogs; scripted runs
  /// read the same choices from command-line prompts and toggles.
  /// </summary>
  public class OptionsImportCommand : Rhino.Commands.Command
  {
    const string WindowsLegacyFileName = "legacy.ini";
    const string MacLegacyFileName = "legacy.plist";

    public override string EnglishName => LOC.COMMANDNAME("OptionsImport");

    /// <summary>
    /// The filter lists the current platform's legacy extension and the .rhsettings archive
    /// extension together.
    /// </summary>
    public static string FileDescription => string.Format(Localization.LocalizeString("Options File (*{0};*{1})", 2525), FileExtension, ".rhsettings");

    public static string FileExtension
    {
      get
      {
        if (!HostUtils.RunningOnOSX)
          return Localization.LocalizeString(".ini", 1724);
        return Localization.LocalizeString(".plist", 1723);
      }
    }

    /// <summary>
    /// Gives the legacy file name used by the other platform: legacy.plist on Windows and
    /// legacy.ini on macOS.
    /// </summary>
    static string ForeignLegacyFileName
    {
      get
      {
        if (!HostUtils.RunningOnOSX)
          return MacLegacyFileName;

        return WindowsLegacyFileName;
      }
    }

    /// <summary>
    /// Used only to choose the error message. For example, on Windows this gives ".plist", so a
    /// rejected .plist file gets the cross-platform message.
    /// </summary>
    static string ForeignLegacyExtension => Path.GetExtension(ForeignLegacyFileName);

    static string CROSS_PLATFORM_ERROR => Localization.LocalizeString("This file cannot be imported with OptionsImport as it was exported on a different operating system. Use OptionsMigrate to import settings from different operating systems.", 1116);

    /// <summary>
    /// Gives the long localized label shown beside each checkbox in the import dialog. Values
    /// outside the listed cases give null.
    /// </summary>
    public static string LongSectionName(ImportOptionsSections section) =>
      section switch
      {
        (ImportOptionsSections)0 => Localization.LocalizeString("Advanced Display", 1725),
        (ImportOptionsSections)1 => Localization.LocalizeString("Aliases", 1727),
        (ImportOptionsSections)2 => Localization.LocalizeString("Appearance", 1728),
        (ImportOptionsSections)3 => Localization.LocalizeString("Choose One Object", 1729),
        (ImportOptionsSections)4 => Localization.LocalizeString("Control Point Context Menu", 1730),
        (ImportOptionsSections)5 => Localization.LocalizeString("Cursor Tooltip", 1731),
        (ImportOptionsSections)6 => Localization.LocalizeString("Display", 1732),
        (ImportOptionsSections)7 => Localization.LocalizeString("File", 1733),
        (ImportOptionsSections)8 => Localization.LocalizeString("General", 1734),
        (ImportOptionsSections)9 => Localization.LocalizeString("Grid", 1735),
        (ImportOptionsSections)10 => Localization.LocalizeString("Modeling Aids", 1736),
        (ImportOptionsSections)11 => Localization.LocalizeString("Mouse", 1737),
        (ImportOptionsSections)12 => Localization.LocalizeString("Never Repeat Commands", 1945),
        (ImportOptionsSections)13 => Localization.LocalizeString("Object Context Menu", 1738),
        (ImportOptionsSections)14 => Localization.LocalizeString("Search Paths", 1739),
        (ImportOptionsSections)15 => Localization.LocalizeString("Shortcut Keys", 1740),
        (ImportOptionsSections)16 => Localization.LocalizeString("SmartTrack", 1741),
        (ImportOptionsSections)17 => Localization.LocalizeString("View", 1742),
        (ImportOptionsSections)18 => Localization.LocalizeString("Viewport Context Menu", 1743),
        (ImportOptionsSections)19 => Localization.LocalizeString("Tool palettes", 958),
        _ => null,
      };

    /// <summary>
    /// Gives the localized command-line option name for each section. EnglishSectionName gives the
    /// matching English name, and the two are paired when the toggles are built.
    /// </summary>
    public static string ShortSectionName(ImportOptionsSections section) =>
      section switch
      {
        (ImportOptionsSections)0 => Localization.LocalizeString("AdvDisplay", 1744),
        (ImportOptionsSections)1 => Localization.LocalizeString("Aliases", 1745),
        (ImportOptionsSections)2 => Localization.LocalizeString("Appearance", 1746),
        (ImportOptionsSections)3 => Localization.LocalizeString("ChooseOneObject", 1747),
        (ImportOptionsSections)4 => Localization.LocalizeString("CPMenu", 1860),
        (ImportOptionsSections)5 => Localization.LocalizeString("CursorTooltip", 1861),
        (ImportOptionsSections)6 => Localization.LocalizeString("Display", 1862),
        (ImportOptionsSections)7 => Localization.LocalizeString("File", 1863),
        (ImportOptionsSections)8 => Localization.LocalizeString("General", 1864),
        (ImportOptionsSections)9 => Localization.LocalizeString("Grid", 1865),
        (ImportOptionsSections)10 => Localization.LocalizeString("ModelingAids", 1866),
        (ImportOptionsSections)11 => Localization.LocalizeString("Mouse", 1867),
        (ImportOptionsSections)12 => Localization.LocalizeString("NeverRepeat", 1946),
        (ImportOptionsSections)13 => Localization.LocalizeString("ObjMenu", 1868),
        (ImportOptionsSections)14 => Localization.LocalizeString("SearchPaths", 1869),
        (ImportOptionsSections)15 => Localization.LocalizeString("Shortcuts", 1870),
        (ImportOptionsSections)16 => Localization.LocalizeString("SmartTrack", 1871),
        (ImportOptionsSections)17 => Localization.LocalizeString("View", 1872),
        (ImportOptionsSections)18 => Localization.LocalizeString("ViewMenu", 1873),
        (ImportOptionsSections)19 => Localization.LocalizeString("ToolPaletteSettings", 959),
        _ => null,
      };

    /// <summary>
    /// Gives the unlocalized option names, so scripts that use English option names work in any
    /// language. Values outside the listed cases give null.
    /// </summary>
    public static string EnglishSectionName(ImportOptionsSections section) =>
      section switch
      {
        (ImportOptionsSections)0 => "AdvDisplay",
        (ImportOptionsSections)1 => "Aliases",
        (ImportOptionsSections)2 => "Appearance",
        (ImportOptionsSections)3 => "ChooseOneObject",
        (ImportOptionsSections)4 => "CPMenu",
        (ImportOptionsSections)5 => "CursorTooltip",
        (ImportOptionsSections)6 => "Display",
        (ImportOptionsSections)7 => "File",
        (ImportOptionsSections)8 => "General",
        (ImportOptionsSections)9 => "Grid",
        (ImportOptionsSections)10 => "ModelingAids",
        (ImportOptionsSections)11 => "Mouse",
        (ImportOptionsSections)12 => "NeverRepeat",
        (ImportOptionsSections)13 => "ObjMenu",
        (ImportOptionsSections)14 => "SearchPaths",
        (ImportOptionsSections)15 => "Shortcuts",
        (ImportOptionsSections)16 => "SmartTrack",
        (ImportOptionsSections)17 => "View",
        (ImportOptionsSections)18 => "ViewMenu",
        (ImportOptionsSections)19 => "ToolPaletteSettings",
        _ => null,
      };

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string filename;
      bool import_all = false;
      // The mode decides both how the user is asked and the flag handed to the native header and
      // import calls.
      bool modal = mode == RunMode.Interactive;

      if (modal)
      {
        var dlg = new Eto.Forms.OpenFileDialog();
        dlg.Title = Localization.LocalizeString("Import", 1874);
        dlg.Filters.Add(new FileFilter(FileDescription, FileExtension, ".rhsettings"));
        if (dlg.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
          return Result.Cancel;
        // Trims surrounding spaces and quotes, so a pasted path like "C:\a b\x.ini" still
        // resolves.
        filename = dlg.FileName.Trim(' ', '"');
      }
      else
      {
        var import_all_option = new OptionToggle(false, Localization.LocalizeCommandOptionValue("No", 1886), Localization.LocalizeCommandOptionValue("Yes", 1887));
        var gs = new GetString();
        gs.SetCommandPrompt(Localization.LocalizeString("Options file name", 1875));
        gs.AddOptionToggle(Localization.LocalizeCommandOptionName("ImportAll", 1885), ref import_all_option);
        GetResult get_result;
        // Picking an option returns GetResult.Option and asks again. The loop keeps asking until a
        // string or some other result comes back.
        do
        {
          get_result = gs.Get();
        } while (get_result == GetResult.Option);
        if (get_result != GetResult.String)
          return Result.Cancel;
        filename = gs.StringResult().Trim(' ', '"');
        // ImportAll only matters in scripted mode. It skips the per-section prompt below.
        import_all = import_all_option.CurrentValue;
      }

      if (string.IsNullOrEmpty(filename))
        return Result.Nothing;

      // A name that is not an existing path is looked up with FindFile. Only a failed lookup ends
      // the command with the not-found message.
      if (!File.Exists(filename))
      {
        var fn = Rhino.ApplicationSettings.FileSettings.FindFile(filename);
        if (string.IsNullOrEmpty(fn))
        {
          ImportExportSettings.MigrationAssistantViewModel.FailureWithErrorMessage(new(), mode, Localization.LocalizeString("Specified file not found.", 1876));
          return Result.Failure;
        }
        else
        {
          filename = fn;
        }
      }

      if (filename.EndsWith(".rhsettings", StringComparison.OrdinalIgnoreCase))
      {
        // The archive is unpacked, and from here on filename points to the extracted legacy file
        // rather than the .rhsettings file.
        if (!HandleSettingsFile(filename, mode, out var newFilename))
          return Result.Failure;

        filename = newFilename;
      }

      // The wrappers only give the native header reader writable string buffers. Their contents
      // are not read here, and all of them are disposed once the check is done.
      using (var db = new StringWrapper())
      using (var app = new StringWrapper())
      using (var ver = new StringWrapper())
      using (var comment = new StringWrapper())
      using (var guid = new StringWrapper())
      {
        var settings_id = Guid.Empty;
        if (!UnsafeNativeMethods.OptionsManager_ImportHeader(
          filename,
          modal,
          db.NonConstPointer,
          app.NonConstPointer,
          ver.NonConstPointer,
          comment.NonConstPointer,
          guid.NonConstPointer,
          ref settings_id))
        {
          // Check if this is a valid display mode file
          if (DisplayModeDescription.ImportFromFile(filename, false) != Guid.Empty)
          {
            doc.Views.Redraw();
            return Result.Success;
          }

          var error =
            filename.EndsWith(ForeignLegacyExtension, StringComparison.OrdinalIgnoreCase) ?
            CROSS_PLATFORM_ERROR :
            Localization.LocalizeString("Specified file is not a valid options file.", 1877);
          ImportExportSettings.MigrationAssistantViewModel.FailureWithErrorMessage(new(), mode, error);
          return Result.Failure;
        }
      }

      // Holds one flag per section, indexed by enum value, all off by default.
      var sections = Enumerable.Repeat(false, (int) ImportOptionsSections.num_options_sections).ToList();

      if (modal)
      {
        var dlg = new OptionsImportDialog();
        var result = dlg.ShowModal(RhinoEtoApp.MainWindow);
        if (result != Result.Success)
          return result;
        sections.Clear();
        // The dialog's list has one entry per checkbox it built, so it can be shorter than
        // num_options_sections when a section was left out.
        sections.AddRange(dlg.GetSectionStatus);
      }
      else
      {
        if (import_all)
        {
          sections = Enumerable.Repeat(true, (int) ImportOptionsSections.num_options_sections).ToList();
        }
        else
        {
          var section_options = new List<OptionToggle>();
          for (int i = 0; i < sections.Count; i++)
          {
            // Builds a toggle for every section, even ones not offered below, so the indices here
            // match the indices in sections. A toggle that is never shown keeps its initial false.
            section_options.Add(new OptionToggle(sections[i], Localization.LocalizeCommandOptionValue("No", 1888), Localization.LocalizeCommandOptionValue("Yes", 1889)));
          }

          var gs = new GetString();
          gs.SetCommandPrompt(Localization.LocalizeString("Options to restore", 1879));
          gs.AcceptNothing(true);

          var sectionValues = Enum.GetValues(typeof(ImportOptionsSections));
          bool isMac = HostUtils.RunningOnOSX;

          for (int i = 0; i < sections.Count; i++)
          {
            // Assumes the enum values come back in the same order as the indices used for
            // sections.
            var section = (ImportOptionsSections)(sectionValues.GetValue(i)!);
            // Tool palette settings are only shown on Mac.
            if (!isMac && section == ImportOptionsSections.ToolPaletteSettings) 
              continue;
            var toggle = section_options[i];
            gs.AddOptionToggle(new LocalizeStringPair(EnglishSectionName(section), ShortSectionName(section)), ref toggle);
          }

          GetResult get_result;
          do
          {
            get_result = gs.Get();
          } while (get_result == GetResult.Option);

          // Only pressing Enter, which gives GetResult.Nothing, goes on to the import. Typing a
          // string or cancelling both end the command as cancelled.
          if (get_result != GetResult.Nothing)
            return Result.Cancel;

          for (int i = 0; i < sections.Count(); i++)
          {
            sections[i] = section_options[i].CurrentValue;
          }
        }
      }

      // Turns the flags into indices of the chosen sections. For example, flags [false, true,
      // false, true] become [1, 3], passed with a count of 2.
      var section_list = new List<int>();
      for (int i = 0; i < sections.Count(); i++)
      {
        if (sections[i])
          section_list.Add(i);
      }

      // If nothing was chosen, no import runs, but the command still reports success.
      if (section_list.Count > 0)
      {
        UnsafeNativeMethods.OptionsManager_Import(doc.RuntimeSerialNumber, filename, modal, section_list.ToArray(), section_list.Count);
        doc.Views.Redraw();
      }

      return Result.Success;
    }

    /// <summary>
    /// Extracts a .rhsettings archive into a shared rhs-temp folder under the temp path. On
    /// success, newFileName is set to the extracted legacy file for this platform. Every failure
    /// path returns the result of FailureWithErrorMessage, and RunCommand fails only when that
    /// result is false.
    /// </summary>
    internal bool HandleSettingsFile(string filename, RunMode mode, out string newFileName)
    {
      newFileName = string.Empty;
      var directory = Path.Combine(Path.GetTempPath(), "rhs-temp");
      Directory.CreateDirectory(directory);
      if (!ImportExportSettings.TransferSettingsUtilities.TryExtractRhsFileTo(directory, filename, string.Empty, out var copyErrors))
        return ImportExportSettings.MigrationAssistantViewModel.FailureWithErrorMessage(copyErrors, mode, Localization.LocalizeString("Could not read the settings file.", 1327));

      // The current platform's legacy file is checked first. Only if it is missing does the code
      // look for the other platform's file, to pick a clearer error.
      var expectedLegacyFilename = HostUtils.RunningOnOSX ? MacLegacyFileName : WindowsLegacyFileName;
      var legacyPath = Path.Combine(directory, expectedLegacyFilename);
      if (File.Exists(legacyPath))
      {
        newFileName = legacyPath;
        return true;
      }

      // Some settings files contain the opposite platform's legacy options file.
      var otherLegacyFilename = HostUtils.RunningOnOSX ? WindowsLegacyFileName : MacLegacyFileName;
      var otherLegacyPath = Path.Combine(directory, otherLegacyFilename);
      if (File.Exists(otherLegacyPath))
        return ImportExportSettings.MigrationAssistantViewModel.FailureWithErrorMessage(copyErrors, mode, CROSS_PLATFORM_ERROR);
      else
        return ImportExportSettings.MigrationAssistantViewModel.FailureWithErrorMessage(copyErrors, mode, Localization.LocalizeString("This settings file contains no legacy options.", 1328));
    }
  }

  /// <summary>
  /// Lists one checkbox per importable section. The OK button stays disabled until at least one box
  /// is checked.
  /// </summary>
  class OptionsImportDialog : Rhino.UI.Forms.CommandDialog
  {
    readonly List<TableCheckBox> m_checkboxes = new();

    public OptionsImportDialog()
    {
      Title = Localization.LocalizeString("Options Import", 1880);
      ShowHelpButton = false;

      var isMac = HostUtils.RunningOnOSX;

      foreach (ImportOptionsSections i in Enum.GetValues(typeof(ImportOptionsSections)))
      {
        // num_options_sections is a count marker, not a real section, so it gets no checkbox.
        if (i == ImportOptionsSections.num_options_sections)
          continue;
        if (!isMac && (i == ImportOptionsSections.ToolPaletteSettings))
          continue;

        var cb = new TableCheckBox
        {
          Tag = i,
          Text = OptionsImportCommand.LongSectionName(i),
          Checked = false,
          ThreeState = false
        };
        // Every state change, including those made by the Select All, Clear and Invert buttons,
        // runs through this handler and refreshes whether OK is enabled.
        cb.CheckedChanged += OnCheckedChanged;
        m_checkboxes.Add(cb);
      }

      // The main table
      var table = new TableLayout{Padding = new Padding(2), Spacing = new Size(2, 2)};
      foreach (var cb in m_checkboxes)
      {
        table.Rows.Add(cb);
      }

      var label = new Rhino.UI.Controls.LabelSeparator { Text = Localization.LocalizeString("Options to import", 1881) };

      // Select All, Clear, Invert
      var button_table = new TableLayout{Spacing = new Size(5, 5)};
      var select = new Button { Text = Localization.LocalizeString("Select All", 1882) };
      select.Click += OnSelectAllClick;
      var clear = new Button { Text = Localization.LocalizeString("Clear", 1883) };
      clear.Click += OnClearClick;
      var invert = new Button { Text = Localization.LocalizeString("Invert", 1884) };
      invert.Click += OnInvertClick;
      button_table.Rows.Add(new TableRow(null, select, clear, invert));

      // put it all together.
      var layout = new TableLayout{Padding = new Padding(10), Spacing = new Size(5, 5)};
      layout.Rows.Add(label);
      layout.Rows.Add(table);
      layout.Rows.Add(button_table);
      // Starts disabled because every box is created unchecked.
      DefaultButton.Enabled = false;
      Content = layout;
    }

    /// <summary>
    /// Gives one flag per checkbox in enum order, with an unset (null) state counted as false.
    /// RunCommand copies this list straight into its section flags.
    /// </summary>
    public IEnumerable<bool> GetSectionStatus
    {
      get
      {
        var list = new List<bool>();
        foreach (var cb in m_checkboxes)
        {
          list.Add(cb.Checked ?? false);
        }
        return list.ToArray();
      }
    }

    /// <summary>
    /// Enables the default button if any box is checked, and disables it only when every box is
    /// unchecked or null.
    /// </summary>
    void OnCheckedChanged(object sender, EventArgs e)
    {
      var enabled = false;
      foreach (var cb in m_checkboxes)
      {
        if (cb.Checked ?? false)
        {
          enabled = true;
          break;
        }
      }
      DefaultButton.Enabled = enabled;
    }

    void OnSelectAllClick(object sender, EventArgs e)
    {
      foreach (var cb in m_checkboxes)
      {
        cb.Checked = true;
      }
    }

    void OnClearClick(object sender, EventArgs e)
    {
      foreach (var cb in m_checkboxes)
      {
        cb.Checked = false;
      }
    }

    void OnInvertClick(object sender, EventArgs e)
    {
      foreach (var cb in m_checkboxes)
      {
        // A null state stays null, and only true and false are flipped.
        cb.Checked = cb.Checked == null ? null : !cb.Checked.Value;
      }
    }
  }

  /// <summary>
  /// Adds exclusive selection for non-primary clicks: the clicked box is checked and every other
  /// checkbox in the first cell of the parent table's rows is cleared. Primary clicks return early
  /// without calling the base handler.
  /// </summary>
  class TableCheckBox : CheckBox
  {
    protected override void OnMouseUp(MouseEventArgs e)
    {
      if (e.Buttons == MouseButtons.Primary)
        return;

      Checked = true;

      // handle mutually exclusive selection
      if (Parent is TableLayout tableLayout)
      {
        foreach (var row in tableLayout.Rows)
        {
          // Looks only at the first cell of each row, which is where the dialog places each
          // checkbox.
          var cell = row.Cells[0].Control;
          if (cell is CheckBox cb && cb != this)
            cb.Checked = false;
        }
      }

      base.OnMouseUp(e);
    }
  }
}
