/*
 * Holds the editable state behind a hatch pattern settings page: a working list of hatch items
 * loaded from a document, a filtered and sorted view of that list, and the selected item. The
 * selected item's name, unit system and scaling style are exposed as bindable properties.
 * Filtering runs whenever the search text, view filter or sort mode changes, and the selection
 * indexes the filtered view rather than the full list. On macOS several setters push edits
 * straight into the document inside undo records. While loading and selecting, InitializeUiValues
 * is raised so those setters only update fields instead of writing back.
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
using Rhino.UI.ViewModels;
using Rhino.Resources;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Commands.UI.DocumentProperties
{
  partial class HatchViewModel
  {
    /// <summary>
    /// Starts with an empty handler, so invoking it never finds a null delegate. The
    /// AlwaysModelDistances setter raises it only when the change does not come from loading or
    /// selecting.
    /// </summary>
    public event EventHandler HatchPatternChanged = delegate { };
    private readonly string m_str_delete_hatch_pattern = "Do you want to delete the hatch pattern?";

    /// <summary>
    /// Binds the view model to a document and rebuilds its state from it. InitializeUiValues is
    /// held true for the whole load, so the macOS branches of the scale setters do not write the
    /// values they just read back into the document as undoable edits.
    /// </summary>
    public void LoadHatchPatterns(RhinoDoc doc)
    {
      this.InitializeUiValues = true;

      Document = doc;

      ModelSpaceHatchScalingEnabled = doc.ModelSpaceHatchScalingEnabled;
      // The layout units option starts from the same document flag as model space scaling.
      LayoutUnitsEnabled = doc.ModelSpaceHatchScalingEnabled;
      ModelSpaceHatchScaleValue = doc.ModelSpaceHatchScale;

      // DeletedItems must exist before LoadHatchPatternCollection runs, because that method
      // searches and prunes it. Reassigning it here also drops any deletions staged against a
      // previous document.
      DeletedItems = new List<HatchItem>();
      LoadHatchPatternCollection(false);

      this.InitializeUiValues = false;
    }

    private RhinoDoc Document { get; set; }

    public List<HatchItem> DeletedItems { get; set; }
    public List<RhinoObject> ObjectsToResetHatchPattern { get; set; }
    public List<Layer> LayersToResetHatchPattern { get; set; }
    public List<int> SectionStylesToResetHatchPattern { get; set; }
    public List<InstanceDefinition> BlockDefinitionsToResetHatchPattern { get; set; }

    public Eto.Drawing.Image PurgeImage => Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg, new Eto.Drawing.Size(16, 16));
    /// <summary>
    /// Deletable only when an item is selected and its name does not match the default Solid
    /// pattern as IsSystemHatch checks it. The pattern must also either not be stored yet (empty
    /// Id, as for copies) or be a local document pattern that is not a system component.
    /// </summary>
    public bool CanDelete => CurrentHatchPatternItem?.HatchPattern is HatchPattern hatch &&
      !IsSystemHatch(hatch.Name) &&
      (hatch.Id == Guid.Empty ||
      (
        !hatch.IsReference && hatch.IsSystemComponent == false
      ));
    /// <summary>
    /// Same test as CanDelete, except that a stored pattern whose name is locked also cannot be
    /// renamed.
    /// </summary>
    public bool CanRename => CurrentHatchPatternItem?.HatchPattern is HatchPattern hatch &&
      !IsSystemHatch(hatch.Name) &&
      (hatch.Id == Guid.Empty || (!hatch.IsReference && hatch.IsSystemComponent == false && !hatch.NameIsLocked));
    public bool CanEditPatternLines => CanDelete && CanRename;

    private bool m_layout_units_enabled;
    public bool LayoutUnitsEnabled
    {
      get { return m_layout_units_enabled; }
      set { SetProperty(value, ref m_layout_units_enabled, nameof(LayoutUnitsEnabled)); }
    }

    /// <summary>
    /// Indexes the filtered, sorted view rather than HatchCollection, so the same SelectedIndex can
    /// point to a different item after any refilter. An index past the end yields null through
    /// ElementAtOrDefault.
    /// </summary>
    public HatchItem CurrentHatchPatternItem => FilteredCollection != null && SelectedIndex >= 0 ? FilteredCollection.ElementAtOrDefault(SelectedIndex) : null;

    private ObservableCollection<HatchItem> m_hatch_collection = new ObservableCollection<HatchItem>();
    public ObservableCollection<HatchItem> HatchCollection
    {
      get { return m_hatch_collection; }
      set { SetProperty(value, ref m_hatch_collection, nameof(HatchCollection)); }
    }

    private FilterCollection<HatchItem> m_filtered_collection = null;
    public FilterCollection<HatchItem> FilteredCollection => m_filtered_collection;

    private string m_filter_text;
    public string FilterText
    {
      get { return m_filter_text; }
      set
      {
        // The view is refiltered on every assignment, even when SetProperty reports no change.
        SetProperty(value, ref m_filter_text, nameof(FilterText));
        FilterHatchPatterns();
      }
    }

    private int m_selected_hatch_view;
    public int SelectedHatchView
    {
      get { return m_selected_hatch_view; }
      set
      {
        if (!SetProperty(value, ref m_selected_hatch_view, nameof(SelectedHatchView)))
          return;
        // The chosen view filter is saved in application settings and read back in OnActivate.
        Rhino.PersistentSettings.RhinoAppSettings.SetInteger("HatchSelectedViewFilter", m_selected_hatch_view);
        FilterHatchPatterns();
      }
    }

    private int m_selected_sort_mode;
    public int SelectedSortMode
    {
      get { return m_selected_sort_mode; }
      set
      {
        if (!SetProperty(value, ref m_selected_sort_mode, nameof(SelectedSortMode)))
          return;
        FilterHatchPatterns();
      }
    }

    /// <summary>
    /// Rebuilds FilteredCollection as a new list each time. View filter 1 keeps items without
    /// AlwaysModelDistances, 2 keeps only items with it, and any other value keeps all. The search
    /// text is matched as a case-insensitive substring of the item name; for example, the text "gr"
    /// keeps "Grid" and "Grass".
    /// </summary>
    public void FilterHatchPatterns()
    {
      string filter_text;
      try
      {
        // Blank or whitespace-only text becomes null, which turns off the name test below.
        filter_text = string.IsNullOrWhiteSpace(FilterText) ? null : FilterText.ToLower(CultureInfo.CurrentCulture);
        var filtered = HatchCollection.Where(h =>
        {
          if (h == null)
            return false;
          var useModelDistances = h.AlwaysModelDistances;
          var visible = SelectedHatchView switch
          {
            1 => !useModelDistances,
            2 => useModelDistances,
            _ => true
          };
          if (!visible)
            return false;
          if (filter_text != null && !(h.Name ?? string.Empty).ToLower(CultureInfo.CurrentCulture).Contains(filter_text))
            return false;
          return true;
        });

        // Sort mode 1 puts model-distance patterns first and then orders by name. Any other mode
        // sorts by name alone, ignoring case.
        var sorted = (SelectedSortMode == 1)
          ? filtered.OrderByDescending(h => h.AlwaysModelDistances).ThenBy(h => h.Name, StringComparer.CurrentCultureIgnoreCase)
          : filtered.OrderBy(h => h.Name, StringComparer.CurrentCultureIgnoreCase);

        // ToList forces the deferred Where and OrderBy to run inside the try, so errors they raise
        // reach the catch.
        m_filtered_collection = new FilterCollection<HatchItem>(sorted.ToList());
        // Listeners are told about the new instance before Refresh is called on it.
        RaisePropertyChanged(nameof(FilteredCollection));
        m_filtered_collection.Refresh();
      }
      catch
      {
        // If building the view fails, the full collection is shown unfiltered and unsorted.
        m_filtered_collection = new FilterCollection<HatchItem>(HatchCollection);
        RaisePropertyChanged(nameof(FilteredCollection));
        m_filtered_collection.Refresh();
      }
    }

    private bool m_hatch_pattern_scale_enabled;
    /// <summary>
    /// On macOS a real change is written to the document at once inside an undo record. On other
    /// platforms only the field changes, and OnApply copies it to the document later.
    /// </summary>
    public bool ModelSpaceHatchScalingEnabled
    {
      get { return m_hatch_pattern_scale_enabled; }
      set
      {
        if (!SetProperty(value, ref m_hatch_pattern_scale_enabled, nameof(ModelSpaceHatchScalingEnabled)))
          return;
        if (HostUtils.RunningOnOSX)
        {
          // Skipped while loading, so values just read from the document are not written back as
          // an edit.
          if (InitializeUiValues) return;
          Document.UndoRecordingEnabled = true;
          using (RhinoDocUndoRecord rhDocUndoRecord = new RhinoDocUndoRecord(Document, Rhino.UI.Localization.LocalizeString("Edit Hatch Layout Options Enabled", 3064)))
          {
            Document.ModelSpaceHatchScalingEnabled = m_hatch_pattern_scale_enabled;
            Document.Views.Redraw();
          }
        }
      }
    }

    private double m_hatch_pattern_scale;
    /// <summary>
    /// Behaves like ModelSpaceHatchScalingEnabled. On macOS the document is written immediately and
    /// undoably unless initializing; otherwise the value waits for OnApply.
    /// </summary>
    public double ModelSpaceHatchScaleValue
    {
      get { return m_hatch_pattern_scale; }
      set
      {
        if (!SetProperty(value, ref m_hatch_pattern_scale, nameof(ModelSpaceHatchScaleValue)))
          return;
        if (HostUtils.RunningOnOSX)
        {
          if (InitializeUiValues) return;
          Document.UndoRecordingEnabled = true;
          using (RhinoDocUndoRecord rhDocUndoRecord = new RhinoDocUndoRecord(Document, Rhino.UI.Localization.LocalizeString("Edit Hatch Pattern Scale", 3065)))
          {
            Document.ModelSpaceHatchScale = m_hatch_pattern_scale;
            Document.Views.Redraw();
          }
        }
      }
    }

    /// <summary>
    /// Reads and writes the selected item's flag. With nothing selected it reads false and ignores
    /// writes. A real change raises HatchPatternChanged unless loading, and on macOS it also syncs
    /// the matching document patterns.
    /// </summary>
    public bool AlwaysModelDistances
    {
      get => CurrentHatchPatternItem?.AlwaysModelDistances ?? false;
      set
      {
        if (!(CurrentHatchPatternItem is HatchItem currentHatchItem))
          return;

        if (currentHatchItem.AlwaysModelDistances == value)
          return;

        currentHatchItem.AlwaysModelDistances = value;

        if (!InitializeUiValues)
          HatchPatternChanged?.Invoke(this, null);
        if (HostUtils.RunningOnOSX)
          UpdateDocHatchPatternsOnMac();
        RaisePropertyChanged(nameof(AlwaysModelDistances));
      }
    }

    public bool InitializeUiValues { get; set; }

    /// <summary>
    /// Adds to the document every collection item whose name is not found there. Each added item is
    /// then re-pointed at the stored copy and index from the table, so later edits target the
    /// document's instance. A failed add, reported as -1, leaves the item unchanged.
    /// </summary>
    public void AddImportedHatchesOnMac()
    {
      if (!HostUtils.RunningOnOSX)
        return;

      if (Document is null)
        return;

      foreach (var hatchItem in HatchCollection)
      {
        var docHatchAlreadyExists = Document.HatchPatterns.FindName(hatchItem.HatchPattern.Name);
        if (docHatchAlreadyExists is null)
        {
          var index = Document.HatchPatterns.Add(hatchItem.HatchPattern);
          if (index != -1)
          {
            hatchItem.HatchPattern = Document.HatchPatterns.FindIndex(index);
            hatchItem.Name = hatchItem.HatchPattern.Name;
            hatchItem.HatchIndex = index;
          }
        }
      }
    }

    /// <summary>
    /// Pairs each document pattern with the first collection item of exactly the same name, and
    /// lets UpdateDocumentHatchPattern decide whether a write is needed. Does nothing off macOS or
    /// while loading, and falls back to the active document when none is bound.
    /// </summary>
    public void UpdateDocHatchPatternsOnMac()
    {
      if (!HostUtils.RunningOnOSX)
        return;
      if (InitializeUiValues) return;

      if (Document is null)
        Document = RhinoDoc.ActiveDoc;

      foreach (var dhp in Document.HatchPatterns)
      {
        var modified_hatch_item = HatchCollection.FirstOrDefault(c => c.Name == dhp.Name);
        if (modified_hatch_item is not null)
        {
          UpdateDocumentHatchPattern(dhp, modified_hatch_item);
        }
      }
    }
    /// <summary>
    /// Copies the item's name, unit system and model-distance flag onto the document pattern at the
    /// item's pattern index, then commits it in one undo record. Stops if no pattern is found at
    /// that index.
    /// </summary>
    public void ModifyDocumentHatchOnMac(HatchItem hatchItem)
    {
      if (!HostUtils.RunningOnOSX)
        return;
      if (InitializeUiValues) return;

      if (Document is null)
        return;

      var docHatch = Document.HatchPatterns.FindIndex(hatchItem.HatchPattern.Index);

      if (docHatch is null)
        return;

      docHatch.Name = hatchItem.Name;
      docHatch.PatternUnitSystem = hatchItem.PatternUnitSystem;
      docHatch.AlwaysModelDistances = hatchItem.AlwaysModelDistances;
      Document.UndoRecordingEnabled = true;
      using (RhinoDocUndoRecord rhDocUndoRecord = new RhinoDocUndoRecord(Document, Rhino.UI.Localization.LocalizeString("Edit Hatch pattern", 3066)))
      {
        Document?.HatchPatterns.Modify(docHatch, docHatch.Index, true);
        Document?.Views.Redraw();
      }
    }
    /// <summary>
    /// Writes the item's pattern over the document pattern at the same index only when one of five
    /// properties differs: name (case-sensitive), unit system, model-distance flag, fill type or
    /// hatch line count. On macOS the write is wrapped in an undo record; on Windows it is not.
    /// </summary>
    private void UpdateDocumentHatchPattern(HatchPattern documentHatchPattern, HatchItem hatchItem)
    {
      if (documentHatchPattern is null || hatchItem is null || hatchItem.HatchPattern is null)
        return;

      bool isModified = false;

      // check for name
      if (!string.Equals(documentHatchPattern.Name, hatchItem.Name, StringComparison.Ordinal))
        isModified = true;

      // check for style
      if (!isModified && documentHatchPattern.PatternUnitSystem != hatchItem.PatternUnitSystem)
        isModified = true;
      if (!isModified && documentHatchPattern.AlwaysModelDistances != hatchItem.AlwaysModelDistances)
        isModified = true;

      if (!isModified && documentHatchPattern.FillType != hatchItem.HatchPattern.FillType)
        isModified = true;

      if (!isModified && documentHatchPattern.HatchLines.Count() != hatchItem.HatchPattern.HatchLines.Count())
        isModified = true;

      // if nothing is modified return it as it is.
      if (!isModified)
        return;

      // modify the hatch pattern in the document.
      if (HostUtils.RunningOnOSX && Document != null)
      {
        Document.UndoRecordingEnabled = true;
        using (RhinoDocUndoRecord rhDoc = new RhinoDocUndoRecord(Document, Rhino.UI.Localization.LocalizeString("Edit Hatch pattern", 3067)))
        {
          Document?.HatchPatterns.Modify(hatchItem.HatchPattern, documentHatchPattern.Index, true);
        }
      }
      else if (HostUtils.RunningOnWindows && Document != null)
        Document?.HatchPatterns.Modify(hatchItem.HatchPattern, documentHatchPattern.Index, true);

      Document?.Views.Redraw();
    }

    /// <summary>
    /// Reads the selected item's pattern name. A write strips every comma, trims spaces and turns
    /// whitespace-only input into an empty name; for example " Grid, 45 " becomes "Grid 45". The
    /// result is stored on both the item and its pattern, so the two stay equal.
    /// </summary>
    public string Name
    {
      get => CurrentHatchPatternItem?.HatchPattern.Name;
      set
      {
        var currentHatchPatternItem = CurrentHatchPatternItem;
        if (currentHatchPatternItem?.HatchPattern is null)
          return;

        var new_value = string.IsNullOrWhiteSpace(value) ? string.Empty : value.Replace(",", "").Trim();
        if (string.Equals(currentHatchPatternItem.HatchPattern.Name, new_value, StringComparison.InvariantCulture))
          return;

        currentHatchPatternItem.Name = currentHatchPatternItem.HatchPattern.Name = new_value;
        RaisePropertyChanged(nameof(Name));
      }
    }

    /// <summary>
    /// Static, so the last selection is shared across instances and restored by
    /// LoadHatchPatternCollection after a reload.
    /// </summary>
    public static int LastSelectedIndex { get; set; }

    private int m_selected_index = -1;
    /// <summary>
    /// The setter ignores whether the value changed. It always re-raises CurrentHatchPatternItem,
    /// records LastSelectedIndex and refreshes the detail properties through UpdateHatchPattern.
    /// </summary>
    public int SelectedIndex
    {
      get => m_selected_index;
      set
      {
        // enter the new index in the persistant field variable
        SetProperty(value, ref m_selected_index, nameof(SelectedIndex));
        RaisePropertyChanged(nameof(CurrentHatchPatternItem));

        LastSelectedIndex = value;
        UpdateHatchPattern();
      }
    }
    public static Guid LastSelectedHatchPatternId { get; set; } = Guid.Empty;

    /// <summary>
    /// Copies the selected item into the detail properties. InitializeUiValues is raised around
    /// these assignments so the macOS document sync in the ScalingStyleIndex setter returns early,
    /// and selecting an item never edits the document.
    /// </summary>
    private void UpdateHatchPattern()
    {
      InitializeUiValues = true;
      if (CurrentHatchPatternItem is HatchItem currentHatchItem)
      {
        Name = currentHatchItem.Name;
        ScalingStyleIndex = GetScalingStyleIndex(currentHatchItem.AlwaysModelDistances);

        LastSelectedHatchPatternId = currentHatchItem.HatchPattern.Id;
      }
      RaisePropertyChanged(nameof(Name));
      RaisePropertyChanged(nameof(CurrentHatchPatternItem));
      RaisePropertyChanged(nameof(CanEditPatternLines));
      RaisePropertyChanged(nameof(CanRename));
      RaisePropertyChanged(nameof(CanDelete));
      InitializeUiValues = false;
    }

    private int m_pattern_unit_system_index;
    /// <summary>
    /// Maps 0 to no unit system, 1 to millimeters, 2 to inches and any other value to none. The
    /// result is stored on the selected filtered item and the document is then synced on macOS.
    /// Ignored while initializing, and it needs SelectedIndex to be valid in FilteredCollection.
    /// </summary>
    public int PatternUnitSystemIndex
    {
      get => m_pattern_unit_system_index;
      set
      {
        if (!SetProperty(value, ref m_pattern_unit_system_index, nameof(PatternUnitSystemIndex)))
          return;
        if (InitializeUiValues)
          return;

        var new_unit_system = this.PatternUnitSystemIndex switch
        {
          0 => UnitSystem.None,
          1 => UnitSystem.Millimeters,
          2 => UnitSystem.Inches,
          _ => UnitSystem.None
        };

        FilteredCollection[SelectedIndex].PatternUnitSystem = new_unit_system;
        UpdateDocHatchPatternsOnMac();
      }
    }

    private int m_scaling_style_index;
    /// <summary>
    /// Stores the scaling style index and, on macOS, triggers a document sync. It does not itself
    /// change the item's AlwaysModelDistances flag.
    /// </summary>
    public int ScalingStyleIndex
    {
      get => m_scaling_style_index;
      set
      {
        if (!SetProperty(value, ref m_scaling_style_index, nameof(ScalingStyleIndex))) return;
        if (HostUtils.RunningOnOSX)
        {
          UpdateDocHatchPatternsOnMac();
        }
      }
    }

    private int GetScalingStyleIndex(bool alwaysModelDistances) => alwaysModelDistances ? 1 : 0; // 0 = pagespace, 1 = modelspace
  }
}
