using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.FileIO;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Rhino.Display;
using Rhino.Resources;
using Rhino.Resources.Assets;


namespace Commands.Commands.Layouts
{
  /// <summary>
  /// View model behind the layout export dialog and the scripted command; OnOkButtonClicked builds
  /// the headless document(s) and OnExportLayouts writes and then disposes them, so the two must be
  /// called in that order.
  /// </summary>
  class LayoutExportViewModel : ViewModel
  {
    public static readonly Icon CheckImage = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckmarkPng, new Size(16, 16));
    const string SeparateFilesSettingKey = "ExportLayoutSeparateFiles";

    bool m_sort_name_ascending;
    string m_search_string;
    bool m_separate_files;
    /// <summary>
    /// Source document whose page views are listed; GetLayoutsList reads its Views without a null
    /// check, so it must be non-null there.
    /// </summary>
    readonly RhinoDoc m_from_doc;
    /// <summary>
    /// Set only when a single combined document was built; disposed and cleared in OnExportLayouts'
    /// finally block.
    /// </summary>
    RhinoDoc m_to_doc;   // saved for the export step
    uint m_to_doc_sn;    // saved for the export step
    /// <summary>
    /// Sorting replaces this list with a new one, and filtering only touches LayoutCollection, so
    /// checked state survives both.
    /// </summary>
    List<LayoutExportObject> m_all_layouts = new List<LayoutExportObject>(); // holds all layouts so it's not affected by filters
    // headless documents built when "Save each layout separately" is enabled: (layoutName, runtimeSerialNumber)
    readonly List<(string LayoutName, uint RuntimeSerialNumber)> m_separate_docs = new List<(string, uint)>();

    public FilterCollection<LayoutExportObject> LayoutCollection { get; set; }

    public LayoutExportViewModel(RhinoDoc fromDoc)
    {
      m_from_doc = fromDoc;
      m_to_doc_sn = 0;
      // The separate files choice is restored from the last run, so the scripted option toggle
      // starts from it too.
      m_separate_files = RhinoAppSettings.GetBool(SeparateFilesSettingKey, false);
      LayoutCollection = new FilterCollection<LayoutExportObject>();
    }

    public void OnOkButtonClicked()
    {
      if (m_from_doc == null)
        return;

      // persist the last used setting for next time
      RhinoAppSettings.SetBool(SeparateFilesSettingKey, m_separate_files);

      // Reset before building so a cancelled or empty selection leaves neither export path armed;
      // OnExportLayouts then returns false.
      m_to_doc_sn = 0;
      m_separate_docs.Clear();

      // Reads the full list, not LayoutCollection, so layouts hidden by the search filter but
      // still checked are exported.
      var checked_layouts = m_all_layouts.Where(layout => layout != null && layout.Checked).ToList();
      if (!checked_layouts.Any())
      {
        RhinoApp.WriteLine(Localization.LocalizeString("No layouts are selected.", 4053));
        return;
      }

      // With exactly one checked layout the combined path is taken even when separate files is on,
      // so a single file gets the chosen name unchanged.
      if (SeparateFiles && checked_layouts.Count > 1)
      {
        // build a headless document for each selected layout; the output files are named
        // later from a single save dialog
        foreach (var layout in checked_layouts)
        {
          using (var layout_ids = new SimpleArrayGuid())
          {
            layout_ids.Append(layout.ViewId);
            // A zero serial number means no document was built; that layout is skipped silently
            // and no file is written for it.
            uint runtime_sn = UnsafeNativeMethods.RHC_ExportLayoutsToHeadless(
              m_from_doc.RuntimeSerialNumber, layout_ids.ConstPointer());
            if (runtime_sn != 0)
              m_separate_docs.Add((layout.LayoutName, runtime_sn));
          }
        }
        // m_to_doc_sn stays 0 here, which is how OnExportLayouts tells this path apart.
        return;
      }

      // single combined document (one selected layout, or "save each layout separately" off)
      using (var layout_ids = new SimpleArrayGuid())
      {
        foreach (var layout in checked_layouts)
          layout_ids.Append(layout.ViewId);
        if (layout_ids.Count > 0)
          m_to_doc_sn = UnsafeNativeMethods.RHC_ExportLayoutsToHeadless(
            m_from_doc.RuntimeSerialNumber, layout_ids.ConstPointer());

        // With a zero serial number this lookup is expected to give null, and OnExportLayouts then
        // returns false.
        m_to_doc = RhinoDoc.FromRuntimeSerialNumber(m_to_doc_sn);
      }
    }

    public bool SeparateFiles
    {
      get { return m_separate_files; }
      set { SetProperty(value, ref m_separate_files); }
    }

    public bool BatchMode { get; set; }

    /// <summary>
    /// Select the layouts named in a semicolon separated list, "All" (or empty) selects all the
    /// layouts.  Checks each layout and returns the names that did not match any layout.
    /// </summary>
    public List<string> ApplyLayoutNameSelection(string namesList)
    {
      var unknown = new List<string>();
      string names = (namesList ?? string.Empty).Trim();
      // Empty input and "All" both select every layout; for example "all" or "  " checks them all
      // and reports nothing unknown.
      bool select_all = names.Length == 0 || string.Equals(names, "All", StringComparison.OrdinalIgnoreCase);
      if (select_all)
      {
        foreach (var layout in m_all_layouts)
          layout.Checked = true;
        return unknown;
      }

      // Clear everything first so only named layouts end up checked; names match
      // case-insensitively and a name matching several layouts checks each.
      foreach (var layout in m_all_layouts)
        layout.Checked = false;
      // Blank entries from ";;" or a trailing ";" are dropped rather than reported as unknown.
      var requested = names.Split(';').Select(n => n.Trim()).Where(n => n.Length > 0);
      foreach (var name in requested)
      {
        bool found = false;
        foreach (var layout in m_all_layouts.Where(l => string.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase)))
        {
          layout.Checked = true;
          found = true;
        }
        if (!found)
          unknown.Add(name);
      }
      return unknown;
    }

    public bool SortNameAscending
    {
      get { return m_sort_name_ascending; }
      set
      {
        SetProperty(value, ref m_sort_name_ascending);
      }
    }

    public string SearchString
    {
      get { return m_search_string; }
      set
      {
        if (SetProperty(value, ref m_search_string))
          ApplySearchFilter();
      }
    }

    private void ApplySearchFilter()
    {
      // A whitespace-only search clears the filter instead of matching names that contain spaces.
      string lookFor = (m_search_string ?? string.Empty).Trim();
      if (string.IsNullOrEmpty(lookFor))
      {
        LayoutCollection.Filter = null;
        LayoutCollection.Refresh();
        return;
      }

      LayoutCollection.Filter = (LayoutExportObject o) =>
      {
        if (o == null)
          return false;
        string name = o.LayoutName ?? string.Empty;
        return name.IndexOf(lookFor, StringComparison.OrdinalIgnoreCase) >= 0;
      };
      LayoutCollection.Refresh();
    }

    /// <summary>
    /// Rebuilds the list from the document's page views, all checked by default; returns false when
    /// there are none, telling the user on the command line in batch mode or by message box
    /// otherwise.
    /// </summary>
    public bool GetLayoutsList()
    {
      m_all_layouts.Clear();

      foreach (var view in m_from_doc.Views)
      {
        if (view is RhinoPageView page)
        {
          LayoutExportObject layout = new LayoutExportObject()
          {
            Checked = true,
            LayoutName = page.PageName,
            ViewId = page.MainViewport.Id
          };
          m_all_layouts.Add(layout);
        }
      }

      // rebuild filtered view
      RebuildLayoutCollection();

      if (!m_all_layouts.Any())
      {
        string msg = Localization.LocalizeString("No layouts found.", 2843);
        if (this.BatchMode)
          RhinoApp.WriteLine(msg);
        else
          Dialogs.ShowMessage(msg, string.Empty, ShowMessageButton.OK, ShowMessageIcon.Information);
        return false;
      }
      return true;
    }

    /// <summary>
    /// Clears and reloads layouts in FilterCollection
    /// </summary>
    private void RebuildLayoutCollection()
    {
      LayoutCollection.Clear();
      foreach (var layout in m_all_layouts)
        LayoutCollection.Add(layout);
      LayoutCollection.Refresh();
    }

    /// <summary>
    /// Toggle alphabetical sorting (update LayoutCollection in place)
    /// </summary>
    public void ToggleSortByName()
    {
      // Only toggle when there is something to sort
      if (m_all_layouts.Count < 2)
        return;

      // The first toggle sorts ascending, since the flag starts false.
      SortNameAscending = !SortNameAscending;

      // This source list is small, so a one-off OrderBy is fine.
      m_all_layouts = SortNameAscending
        ? m_all_layouts.OrderBy(o => o?.LayoutName ?? string.Empty, StringComparer.OrdinalIgnoreCase).ToList()
        : m_all_layouts.OrderByDescending(o => o?.LayoutName ?? string.Empty, StringComparer.OrdinalIgnoreCase).ToList();

      RebuildLayoutCollection();
    }

    public bool OnExportLayouts()
    {
      if (m_separate_docs.Any())
        return OnExportLayoutsToSeparateFiles();

      // Both the serial number and the document must be set; a cancelled or failed build leaves
      // one missing.
      if (m_to_doc_sn == 0 || m_to_doc == null)
        return false;

      try
      {
        bool write_3dm_file = false;
        FileWriteOptions options = new FileWriteOptions();
        FileWriteOptions options_returned = new FileWriteOptions();
        options.CreateBackupFiles = Rhino.ApplicationSettings.FileSettings.CreateBackupFiles;
        options.CreateOtherBackupFiles = Rhino.ApplicationSettings.FileSettings.CreateOtherBackupFiles;
        options.BackupFileFolder = Rhino.ApplicationSettings.FileSettings.BackupFileFolder;
        options.SuppressDialogBoxes = this.BatchMode;
        // Needed because the document being written is headless and has no window of its own.
        options.AllowUserInterfaceWithHeadlessDocument = true;  // makes it possible to display the save dialog from a doc with no UI

        using (options)
        {
          using (options_returned)
          {
            IntPtr options_pointer = options.ConstPointer(true);
            IntPtr options_returned_pointer = options_returned.ConstPointer(true);
            // Shows the save dialog and writes the file in one step; false covers both a user
            // cancel and a failed write.
            write_3dm_file = UnsafeNativeMethods.RHC_GetWriteFileOptionsAndWrite2(m_to_doc_sn, options_pointer, options_returned_pointer);
            if (!write_3dm_file)
              return false; // silent user cancel - Commands expect RunMode.Interactive commands to handle all their messaging

            // If we are saving to a Rhino file the commandline text print depends on the version we saved
            string msg;
            if (options_returned.FileTypeIs3dm)
              msg = string.Format(Localization.LocalizeString("Layout successfully saved as Rhino {0} file {1}.", 4221), options_returned.Rhino3dmVersion, options_returned.GetFileName());
            else
              msg = string.Format(Localization.LocalizeString("Layout successfully saved as {0}.", 4222), options_returned.GetFileName());

            RhinoApp.WriteLine(msg);
          }
        }
        return write_3dm_file;
      }
      finally
      {
        // The headless document is always disposed, even on cancel or exception, so a second call
        // finds nothing to export.
        m_to_doc.Dispose();
        m_to_doc = null;
        m_to_doc_sn = 0;
      }
    }

    /// <summary>
    /// Exports each selected layout to its own file.  The output location is taken from one
    /// standard save dialog; each file is then named from that file name, the layout name, and the
    /// output file type.
    /// </summary>
    private bool OnExportLayoutsToSeparateFiles()
    {
      try
      {
        FileWriteOptions options = new FileWriteOptions();
        FileWriteOptions options_returned = new FileWriteOptions();
        options.CreateBackupFiles = Rhino.ApplicationSettings.FileSettings.CreateBackupFiles;
        options.CreateOtherBackupFiles = Rhino.ApplicationSettings.FileSettings.CreateOtherBackupFiles;
        options.BackupFileFolder = Rhino.ApplicationSettings.FileSettings.BackupFileFolder;
        options.SuppressDialogBoxes = this.BatchMode;
        options.AllowUserInterfaceWithHeadlessDocument = true;  // makes it possible to display the save dialog from a doc with no UI

        using (options)
        {
          using (options_returned)
          {
            IntPtr options_pointer = options.ConstPointer(true);
            IntPtr options_returned_pointer = options_returned.ConstPointer(true);

            // a single save dialog sets the output location and output file type; the file name
            // entered is used as the base name, and each layout gets a new name from it below
            uint first_sn = m_separate_docs[0].RuntimeSerialNumber;
            bool selected = UnsafeNativeMethods.RHC_RhinoWriteFilePathAndOptionsDialog(first_sn, options_pointer, options_returned_pointer);
            if (!selected)
              return false; // silent user cancel

            string base_path = options_returned.GetFileName();
            if (string.IsNullOrEmpty(base_path))
              return false;

            string folder = System.IO.Path.GetDirectoryName(base_path);
            string base_name = System.IO.Path.GetFileNameWithoutExtension(base_path);
            // The extension chosen in the dialog decides the file type of every output file.
            string extension = System.IO.Path.GetExtension(base_path);

            // one output file per layout, built from the file name, the layout name, and the
            // chosen file type; layout names are made safe for a file name
            var usedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var export_paths = new List<(string Path, uint RuntimeSerialNumber)>();
            foreach (var item in m_separate_docs)
            {
              // For example base "Plan.3dm" with layouts "A/B" and "A?B" gives "Plan_A_B.3dm" and
              // "Plan_A_B_2.3dm" once invalid characters are replaced.
              string targetPath = MakeUniqueFileName(folder, base_name + "_" + item.LayoutName, extension, usedNames);
              export_paths.Add((targetPath, item.RuntimeSerialNumber));
            }

            // confirm overwriting any existing files, once, rather than once per layout
            var existing_files = export_paths.Where(w => System.IO.File.Exists(w.Path)).Select(w => System.IO.Path.GetFileName(w.Path)).ToList();
            // In batch mode existing files are overwritten without asking.
            if (existing_files.Any() && !this.BatchMode)
            {
              string msg = string.Format(Localization.LocalizeString("The following files already exist and will be replaced:\n{0}\n\nContinue?", 4223), string.Join("\n", existing_files));
              if (ShowMessageResult.Yes != Dialogs.ShowMessage(msg, string.Empty, ShowMessageButton.YesNo, ShowMessageIcon.Warning))
                return false;
            }

            // write each layout document to the chosen file; suppress UI for all but the first file
            bool first_file = true;
            foreach (var item in export_paths)
            {
              string targetPath = item.Path;
              RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(item.RuntimeSerialNumber);
              if (doc == null)
                continue;
              // Only the first write may show option dialogs, so a file type with export options
              // asks once and the same options_returned settings are reused for the rest.
              options_returned.SuppressDialogBoxes = this.BatchMode || !first_file;
              options_returned.AllowUserInterfaceWithHeadlessDocument = first_file;
              first_file = false;
              if (doc.WriteFile(targetPath, options_returned))
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Layout successfully saved as {0}.", 4224), targetPath));
              else
              {
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Failed to save {0}.", 4225), targetPath));
                // Stops at the first failed write; files already written are kept, and the finally
                // block still disposes every document.
                return false;
              }
            }
            return true;
          }
        }
      }
      finally
      {
        // Every headless document is disposed on any exit, including cancel, so none outlive the
        // command.
        foreach (var item in m_separate_docs)
        {
          RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(item.RuntimeSerialNumber);
          if (doc != null)
            doc.Dispose();
        }
        m_separate_docs.Clear();
      }
    }

    /// <summary>
    /// Replaces invalid file name characters with '_' and appends _2, _3 and so on until the name
    /// is new among those in usedNames; the comparison ignores case.
    /// </summary>
    private static string MakeUniqueFileName(string directory, string baseName, string extension, HashSet<string> usedNames)
    {
      foreach (char c in System.IO.Path.GetInvalidFileNameChars())
        baseName = baseName.Replace(c, '_');
      string candidate = baseName;
      int count = 1;
      // HashSet.Add returns false for a name already taken, which moves on to the next suffix; the
      // first clash gets _2, never _1.
      while (!usedNames.Add(candidate))
      {
        count++;
        candidate = string.Format("{0}_{1}", baseName, count);
      }
      return System.IO.Path.Combine(directory ?? string.Empty, candidate + extension);
    }
  }

  /// <summary>
  /// Holds one row in the Layouts UI list
  /// </summary>
  class LayoutExportObject : ViewModel
  {
    bool m_checked;

    public bool Checked
    {
      get { return m_checked; }
      set
      {
        if (SetProperty(value, ref m_checked))
          RaisePropertyChanged(nameof(CheckIcon));
      }
    }

    public Guid ViewId { get; set; }
    public string LayoutName { get; set; }

    /// <summary>Images to display in the ui</summary>
    public Image CheckIcon => Checked ? LayoutExportViewModel.CheckImage : null;
  }
}
