/*
 * Drives the hatch pattern page of the document properties dialog. The constructor binds the copy,
 * import and reload commands and loads the document's local patterns into HatchCollection, which
 * the user then edits by copying, importing from files or a library, purging and deleting. New and
 * imported items carry the Import or NewHatchPattern flag until they exist in the document. On
 * Windows edits stay staged until OnApply, which moves recorded references to deleted patterns
 * onto the Solid pattern, deletes the patterns in DeletedItems, then adds or updates the remaining
 * items. On macOS the same writes happen immediately and OnApply does nothing; the reset lists
 * filled by ConfirmDeleteHatchItem carry references between these steps.
 */
using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;
using Rhino.UI.Forms;
using Rhino.Resources;
using Rhino.UI.ViewModels;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Windows.Input;

namespace Commands.UI.DocumentProperties
{
  partial class HatchViewModel : ViewModel
  {
    /// <summary>
    /// Wires the copy, import and reload commands to their methods, then loads the patterns of the
    /// given document.
    /// </summary>
    public HatchViewModel(RhinoDoc doc, OptionsDialogPage page)
    {
      Page = page;

      CopyCommand = new RelayCommand<object>(_ => { CopyButtonCommand(); });
      ImportCommand = new RelayCommand<object>(_ => { ImportButtonCommand(); });
      ReloadCommand = new RelayCommand<object>(_ => { ReloadButtonCommand(); });

      LoadHatchPatterns(doc);
    }

    OptionsDialogPage Page { get; }

    /// <summary>
    /// Resolved from the page on each access, so dialogs opened here are parented to the document
    /// properties window that currently shows the page.
    /// </summary>
    Eto.Forms.Window ParentWindow
    {
      get
      {
        return RhinoEtoApp.DocumentPropertiesWindowForPage(Page);
      }
    }

    /// <summary>
    /// Rebuilds HatchCollection from the document's non-deleted, non-reference patterns, sorted by
    /// name. With reset false, items from the previous collection whose names the document lacks,
    /// such as unapplied imports or copies, are added back after the document items. With reset
    /// true they are discarded. Afterwards the view is refiltered and LastSelectedIndex is
    /// restored.
    /// </summary>
    void LoadHatchPatternCollection(bool reset)
    {
      if (HatchCollection == null)
        HatchCollection = new ObservableCollection<HatchItem>();

      // Snapshot of the old items, taken before the collection is replaced below.
      var previous_hatch_pattern_collection = new ObservableCollection<HatchItem>();
      if (!reset && HatchCollection != null)
      {
        foreach (var old_hatch in HatchCollection)
        {
          previous_hatch_pattern_collection.Add(old_hatch);
        }
      }

      if (reset)
        HatchCollection.Clear();
      else
        HatchCollection = new ObservableCollection<HatchItem>();

      HatchGrid.LoadDefaultHatchPatterns(Document, reset);

      var new_hatch_patterns = Document.HatchPatterns.Where(c => !c.IsDeleted && !c.IsReference).Select(CreateHatchItem).ToList();

      if (new_hatch_patterns.Any())
      {
        foreach (var hatch_item in new_hatch_patterns.OrderBy(c => c.Name))
        {
          HatchCollection.Add(hatch_item);

          // A staged deletion whose pattern name matches a pattern the document still holds, and
          // which is not a new copy, is dropped from DeletedItems, so the reload cancels it.
          var system_hatch_pointed_to_by_non_system_hatch = DeletedItems.
            FirstOrDefault(c => c.HatchPattern.Name == hatch_item.HatchPattern.Name && !c.NewHatchPattern);

          if (!(system_hatch_pointed_to_by_non_system_hatch is null))
          {
            var index_to_remove = DeletedItems.IndexOf(system_hatch_pointed_to_by_non_system_hatch);
            DeletedItems.RemoveAt(index_to_remove);
          }
        }
      }

      // Old items are matched to reloaded ones by exact pattern name; only names not reloaded from
      // the document are kept.
      foreach (var hatch_item in previous_hatch_pattern_collection)
      {
        var existing_hatch = HatchCollection?.FirstOrDefault(c => c.HatchPattern.Name == hatch_item.HatchPattern.Name);

        if (existing_hatch is null)
          HatchCollection?.Add(hatch_item);
      }

      RaisePropertyChanged(nameof(HatchCollection));

      FilterHatchPatterns();

      // LastSelectedIndex may lie beyond the new view, in which case CurrentHatchPatternItem
      // resolves to null rather than throwing.
      if (FilteredCollection != null && FilteredCollection.Any())
        SelectedIndex = LastSelectedIndex;
    }

    /// <summary>
    /// True only on macOS, and only when the document's pattern table and HatchCollection differ in
    /// count.
    /// </summary>
    public bool NeedsUiRefresh()
    {
      if (!HostUtils.RunningOnOSX)
        return false;
      if (Document.HatchPatterns.Count == this.HatchCollection.Count)
        return false;
      return true;
    }

    HatchItem CreateHatchItem(HatchPattern hatchPattern) => CreateHatchItem(hatchPattern, false);
    /// <summary>
    /// Copies the pattern's name, index, line count, unit system and model-distance flag into a new
    /// item that keeps a reference to the pattern itself. The import argument marks items not yet
    /// in the document.
    /// </summary>
    public HatchItem CreateHatchItem(HatchPattern hatchPattern, bool import) => new HatchItem()
    {
      Name = hatchPattern.Name,
      HatchPattern = hatchPattern,
      HatchIndex = hatchPattern.Index,
      PatternLinesCount = hatchPattern.HatchLineCount,
      PatternUnitSystem = hatchPattern.PatternUnitSystem,
      AlwaysModelDistances = hatchPattern.AlwaysModelDistances,
      Import = import
    };

    public ICommand AddCommand { get; set; }
    public ICommand CopyCommand { get; set; }
    public ICommand DeleteCommand { get; set; }
    public ICommand ImportCommand { get; set; }
    public ICommand ReloadCommand { get; set; }

    /// <summary>
    /// Gathers deletable items already in the document that no active object's hatch or custom
    /// section style uses. They must also be unused by any local block definition's hatch, local
    /// layer's custom section style or local section style. Imports, copies and items whose
    /// CanDelete is false are never purged.
    /// </summary>
    public void PurgeUnusedHatches()
    {
      var unused_hatches = new List<HatchItem>();

      foreach (var hatch in this.HatchCollection)
      {
        if (hatch.Import || hatch.NewHatchPattern || !hatch.CanDelete)
          continue;

        var used = new ObjectEnumeratorSettings { ActiveObjects = true, DeletedObjects = false, ReferenceObjects = false };

        if (Document.Objects.GetObjectList(used).Any(c => c.Attributes.GetCustomSectionStyle()?.HatchIndex == hatch.HatchPattern.Index ||
        (c is HatchObject h && h.HatchGeometry.PatternIndex == hatch.HatchPattern.Index)))
          continue;
        if (Document.InstanceDefinitions.Any(def => !def.IsDeleted && !def.IsReference
          && def.GetObjects().Any(obj => obj is HatchObject h && h.HatchGeometry.PatternIndex == hatch.HatchPattern.Index)))
          continue;
        if (Document.Layers.Where(c => !c.IsDeleted && !c.IsReference).Any(c => c.GetCustomSectionStyle()?.HatchIndex == hatch.HatchIndex))
          continue;

        if (Document.SectionStyles.Where(c => !c.IsDeleted && !c.IsReference).Any(c => c.HatchIndex == hatch.HatchPattern.Index))
          continue;

        unused_hatches.Add(hatch);
      }

      var caption = Rhino.UI.Localization.LocalizeString("Purge Hatch Patterns", 3068);
      if (!unused_hatches.Any())
      {
        Dialogs.ShowMessage(Rhino.UI.Localization.LocalizeString("No unused hatch patterns to remove.", 3069), caption, ShowMessageButton.OK, ShowMessageIcon.Information);
        return;
      }

      // Singular and plural messages use separate localized strings; the done message below
      // follows the same rule.
      var confirm_message = unused_hatches.Count == 1 ?
        Rhino.UI.Localization.LocalizeString("Remove 1 unused hatch pattern?", 3070) :
        string.Format(Rhino.UI.Localization.LocalizeString("Remove {0} unused hatch patterns?", 3087), unused_hatches.Count);

      if (Dialogs.ShowMessage(confirm_message, caption, ShowMessageButton.YesNo, ShowMessageIcon.Question) != ShowMessageResult.Yes)
        return;

      // After a yes, macOS deletes the patterns from the document at once while Windows stages
      // them in DeletedItems for OnApply. Both platforms then drop them from the list and select
      // the first remaining item, or -1 when none is left.
      if (HostUtils.RunningOnOSX)
      {
        foreach (var hatch in unused_hatches)
          Document.HatchPatterns.Delete(hatch.HatchIndex, true);
      }
      else
      {
        DeletedItems.AddRange(unused_hatches);
      }

      foreach (var hatch in unused_hatches)
        HatchCollection.Remove(hatch);

      FilterHatchPatterns();
      SelectedIndex = FilteredCollection.Any() ? 0 : -1;
      RaisePropertyChanged(nameof(CurrentHatchPatternItem));

      var done_message = unused_hatches.Count == 1 ?
        Rhino.UI.Localization.LocalizeString("Purged 1 unused hatch pattern.", 3088) :
        string.Format(Rhino.UI.Localization.LocalizeString("Purged {0} unused hatch patterns.", 3089), unused_hatches.Count);

      Dialogs.ShowMessage(done_message, caption, ShowMessageButton.OK, ShowMessageIcon.Information);
    }

    /// <summary>
    /// Adds a new instance of a hatch pattern.
    /// Copies the definition of the selected hatch pattern
    /// with the same pattern line elements.
    /// Provides a unique name for the new hatch pattern.
    /// </summary>
    public HatchItem CopyButtonCommand()
    {
      if (CurrentHatchPatternItem == null)
        return null;
      if (Document == null)
        Document = RhinoDoc.ActiveDoc;

      var current_hatch_pattern = CurrentHatchPatternItem.HatchPattern;
      // A trailing space and digits are removed before numbering, so copying "Grid 03" starts from
      // "Grid" rather than producing "Grid 03 01".
      var base_name = new Regex(" \\d+$").Replace(current_hatch_pattern.Name, string.Empty);

      var i = 1;
      string next_hatch_pattern_name;
      // Takes the first two-digit suffix, starting at 01, whose name is free in both the working
      // list and the document, ignoring case. With "Grid 01" already present the copy becomes
      // "Grid 02", and numbers past 99 grow to three digits.
      while (true)
      {
        next_hatch_pattern_name = $"{base_name} {i:D2}";
        var name_match = StringComparison.InvariantCultureIgnoreCase;

        if (!HatchCollection.Any(c => string.Equals(c.Name, next_hatch_pattern_name, name_match)) &&
            !Document.HatchPatterns.Any(c => string.Equals(c.Name, next_hatch_pattern_name, name_match)))
          break;
        i++;
      }

      // The clone gets an empty Id, so CanDelete and CanRename treat it as a pattern not yet
      // stored in a document.
      var pattern_clone = new HatchPattern(current_hatch_pattern) { Name = next_hatch_pattern_name, Id = Guid.Empty };
      var new_hatch_pattern = CreateHatchItem(pattern_clone, true);
      new_hatch_pattern.NewHatchPattern = true;

      // On macOS the copy is added to the document at once inside an undo record, and its item is
      // re-pointed at the stored pattern with both flags cleared. Elsewhere the item stays flagged
      // until AddDocHatchPattern runs during OnApply.
      if (HostUtils.RunningOnOSX)
      {
        Document.UndoRecordingEnabled = true;
        using (var rhDoc = new RhinoDocUndoRecord(Document, Rhino.UI.Localization.LocalizeString("Copy Hatch Pattern", 3071)))
        {
          var index = Document.HatchPatterns.Add(pattern_clone);
          new_hatch_pattern.HatchIndex = index;
          new_hatch_pattern.HatchPattern = Document.HatchPatterns[index];
          new_hatch_pattern.Import = false;
          new_hatch_pattern.NewHatchPattern = false;
        }
      }

      HatchCollection.Add(new_hatch_pattern);

      FilterHatchPatterns();

      // The new item is looked up in the freshly sorted filtered view; if the current search text
      // hides it, IndexOf gives -1.
      SelectedIndex = FilteredCollection.IndexOf(new_hatch_pattern);

      return new_hatch_pattern;
    }

    /// <summary>
    /// Decides whether an item may be removed and records what must be reset. Unsaved imports and
    /// copies always pass, and a pattern missing at the item's index fails. Otherwise it collects
    /// normal, hidden and locked objects whose hatch or custom section style uses the pattern,
    /// local block definitions containing such hatches, and local layers and section styles. With
    /// no references it passes silently; otherwise it asks the user.
    /// </summary>
    public bool ConfirmDeleteHatchItem(HatchItem hatch_item)
    {
      if (hatch_item.Import || hatch_item.NewHatchPattern)
        return true;

      var hatch_pattern = Document.HatchPatterns.FirstOrDefault(c => c.Index == hatch_item.HatchIndex && !c.IsDeleted && !c.IsReference);
      if (hatch_pattern is null)
        return false;

      var hatch_pattern_index = hatch_item.HatchPattern.Index;
      var cur_objects_settings = new ObjectEnumeratorSettings
      {
        HiddenObjects = true,
        LockedObjects = true,
        NormalObjects = true,
        ActiveObjects = true,
        IncludeLights = false,
        IncludeGrips = false,
        IncludePhantoms = false,
        DeletedObjects = false
      };
      var cur_objects = Document.Objects.GetObjectList(cur_objects_settings)
        .Where(c => c.Attributes.GetCustomSectionStyle()?.HatchIndex == hatch_pattern_index || (c is HatchObject h && h.HatchGeometry.PatternIndex == hatch_pattern_index && !c.IsDeleted))
        .ToList();

      var instance_objects = Document.InstanceDefinitions.Where(def => !def.IsDeleted && !def.IsReference
        && def.GetObjects().OfType<HatchObject>().Any(h => h.HatchGeometry.PatternIndex == hatch_pattern_index)).ToList();

      var instance_layers = Document.Layers.Where(c => !c.IsDeleted && !c.IsReference).Where(c => c.GetCustomSectionStyle()?.HatchIndex == hatch_pattern_index).ToList();

      var instance_section_styles = Document.SectionStyles.Where(c => !c.IsDeleted && !c.IsReference).Where(c => c.HatchIndex == hatch_pattern_index).ToList();

      if (!cur_objects.Any() && !instance_objects.Any() && !instance_layers.Any() && !instance_section_styles.Any())
      {
        return true;
      }

      var msg = new List<string>();
      msg.Add(string.Format(Rhino.UI.Localization.LocalizeString("Hatch pattern \"{0}\" is referenced by:", 3072), hatch_pattern.Name));
      msg.Add(string.Empty);
      if (cur_objects.Any())
      {
          msg.Add(" " + (cur_objects.Count == 1 ? Rhino.UI.Localization.LocalizeString("1 object.", 1561) : string.Format(Rhino.UI.Localization.LocalizeString("{0} objects.", 1829), cur_objects.Count)));
      }
      if (instance_objects.Any())
      {
        if (instance_objects.Count == 1)
        {
          msg.Add(" " + string.Format(Rhino.UI.Localization.LocalizeString("1 block definition \"{0}\".", 1834), instance_objects[0].Name));
        }
        else
        {
          msg.Add(" " + string.Format(Rhino.UI.Localization.LocalizeString("{0} block definitions.", 1835), instance_objects.Count));
        }
      }
      if (instance_layers.Any())
      {
        if (instance_layers.Count == 1)
        {
          msg.Add(" " + string.Format(Rhino.UI.Localization.LocalizeString("1 layer \"{0}\".", 1836), instance_layers[0].Name));
        }
        else
        {
          msg.Add(" " + string.Format(Rhino.UI.Localization.LocalizeString("{0} layers.", 1837), instance_layers.Count));
        }
      }
      if (instance_section_styles.Any())
      {
        if (instance_section_styles.Count == 1)
        {
          msg.Add($" {string.Format(Rhino.UI.Localization.LocalizeString("section style \"{0}\".", 3079), instance_section_styles[0].Name)}");
        }
        else
        {
          msg.Add(" " + string.Format(Rhino.UI.Localization.LocalizeString("{0} section styles.", 1838), instance_section_styles.Count));
        }
      }
      msg.Add(string.Empty);
      msg.Add(m_str_delete_hatch_pattern);

      // Declining leaves the reset lists untouched and refuses the deletion.
      if (Dialogs.ShowMessage(string.Join("\r\n", msg), string.Empty, ShowMessageButton.YesNo, ShowMessageIcon.Information) != ShowMessageResult.Yes)
        return false;

      // On confirmation, the references found are appended to lists created on first use. The
      // Reset methods consume these lists in OnApply before the pattern is deleted.
      if (cur_objects.Any())
      {
        ObjectsToResetHatchPattern ??= new List<RhinoObject>();
        ObjectsToResetHatchPattern.AddRange(cur_objects);
      }

      if (instance_objects.Any())
      {
        BlockDefinitionsToResetHatchPattern ??= new List<InstanceDefinition>();
        BlockDefinitionsToResetHatchPattern.AddRange(instance_objects);
      }

      if (instance_layers.Any())
      {
        LayersToResetHatchPattern ??= new List<Layer>();
        LayersToResetHatchPattern.AddRange(instance_layers);
      }

      if (instance_section_styles.Any())
      {
        SectionStylesToResetHatchPattern ??= new List<int>();
        SectionStylesToResetHatchPattern.AddRange(instance_section_styles.Select(c => c.Index));
      }

      return true;
    }

    /// <summary>
    /// Opens a hatch pattern file chooser where the user can
    /// load hatch pattern files from disk.
    /// </summary>
    public void ImportButtonCommand()
    {
      try
      {
        // Filter index 2 preselects the combined .pat and .3dm filter.
        var dlg = new Eto.Forms.OpenFileDialog
        {
          MultiSelect = true,
          Title = Rhino.UI.Localization.LocalizeString("Import Hatch Pattern", 1825),
          Filters =
        {
            new FileFilter{ Name = Rhino.UI.Localization.LocalizeString("Rhino 3D Models (*.3dm)", 1793), Extensions = new[]{ Rhino.UI.Localization.LocalizeString("*.3dm", 1794) } },
            new FileFilter{ Name = Rhino.UI.Localization.LocalizeString("Hatch Pattern Files (*.pat)", 1826), Extensions = new[]{ Rhino.UI.Localization.LocalizeString("*.pat", 1827) } },
            new FileFilter{ Name = Rhino.UI.Localization.LocalizeString("Supported Files (*.*)", 1798), Extensions = new[]{ Rhino.UI.Localization.LocalizeString("*.pat", 1828), Rhino.UI.Localization.LocalizeString("*.3dm", 1801) } }
          },
          CurrentFilterIndex = 2
        };

        var res = dlg.ShowDialog(ParentWindow);
        if (res != Eto.Forms.DialogResult.Ok)
          return;

        if (!dlg.Filenames.Any())
          return;

        // Only the primary selected file is checked for existence; each selected file is then read
        // in turn and their patterns pooled.
        if (!File.Exists(dlg.FileName))
          return;

        var read_hatch_patterns = new List<HatchPattern>();
        foreach (var filename in dlg.Filenames)
        {
          var patterns = HatchPattern.ReadFromFile(filename, true);
          if (patterns != null && patterns.Any())
            read_hatch_patterns.AddRange(patterns);
        }

        if (!read_hatch_patterns.Any())
        {
          var caption = string.Format(Rhino.UI.Localization.LocalizeString("Rhino {0} Hatch patterns", 1839), RhinoApp.Version.Major);
          Dialogs.ShowMessage(string.Format(Rhino.UI.Localization.LocalizeString("No hatch patterns found in \"{0}\"", 1859), dlg.FileName), caption, ShowMessageButton.OK, ShowMessageIcon.Warning);
          return;
        }

        // The user picks which of the patterns read to import; only checked ones are processed
        // below.
        var import_box = new HatchImportUi(read_hatch_patterns);

        if (import_box.ShowModal(this.ParentWindow) != Rhino.Commands.Result.Success)
          return;

        var new_hatch_items = new List<HatchItem>();
        var items_to_delete = new List<HatchItem>();
        // These flags remember the Yes to All and No to All answers for later name clashes.
        // Clashes are found by pattern name, ignoring case.
        var use_for_all = false;
        var skip_for_all = false;

        foreach (var hatch in import_box.HatchCollection)
        {
          if (hatch.Checked == false)
            continue;

          var new_hatch_item = CreateHatchItem(hatch.HatchPattern);

          var dlg_result = 0;
          var existing_hatch = HatchCollection.FirstOrDefault(c => string.Equals(c.HatchPattern.Name, hatch.HatchPattern.Name, StringComparison.InvariantCultureIgnoreCase));

          if (!use_for_all && HatchCollection.Any(c => string.Equals(c.HatchPattern.Name, hatch.HatchPattern.Name, StringComparison.InvariantCultureIgnoreCase)))
          {
            if (skip_for_all)
              continue;

            // Results are 0 Cancel, 1 Yes, 2 Yes to All, 3 No and 4 No to All. Cancel returns
            // before anything is added. No leaves dlg_result at 3, so the test below fails and the
            // pattern is skipped.
            dlg_result = ImportHatchNameConflictDialog(new_hatch_item, existing_hatch);
            if (dlg_result == 0)
              return; // Cancel
            if (dlg_result == 2)
              use_for_all = true; // Use For All
            if (dlg_result == 4)
            {
              skip_for_all = true; // Skip For All
              continue;
            }
          }
          // A clash with a non-system pattern is a replacement: the old item is removed and the
          // new one is added under the same name. At apply time AddDocHatchPattern finds that name
          // in the document and updates the existing pattern in place. A clash with a system
          // pattern is imported under a suffixed name instead.
          if (use_for_all || dlg_result == 1 || existing_hatch is null) // Yes
          {
            if (existing_hatch is not null && !existing_hatch.HatchPattern.IsSystemComponent)
            {
              new_hatch_items.Add(new_hatch_item);
              items_to_delete.Add(existing_hatch);
            }
            else
            {
              if (existing_hatch is not null)
              {
                var stringname = existing_hatch.Name;
                // The suffix starts at the count of names containing the existing name, plus one,
                // and rises until the name is unused. For example, "Solid" with "Solid" and
                // "Solid 02" present becomes "Solid 03".
                var index = HatchCollection.Count(c => c.Name.Contains(stringname)) + 1;
                var newname = stringname + " " + index.ToString().PadLeft(2, '0');
                while (HatchCollection.Any(c => string.Equals(c.Name, newname, StringComparison.InvariantCultureIgnoreCase)) ||
                       new_hatch_items.Any(c => string.Equals(c.Name, newname, StringComparison.InvariantCultureIgnoreCase)))
                {
                  index++;
                  newname = stringname + " " + index.ToString().PadLeft(2, '0');
                }
                new_hatch_item.Name = newname;
                new_hatch_item.HatchPattern.Name = newname;
              }
              new_hatch_items.Add(new_hatch_item);
            }
          }
        }

        // Removals and additions are applied only after every pattern has been decided, so a
        // cancel midway leaves the list unchanged.
        foreach (var item_to_delete in items_to_delete)
        {
          HatchCollection.Remove(item_to_delete);
        }

        foreach (var item_to_add in new_hatch_items)
        {
          item_to_add.Import = true;
          HatchCollection.Add(item_to_add);
          RaisePropertyChanged(nameof(SelectedIndex));
        }

        // The list is rebuilt in name order, and the search text and view filter are cleared so
        // every imported item is visible. Setting SelectedHatchView to 0 also saves that choice to
        // settings when it changes.
        FilterText = string.Empty;
        var ordered_list = HatchCollection.OrderBy(item => item.Name).ToList();
        HatchCollection.Clear();
        foreach (var item in ordered_list)
        {
          HatchCollection.Add(item);
        }

        SelectedHatchView = 0;

        FilterHatchPatterns();
        SelectedIndex = 0;

        // On macOS the imports are written to the document immediately instead of waiting for
        // OnApply.
        if (HostUtils.RunningOnOSX)
        {
          UpdateDocumentHatchPatterns();
          Document.Views.Redraw();
          FilterText = string.Empty;
          FilterHatchPatterns();
        }
      }
      catch (Exception ex)
      {
        HostUtils.DebugString("Exception caught during hatch import");
        HostUtils.ExceptionReport(ex);
      }
    }

    /// <summary>
    /// Applies the same conflict handling, replacement and ordering as ImportButtonCommand to
    /// patterns passed in from a library. There is no file dialog or selection step, and the view
    /// filter is not reset.
    /// </summary>
    public void ImportFromLibraryCommand(List<HatchItem> hatchItems)
    {
      try
      {
        var read_hatch_patterns = hatchItems.Select(c => c.HatchPattern).ToList();
        if (!read_hatch_patterns.Any())
          return;

        var new_hatch_items = new List<HatchItem>();
        var items_to_delete = new List<HatchItem>();
        var use_for_all = false;
        var skip_for_all = false;

        foreach (var hatch in read_hatch_patterns)
        {
          var new_hatch_item = CreateHatchItem(hatch);

          var dlg_result = 0;
          var existing_hatch = HatchCollection.FirstOrDefault(c => string.Equals(c.HatchPattern.Name, hatch.Name, StringComparison.InvariantCultureIgnoreCase));

          if (!use_for_all && HatchCollection.Any(c => string.Equals(c.HatchPattern.Name, hatch.Name, StringComparison.InvariantCultureIgnoreCase)))
          {
            if (skip_for_all)
              continue;

            dlg_result = ImportHatchNameConflictDialog(new_hatch_item, existing_hatch);
            if (dlg_result == 0)
              return; // Cancel
            if (dlg_result == 2)
              use_for_all = true; // Use For All
            if (dlg_result == 4)
            {
              skip_for_all = true; // Skip For All
              continue;
            }
          }
          if (use_for_all || dlg_result == 1 || existing_hatch is null) // Yes
          {
            if (existing_hatch is not null && !existing_hatch.HatchPattern.IsSystemComponent)
            {
              new_hatch_items.Add(new_hatch_item);
              items_to_delete.Add(existing_hatch);
            }
            else
            {
              if (existing_hatch is not null)
              {
                var stringname = existing_hatch.Name;
                // The suffix is the count of names containing the existing name, plus one, used as
                // is. For example, "Solid" with only "Solid" present becomes "Solid 02".
                var index = HatchCollection.Count(c => c.Name.Contains(stringname)) + 1;
                var newname = stringname + " " + index.ToString().PadLeft(2, '0');
                new_hatch_item.Name = newname;
                new_hatch_item.HatchPattern.Name = newname;
              }
              new_hatch_items.Add(new_hatch_item);
            }
          }
        }

        foreach (var item_to_delete in items_to_delete)
        {
          HatchCollection.Remove(item_to_delete);
        }

        foreach (var item_to_add in new_hatch_items)
        {
          item_to_add.Import = true;
          HatchCollection.Add(item_to_add);
          RaisePropertyChanged(nameof(SelectedIndex));
        }

        FilterText = string.Empty;
        var ordered_list = HatchCollection.OrderBy(item => item.Name).ToList();
        HatchCollection.Clear();
        foreach (var item in ordered_list)
        {
          HatchCollection.Add(item);
        }

        FilterHatchPatterns();
        SelectedIndex = 0;

        if (HostUtils.RunningOnOSX)
        {
          UpdateDocumentHatchPatterns();
          Document.Views.Redraw();
          FilterText = string.Empty;
          FilterHatchPatterns();
        }
      }
      catch (Exception ex)
      {
        HostUtils.DebugString("Exception caught during hatch import");
        HostUtils.ExceptionReport(ex);
      }
    }

    /// <summary>
    /// Discards unapplied copies and imports by reloading with reset, then selects the first item.
    /// </summary>
    public void ReloadButtonCommand()
    {
      LoadHatchPatternCollection(true);
      SelectedIndex = 0;
    }

    /// <summary>
    /// Matches the name, ignoring case, against the default Solid pattern, and only while that
    /// default's index is negative.
    /// </summary>
    public bool IsSystemHatch(string patternName)
    {
      return new HatchPattern[]
      {
          HatchPattern.Defaults.Solid,
      }.FirstOrDefault(c => c.Name.ToLowerInvariant() == patternName.ToLowerInvariant() && c.Index < 0) is not null;
    }

    /// <summary>
    /// Shows a modal dialog with previews of the existing and incoming patterns and five buttons,
    /// and returns 1 Yes, 2 Yes to All, 3 No, 4 No to All or 0 Cancel. The BaseDialog's own buttons
    /// are hidden. Closing the dialog any other way leaves the initial 0, which callers treat as
    /// Cancel, and Yes to All is the default button.
    /// </summary>
    private int ImportHatchNameConflictDialog(HatchItem newHatch, HatchItem oldHatch)
    {
      var dlg = new BaseDialog { Padding = new Padding(2, 2), Title = Rhino.UI.Localization.LocalizeString("Import Hatch Patterns", 1814), Resizable = false };
      foreach (var button in dlg.Children.OfType<Button>())
      {
        button.Visible = false;
      }

      var doc_hatch_str = Rhino.UI.Localization.LocalizeString("Document Hatch Pattern", 1815);
      var imported_hatch_str = Rhino.UI.Localization.LocalizeString("Imported Hatch Pattern", 1816);
      var message_str =
        string.Format(Rhino.UI.Localization.LocalizeString("A hatch pattern named {0} already exists.\nDo you want to replace it with a new definition?", 1858),
        oldHatch.Name);

      var panel = new StackLayout { Orientation = Orientation.Vertical, Items =
      {
        new StackLayoutItem(new Label { Text =  message_str, }, false),
      }
      };
      var top_panel = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Left,
        Items = { panel },
        Padding = new Padding(6, 4, 0, 6)
      };

      var hatch_panel = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Center,
        Spacing = 4,
        Padding = new Padding(4, 4, 4, 0)
      };

      var item_size = new Size(406, 70);
      var oldHatchPanel = new Panel() { Size = item_size};
      var oldHatchPatternControl = new DrawHatchPattern(oldHatch.HatchPattern);
      oldHatchPanel.Content = oldHatchPatternControl;
      var newHatchPanel = new Panel() { Size = item_size };
      var newHatchPatternControl = new DrawHatchPattern(newHatch.HatchPattern) { Size = item_size };
      newHatchPanel.Content = newHatchPatternControl;

      hatch_panel.Items.Add(doc_hatch_str + " " + oldHatch.Name);
      hatch_panel.Items.Add(oldHatchPanel);
      hatch_panel.Items.Add(imported_hatch_str + " " + newHatch.Name);
      hatch_panel.Items.Add(newHatchPanel);

      int btn_selection = 0;

      var yes_btn = new Button { Text = Rhino.UI.Localization.LocalizeString("Yes", 1820) };
      yes_btn.Click += (_, _) => { btn_selection = 1; dlg.Close(); };

      var use_for_all_btn = new Button { Text = Rhino.UI.Localization.LocalizeString("Yes to All", 1821) };
      use_for_all_btn.Click += (_, _) => { btn_selection = 2; dlg.Close(); };
      dlg.DefaultButton = use_for_all_btn;

      var no_btn = new Button { Text = Rhino.UI.Localization.LocalizeString("No", 1822) };
      no_btn.Click += (_, _) => { btn_selection = 3; dlg.Close(); };

      var skip_for_all_btn = new Button { Text = Rhino.UI.Localization.LocalizeString("No to All", 1823) };
      skip_for_all_btn.Click += (_, _) => { btn_selection = 4; dlg.Close(); };

      var cancel_btn = new Button { Text = Rhino.UI.Localization.LocalizeString("Cancel", 1824) };
      cancel_btn.Click += (_, _) => { btn_selection = 0; dlg.Close(); };
      dlg.AbortButton = cancel_btn;


      var commandStackLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Items = { yes_btn, use_for_all_btn, no_btn, skip_for_all_btn, cancel_btn },
        Spacing = 4
      };
      hatch_panel.Items.Add(commandStackLayout);

      var stackLayout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Items = { top_panel, hatch_panel },
        Spacing = 4,
        Padding = new Padding(4, 4)
      };
      dlg.Content = stackLayout;
      dlg.ShowModal(ParentWindow);
      return btn_selection;
    }

    /// <summary>
    /// Refreshes from the document when the page is shown. The saved view filter goes straight into
    /// the field, skipping the setter, so it is neither saved again nor used to refilter.
    /// </summary>
    public void OnActivate()
    {
      if (Document is not null)
      {
        m_selected_hatch_view =  RhinoAppSettings.GetInteger("HatchSelectedViewFilter", 0);

        ModelSpaceHatchScalingEnabled = Document.ModelSpaceHatchScalingEnabled;
        ModelSpaceHatchScaleValue = Document.ModelSpaceHatchScale;
      }
    }

    /// <summary>
    /// Returns the index of a local, non-deleted pattern whose name equals the default Solid's
    /// name. When none exists the default is added to the document, so each reset has a target.
    /// </summary>
    int EnsureSolidPattern()
    {
      int solid_pattern_index = Document.HatchPatterns.FirstOrDefault(
            x => !x.IsDeleted && !x.IsReference && (x.Name == HatchPattern.Defaults.Solid.Name))?.Index ?? -1;
      if (solid_pattern_index == -1)
      {
        solid_pattern_index = Document.HatchPatterns.Add(HatchPattern.Defaults.Solid);
      }

      return solid_pattern_index;
    }

    /// <summary>
    /// Moves recorded objects onto the Solid pattern. Every hatch object gets the solid index. Any
    /// object whose custom section style uses this index, or the index of any staged deletion, gets
    /// duplicated attributes with the solid index, so one object can add two to the count.
    /// </summary>
    public int ResetObjectHatchPattern(int hatchPatternIndex)
    {
      int solid_pattern_index = EnsureSolidPattern();
      int count = 0;
      if (ObjectsToResetHatchPattern != null)
      {
        foreach (var obj in ObjectsToResetHatchPattern)
        {
          if (obj is HatchObject ho)
          {
            ho.HatchGeometry.PatternIndex = solid_pattern_index;
            ho.CommitChanges();
            count++;
          }
          var section_style = obj.Attributes.GetCustomSectionStyle();
          if (section_style?.HatchIndex == hatchPatternIndex || DeletedItems.Any(d => d.HatchPattern.Index == section_style?.HatchIndex))
          {
            var new_attributes = obj.Attributes.Duplicate();
            section_style = new_attributes.GetCustomSectionStyle();
            section_style.HatchIndex = solid_pattern_index;
            new_attributes.SetCustomSectionStyle(section_style);
            Document.Objects.ModifyAttributes(obj.Id, new_attributes, true);
            count++;
          }
        }
        // The list is cleared here, so in OnApply the first deleted item handles all recorded
        // objects and later calls return 0.
        ObjectsToResetHatchPattern.Clear();
      }
      return count;
    }

    /// <summary>
    /// Rewrites each recorded block definition with every hatch switched to the solid index,
    /// whatever pattern it used, and other geometry kept as it is. Returns the number of
    /// definitions rewritten. The list is then cleared, so only the first call in OnApply does any
    /// work.
    /// </summary>
    public int ResetBlockDefinitionHatchPattern(int hatchPatternIndex)
    {
      int solid_pattern_index = EnsureSolidPattern();
      int count = 0;
      if (BlockDefinitionsToResetHatchPattern == null)
        return count;

      foreach (var idef in BlockDefinitionsToResetHatchPattern)
      {
        var objects = idef.GetObjects();
        var new_geoms = new List<GeometryBase>();
        var new_attributes = new List<ObjectAttributes>();
        foreach (var obj in objects)
        {
          if (obj.ObjectType == ObjectType.Hatch)
          {
            var hatch_object = obj as HatchObject;
            if (hatch_object != null)
            {
              // Only the duplicated geometry is changed; the definition receives it through
              // ModifyGeometry below.
              var geom = hatch_object.DuplicateGeometry() as Hatch;
              if (geom != null)
              {
                geom.PatternIndex = solid_pattern_index;
                new_geoms.Add(geom);
                new_attributes.Add(hatch_object.Attributes);
              }
            }
          }
          else
          {
            new_geoms.Add(obj.Geometry);
            new_attributes.Add(obj.Attributes);
          }
        }

        Document.InstanceDefinitions.ModifyGeometry(idef.Index, new_geoms, new_attributes);
        count++;
      }

      BlockDefinitionsToResetHatchPattern.Clear();
      return count;
    }

    /// <summary>
    /// Searches every section style in the document by hatch index, rather than using
    /// SectionStylesToResetHatchPattern, and points each match at Solid.
    /// </summary>
    public void ResetDocumentSectionStyleHatchPattern(int hatchPatternIndex)
    {
      var solid_pattern_index = EnsureSolidPattern();
      foreach (var style in Document.SectionStyles.Where(c => c.HatchIndex == hatchPatternIndex).ToList())
      {
        style.HatchIndex = solid_pattern_index;
        Document.SectionStyles.Modify(style, style.Index, true);
      }
    }

    /// <summary>
    /// Switches recorded layers whose custom section style uses this index over to Solid. The list
    /// is kept, so each deleted item's call checks all recorded layers against its own index.
    /// </summary>
    public int ResetLayerHatchPattern(int hatchPatternIndex)
    {
      int solid_pattern_index = EnsureSolidPattern();
      int count = 0;
      if (LayersToResetHatchPattern != null)
      {
        foreach (var lyr in LayersToResetHatchPattern)
        {
          var section_style = lyr.GetCustomSectionStyle();
          if (section_style?.HatchIndex == hatchPatternIndex)
          {
            section_style.HatchIndex = solid_pattern_index;
            lyr.SetCustomSectionStyle(section_style);
            Document.Layers.Modify(lyr, lyr.Id, true);
            count++;
          }
        }
      }
      return count;
    }

    /// <summary>
    /// Deletes all staged patterns in one call by their pattern indices, then empties DeletedItems.
    /// </summary>
    private void DeleteHatchPatterns()
    {
      if (!DeletedItems.Any())
        return;

      var indices = DeletedItems.Select(c => c.HatchPattern.Index).ToArray();
      if (indices.Any())
        Document.HatchPatterns.Delete(indices, true);

      DeletedItems.Clear();
    }

    public bool AddDocHatchPattern(HatchItem hatchItem)
    {
      // if we are importing from Library or copy an existing hatch, that has not yet been added to document.
      if (!hatchItem.Import && !hatchItem.NewHatchPattern)
        return true;

      // When the name already exists in the document, that pattern is updated instead of adding a
      // duplicate; this is how replacing imports take effect.
      var docHatchAlreadyExists = Document.HatchPatterns.FindName(hatchItem.HatchPattern.Name);

      if (docHatchAlreadyExists is null)
      {
        // After the add, the item is re-pointed at the stored pattern and index and both flags are
        // cleared, so later applies treat it as an existing pattern.
        var hp_index = Document.HatchPatterns.Add(hatchItem.HatchPattern);
        hatchItem.HatchIndex = hp_index;
        hatchItem.HatchPattern = Document.HatchPatterns[hp_index];
        hatchItem.Import = false;
        hatchItem.NewHatchPattern = false;
      }
      else
        UpdateDocumentHatchPattern(docHatchAlreadyExists, hatchItem);

      return true;
    }

    public bool EditDocHatchPattern(HatchItem hatchItem)
    {
      // the hatch pattern exists and need to be edited.
      UpdateDocumentHatchPattern(Document.HatchPatterns[hatchItem.HatchIndex], hatchItem);
      return true;
    }

    /// <summary>
    /// Sends flagged items through AddDocHatchPattern and all other items through
    /// EditDocHatchPattern.
    /// </summary>
    private void UpdateDocumentHatchPatterns()
    {
      foreach (var hatchItem in HatchCollection)
      {
        if (hatchItem.Import || hatchItem.NewHatchPattern)
          _ = AddDocHatchPattern(hatchItem);
        else
          _ = EditDocHatchPattern(hatchItem);
      }
    }

    public bool OnApply()
    {
      if (HostUtils.RunningOnOSX)
        return true; // in OSX there is no Apply

      // Resets run before DeleteHatchPatterns, so recorded references are moved to Solid before
      // their pattern is removed. The remaining items are added or updated afterwards, and the
      // scale settings are written last.
      foreach (var hatchItem in DeletedItems)
      {
        ResetBlockDefinitionHatchPattern(hatchItem.HatchPattern.Index);
        ResetObjectHatchPattern(hatchItem.HatchPattern.Index);
        ResetLayerHatchPattern(hatchItem.HatchPattern.Index);
        ResetDocumentSectionStyleHatchPattern(hatchItem.HatchPattern.Index);
      }

      DeleteHatchPatterns();
      UpdateDocumentHatchPatterns();

      Document.ModelSpaceHatchScalingEnabled = ModelSpaceHatchScalingEnabled;
      Document.ModelSpaceHatchScale = ModelSpaceHatchScaleValue;

      Document.Views.Redraw();

      FilterText = string.Empty;
      FilterHatchPatterns();
      return true;
    }

    public void OnCancel()
    {
      // Clearing the search text also refilters through the FilterText setter.
      FilterText = string.Empty;
    }
  }
}
