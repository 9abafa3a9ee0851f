/*
 * Backs a document-properties page that lists the document's linetypes and edits the selected one.
 * Loading reads the linetype table into a filterable collection of LineTypeItem rows whose
 * patterns are comma-separated text, in millimetres or inches. SelectedGridViewIndex drives
 * UpdateLinetype, which copies the selected row into the bound properties; each property setter
 * writes back into that row and its LineType. On macOS, setters and commands also write to the
 * document at once under undo records, and table events schedule an idle-time reload. Otherwise
 * edits, deletions and object or layer resets are queued and written only by OnApply.
 */
#pragma warning disable 618
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using static Rhino.UI.Localization;
using static Rhino.UI.DialogPanels.LinetypeImportDialog;
using static Rhino.UI.Dialogs;
#pragma warning restore 618

namespace Commands.UI.DocumentProperties;

/// <summary>
/// Provides linetype dialog page view model for connecting linetype model with view controller.
/// </summary>
internal class LinetypesViewModel : ViewModel
{
  /// <summary>
  /// Localized title and question text shared by both confirmation prompts in DeleteButtonCommand.
  /// </summary>
  readonly string m_title_str = LocalizeString("Model References Linetype", 1832);
  readonly string m_str_delete_linetype = LocalizeString("Do you want to delete the linetype?", 1833);

  /// <summary>
  /// Each command lambda calls its method only when the command executes. ImportCommand therefore
  /// reads ParentWindow at that time, through whichever page SetPage last stored.
  /// </summary>
  public LinetypesViewModel(RhinoDoc doc, OptionsDialogPage page)
  {
    SetPage(page);
    AddCommand = new RelayCommand<object>((obj) => AddButtonCommand());
    CopyCommand = new RelayCommand<object>((obj) => CopyButtonCommand());
    DeleteCommand = new RelayCommand<object>((obj) => DeleteButtonCommand());
    ImportCommand = new RelayCommand<object>((obj) => ImportButtonCommand(ParentWindow));
    ReloadCommand = new RelayCommand<object>((obj) => ReloadButtonCommand());
    LoadLinetypes(doc);
  }

  #region public fields
  /// <summary>
  /// Display names for the width-unit combo, filled by SetupUnitNames. Position matters: the index
  /// maps to units in SelectedWidthUnitIndex and GetSelectedWidthUnitIndex (0 None, 1 Unset, 2 mm,
  /// 3 m, 4 in, 5 ft).
  /// </summary>
  public List<string> UnitList { get; set; } = new List<string>();

  /// <summary>
  /// Starts with an empty handler, so the setters that call LinetypeChanged(this, null) directly do
  /// not need a null check when nobody has subscribed.
  /// </summary>
  public event EventHandler LinetypeChanged = (e, a) => { };
  #endregion

  /// <summary>
  /// -1 means no column has been sorted yet. SortLinetypes flips m_sort_ascending only when the
  /// same column is chosen twice in a row.
  /// </summary>
  int m_sort_column = -1;
  bool m_sort_ascending = true;

  /// <summary>
  /// Backing store for LineTypeCollection. The Filter set by FilterLinetypes and the grid's rows
  /// both live on this instance until it is replaced.
  /// </summary>
  FilterCollection<LineTypeItem> m_line_type_collection = new();

  LineTypeItem m_current_line_type_item;
  int m_selected_grid_view_index;
  string m_pattern;
  bool m_taper_enabled;
  double m_taper_position;
  double m_taper_end_width;
  UnitSystem m_width_unit_system;
  double m_width;
  double m_linetype_linetype_scale;
  int m_selected_row;
  /// <summary>
  /// Set by the linetype table event handler and consumed by SyncFromDoc_Idle. A burst of table
  /// events therefore leads to a single reload on the next idle.
  /// </summary>
  bool m_pending_linetype_table_refresh;
  int m_selected_cap_style_index;
  int m_selected_join_style_index;
  int m_selected_width_unit_index;
  double m_taper_width;
  string m_name;
  int m_pattern_units_selected_index;
  bool m_always_model_distances;
  int m_scaling_style;

  /// <summary>
  /// Held weakly so this view model does not keep the options page alive.
  /// </summary>
  WeakReference<OptionsDialogPage> m_page;

  /// <summary>
  /// Returns null when no page was set or the page has been collected.
  /// </summary>
  OptionsDialogPage Page
  {
    get
    {
      if (m_page == null || !m_page.TryGetTarget(out var page))
      {
        return null;
      }

      return page;
    }
  }

  public void SetPage(OptionsDialogPage page)
  {
    // Passing null clears the reference, and Page then returns null.
    m_page = page == null ? null : new WeakReference<OptionsDialogPage>(page);
  }

  /// <summary>
  /// Window that hosts the page. Import uses it as the owner and parent of the import dialog.
  /// </summary>
  Window ParentWindow => RhinoEtoApp.DocumentPropertiesWindowForPage(Page);

  #region public loading
  /// <summary>
  /// Full reload from a document. It replaces DeletedItems, so any deletions queued before the
  /// reload are dropped.
  /// </summary>
  public void LoadLinetypes(RhinoDoc doc)
  {
    // With UiUpdate false, the macOS branch of the LinetypeScaleValue setter returns before
    // writing back to the document. Loading then creates no undo record.
    UiUpdate = false;
    Document = doc; // the document should NOT be the active doc. It could be for import from pane.
    SetupUnitNames(); // updated units model relative

    LinetypeScaleValue = doc.Linetypes.LinetypeScale;
    // Must be reset before LoadLineTypeCollection, which reads DeletedItems while adding rows.
    DeletedItems = [];
    // is Rh linetype table/UI unit combos in mm
    m_pattern_units_selected_index = RhinoAppSettings.GetInteger("LinetypeUseMM", 0);
    // The stored setting is 0 for millimetres and any other value for inches. The field is
    // assigned directly, so the macOS persistence in the PatternUnitsSelectedIndex setter does not
    // run. On a first load the collection is still empty, so the PatternUseMm setter converts
    // nothing; LoadLineTypeCollection converts each row instead.
    PatternUseMm = PatternUnitsSelectedIndex == 0;

    LoadLineTypeCollection(false, true);

    UiUpdate = true;
  }
  #endregion

  #region public properties
  public Rhino.RhinoDoc Document { get; set; }

  /// <summary>
  /// Replacing the collection raises a change so the grid rebinds. Sorting, reloading and the
  /// filter fallback all replace it.
  /// </summary>
  public FilterCollection<LineTypeItem> LineTypeCollection
  {
    get { return m_line_type_collection; }
    set { _ = SetProperty(value, ref m_line_type_collection); }
  }

  /// <summary>
  /// If pattern unit type is changed, or it is accepted two lists get compared in LinetypesPage Apply action.
  /// </summary>
  public List<LineTypeItem> DeletedItems { get; set; }
  /// <summary>
  /// If linetype being purged is being used by objects.
  /// </summary>
  public List<RhinoObject> ObjectsToResetLinetype { get; set; }
  /// <summary>
  /// If linetype being purged is being used by layers.
  /// </summary>
  public List<Layer> LayersToResetLinetype { get; set; }

  /// <summary> If a linetype in the grid view has been deleted this must be updated </summary>
  public bool CanDelete
  {
    // Answers for the row at SelectedGridViewIndex. It returns false when no row is at that index,
    // or when the linetype is a system component, a reference, or has a locked pattern. It caches
    // the answer in m_can_delete.
    get
    {
      if (LineTypeCollection.ElementAtOrDefault(SelectedGridViewIndex) == null)
      {
        return false;
      }

      if (SelectedGridViewIndex < 0)
      {
        m_can_delete = false;
        return m_can_delete;
      }

      if (LineTypeCollection[SelectedGridViewIndex].LineType.IsSystemComponent)
      {
        m_can_delete = false;
        return m_can_delete;
      }

      if (LineTypeCollection[SelectedGridViewIndex].LineType.IsReference)
      {
        m_can_delete = false;
        return false;
      }

      if (LineTypeCollection[SelectedGridViewIndex].LineType.IsPatternLocked)
      {
        m_can_delete = false;
        return false;
      }

      m_can_delete = true;
      return m_can_delete;
    }
    set
    {
      // When the flag changes, the new value is copied onto the selected row and DeleteImage is
      // re-raised. Nothing more happens if no row is at the index.
      if (SetProperty(m_can_delete, ref value))
      {
        var item = LineTypeCollection.ElementAtOrDefault(SelectedGridViewIndex);
        if (item == null)
        {
          return;
        }

        item.CanDelete = value;
        RaisePropertyChanged(nameof(DeleteImage));
      }
    }
  }
  bool m_can_delete = false;

  /// <summary>
  /// Makes the view re-read CanDelete and the icon after the selection or the rows change outside
  /// the setters.
  /// </summary>
  public void RefreshCanDelete()
  {
    RaisePropertyChanged(nameof(CanDelete));
    RaisePropertyChanged(nameof(DeleteImage));
  }

  /// <summary>
  /// Uses the hot delete icon when the selected row can be deleted and the gray one otherwise.
  /// </summary>
  public Image DeleteImage
  {
    get
    {
      if (CanDelete)
      {
        return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_namedItemDeleteHotSvg);
      }

      return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_namedItemDeleteGraySvg);
    }
  }

  public Image PurgeImage
  {
    get
    {
      return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg);
    }
  }
  #endregion

  #region ui pattern fields
  /// <summary> Is ui being actively changed. Issues with changing grid selection after program changes. </summary>
  public bool UiUpdate { get; set; }

  /// <summary>
  /// With no selection, the field becomes a placeholder row that cannot be deleted.
  /// </summary>
  public LineTypeItem CurrentLineTypeItem
  {
    get { return m_current_line_type_item; }
    set
    {
      if (SelectedGridViewIndex < 0)
      {
        m_current_line_type_item = new LineTypeItem() { CanDelete = false };
        RaisePropertyChanged(nameof(CanDelete));
        return;
      }

      // SetProperty is then handed the row at SelectedGridViewIndex, so the field is tied to the
      // selected row rather than to the assigned value. CanDelete is re-raised only when that call
      // reports a change.
      m_current_line_type_item = value;
      if (SetProperty(LineTypeCollection[SelectedGridViewIndex], ref m_current_line_type_item))
      {
        RaisePropertyChanged(nameof(CanDelete));
      }
    }
  }

  /// <summary>
  /// Pushes every collection row into the document linetype whose name matches it. Document
  /// linetypes with no matching row are left as they are.
  /// </summary>
  public void UpdateDocLinetypesOnMac()
  {
    if (Document == null)
    {
      Document = RhinoDoc.ActiveDoc;
    }

    // Skipped while UiUpdate is false, so loading and selection changes do not write back to the
    // document.
    if (!UiUpdate)
    {
      return;
    }

    var ltt = Document.Linetypes;

    foreach (var dlt in ltt)
    {
      var lti = LineTypeCollection.FirstOrDefault(c => c.Name == dlt.Name);
      if (lti == null)
      {
        continue;
      }

      UpdateDocumentLinetypePattern(dlt, lti);
    }
  }

  /// <summary>
  /// Like UpdateDocLinetypesOnMac but only for the selected row. The document linetype is found by
  /// Id, so a rename in the row does not break the lookup.
  /// </summary>
  public void UpdateCurrentLinetypeOnMac()
  {
    if (Document == null)
    {
      return;
    }

    if (!UiUpdate)
    {
      return;
    }

    if (CurrentLineTypeItem?.LineType == null)
    {
      return;
    }

    var dlt = Document.Linetypes.FindId(CurrentLineTypeItem.LineType.Id);
    if (dlt == null)
    {
      return;
    }

    UpdateDocumentLinetypePattern(dlt, CurrentLineTypeItem);
  }

  /// <summary>
  /// Writes one row's pattern, style, width and taper into a document linetype. The pattern text is
  /// turned into millimetre segments with alternating signs; for example, "10.00, 5.00, 2.00, 5.00"
  /// becomes [10, -5, 2, -5].
  /// </summary>
  void UpdateDocumentLinetypePattern(Linetype documentLinetype, LineTypeItem lti)
  {
    if (documentLinetype == null)
    {
      return;
    }

    if (lti == null)
    {
      return;
    }

    // Reference and system rows give an empty string here, which parses to no segments.
    var pattern_in_mm = GetPatternInMm(lti);
    var string_segments = pattern_in_mm.Split(',');
    var double_parse = new List<double>();
    var sign = 1;

    foreach (var ss in string_segments)
    {
      double d;
      if (double.TryParse(ss, NumberStyles.Number, CultureInfo.InvariantCulture, out d))
      {
        double_parse.Add(d * sign);
      }

      // The sign flips for every piece, even one that fails to parse, so each later value keeps
      // the dash or gap role that its position gives it.
      sign = -sign;
    }

    // returns false if setting new pattern fails (when too many values or input value 0 or less)
    var changed = documentLinetype.SetSegments(double_parse);

    // These attributes are copied whether or not the segments were accepted. CommitChanges and
    // Linetypes.Modify below run only when SetSegments returned true.
    if (lti.LineType != null)
    {
      documentLinetype.Name = lti.Name;
      documentLinetype.LineCapStyle = lti.LineType.LineCapStyle;
      documentLinetype.LineJoinStyle = lti.LineType.LineJoinStyle;
      documentLinetype.Width = lti.Width;
      documentLinetype.WidthUnits = lti.LineType.WidthUnits;
      documentLinetype.AlwaysModelDistances = lti.LineType.AlwaysModelDistances;
      if (lti.TaperEnabled)
      {
        // SetTaper takes the start width, the middle point as (position along the curve, width),
        // and the end width.
        documentLinetype.SetTaper(lti.Width, new Point2d(lti.TaperPosition, lti.TaperWidth), lti.TaperEndWidth);
      }
      else
      {
        documentLinetype.RemoveTaper();
      }
    }

    if (
        HostUtils.RunningOnOSX)
    {
      // SuppressDocumentSync sets the self-editing flag, so the table event raised by Modify
      // inside this block is ignored by RhinoDoc_LinetypeTableEvent_Sync instead of triggering a
      // reload.
      if (Document != null)
      {
        Document.UndoRecordingEnabled = true;
        using (SuppressDocumentSync())
        {
          using (new RhinoDocUndoRecord(Document, LocalizeString("Edit Linetype", 2628)))
          {
            if (changed)
            {
              documentLinetype.CommitChanges();
              _ = Document?.Linetypes.Modify(documentLinetype, documentLinetype.LinetypeIndex, true);
              Document?.Views.Redraw();
            }
          }
        }
      }
    }
    else
    {
      if (changed)
      {
        documentLinetype.CommitChanges();
        _ = Document?.Linetypes.Modify(documentLinetype, documentLinetype.LinetypeIndex, true);
        Document?.Views.Redraw();
      }
    }
  }
  #endregion

  #region scale units
  bool m_pattern_use_mm = true;

  /// <summary>
  /// Index 0 means millimetres and 1 means inches; changing it goes through PatternUseMm to
  /// reconvert every row's text. On macOS the choice is also saved and pushed to the command-panel
  /// view model at once. Elsewhere OnApply does that.
  /// </summary>
  public int PatternUnitsSelectedIndex
  {
    get
    {
      return m_pattern_units_selected_index;
    }
    set
    {
      if (!SetProperty(value, ref m_pattern_units_selected_index))
      {
        return;
      }

      PatternUseMm = value == 0;

      if (HostUtils.RunningOnOSX)
      {
        UpdatePatternUnitsViewModels();
      }
    }
  }

  /// <summary>
  /// When this changes, every row's pattern text is reconverted into the new units. The method
  /// returns early on an empty collection, before the index field below is synced.
  /// </summary>
  public bool PatternUseMm
  {
    get
    {
      return m_pattern_use_mm;
    }
    set
    {
      if (SetProperty(value, ref m_pattern_use_mm) == false)
      {
        return;
      }

      if (LineTypeCollection?.Count == 0)
      {
        return;
      }

      ParsePatternStringsInCollection(value);
      RaisePropertyChanged("Pattern");
      RaisePropertyChanged("SelectedGridViewIndex");
      // Written to the field, not the property, so the index setter does not run again and does
      // not repeat its macOS persistence.
      _ = m_pattern_units_selected_index = !value ? 1 : 0;
      RaisePropertyChanged("PatternUnitsSelectedIndex");
    }
  }
  #endregion //units

  /// <summary> A store of the original linetype index </summary>
  public static int LastSelectedIndex { get; set; }

  /// <summary>
  /// Static like LastSelectedIndex, so it is shared by every instance. UpdateLinetype records the
  /// selected linetype's Id here.
  /// </summary>
  public static Guid LastSelectedLinetypeId { get; set; } = Guid.Empty;

  /// <summary> The current cursor to update the other ui controls when a grid view cell is active </summary>
  public int SelectedRow
  {
    get { return m_selected_row; }

    // Ignored while no grid row is selected. AddButtonCommand and CopyButtonCommand therefore move
    // the selection to their new row only when something is already selected.
    set
    {
      if (SelectedGridViewIndex < 0)
      {
        return;
      }

      if (SetProperty(value, ref m_selected_row))
      {
        // Re-raises the grid index so the view re-reads it after the row cursor moves.
        RaisePropertyChanged(nameof(SelectedGridViewIndex));
      }
    }
  }

  public int SelectedGridViewIndex
  {
    get { return m_selected_grid_view_index; }
    // Every real change of selection reloads all per-row properties through UpdateLinetype.
    set
    {
      if (!SetProperty(value, ref m_selected_grid_view_index))
      {
        return;
      }

      LastSelectedIndex = value;
      UpdateLinetype();
    }
  }

  /// <summary>
  /// Copies the selected row into the bound properties. UiUpdate is false meanwhile, so the macOS
  /// document writes in the setters are skipped. Setters that check !UiUpdate raise LinetypeChanged
  /// during this copy.
  /// </summary>
  void UpdateLinetype()
  {
    UiUpdate = false;

    if (SelectedGridViewIndex >= 0)
    {
      var selected = LineTypeCollection[SelectedGridViewIndex];
      _ = SetProperty(selected, ref m_current_line_type_item);
      _ = SetProperty(selected.Pattern, ref m_pattern);
      // Assigned to the field, not through Name, so the selected name is not trimmed or replaced
      // with an unused name.
      m_name = selected.Name;
      SelectedCapStyleIndex = (int)selected.LineType.LineCapStyle;
      SelectedJoinStyleIndex = (int)selected.LineType.LineJoinStyle;
      SelectedWidthUnitIndex = GetSelectedWidthUnitIndex(selected.LineType.WidthUnits);
      Width = selected.LineType.Width;
      LastSelectedLinetypeId = selected.LineType.Id;
      // Runs after Width, because the taper setters rebuild the row's taper from the current
      // Width.
      GetLinetypeCollectionTaperValues(SelectedGridViewIndex);
      AlwaysModelDistances = selected.LineType.AlwaysModelDistances;
      RaisePropertyChanged(nameof(Name));
      RaisePropertyChanged(nameof(SelectedWidthUnitIndex));
      RaisePropertyChanged(nameof(SelectedCapStyleIndex));
      RaisePropertyChanged(nameof(SelectedJoinStyleIndex));
    }

    RaisePropertyChanged(nameof(CurrentLineTypeItem));
    RaisePropertyChanged(nameof(Pattern));
    RaisePropertyChanged(nameof(CanDelete));
    RaisePropertyChanged(nameof(DeleteImage));
    UiUpdate = true;
  }

  /// <summary>
  /// Pushes the row's taper and unit values through the setters. Each changed taper setter calls
  /// UpdateTaper with the view model's current four values, so the row's LineType matches the
  /// stored taper only after the last of them is assigned.
  /// </summary>
  void GetLinetypeCollectionTaperValues(int index)
  {
    var item = LineTypeCollection[index];
    TaperPosition = item.TaperPosition;
    TaperWidth = item.TaperWidth;
    TaperEnabled = item.TaperEnabled;
    TaperEndWidth = item.TaperEndWidth;
    WidthUnitSystem = item.WidthUnitSystem;
    // WidthUnitSystem does not update the combo index itself, so the index is derived again here.
    SelectedWidthUnitIndex = GetSelectedWidthUnitIndex(WidthUnitSystem);
  }

  /// <summary>
  /// Maps the cap-style combo position to a cap style: 0 Round, 1 Flat, 2 Square. Any other index
  /// falls back to Flat.
  /// </summary>
  public int SelectedCapStyleIndex
  {
    get
    {
      return m_selected_cap_style_index;
    }
    set
    {
      if (!SetProperty(value, ref m_selected_cap_style_index))
      {
        return;
      }

      var cap_style = LineCapStyle.Flat;
      switch (m_selected_cap_style_index)
      {
        case 0:
          cap_style = LineCapStyle.Round;
          break;
        case 1:
          cap_style = LineCapStyle.Flat;
          break;
        case 2:
          cap_style = LineCapStyle.Square;
          break;
      }

      // Writes straight into the selected row. There is no range check, so a valid
      // SelectedGridViewIndex is a precondition.
      LineTypeCollection[SelectedGridViewIndex].LineType.LineCapStyle = cap_style;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      // A cap change pushes only the selected linetype to the document, while the join and
      // width-unit setters push every row.
      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Maps the join combo position to a join style: 0 Round, 1 Miter, 2 Bevel. Any other index falls
  /// back to Round.
  /// </summary>
  public int SelectedJoinStyleIndex
  {
    get
    {
      return m_selected_join_style_index;
    }
    set
    {
      if (!SetProperty(value, ref m_selected_join_style_index))
      {
        return;
      }

      var join_style = LineJoinStyle.Round;
      switch (m_selected_join_style_index)
      {
        case 0:
          join_style = LineJoinStyle.Round;
          break;
        case 1:
          join_style = LineJoinStyle.Miter;
          break;
        case 2:
          join_style = LineJoinStyle.Bevel;
          break;
      }

      LineTypeCollection[SelectedGridViewIndex].LineType.LineJoinStyle = join_style;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged?.Invoke(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateDocLinetypesOnMac();
      }
    }
  }

  /// <summary>
  /// Combo position to units, in the same order as UnitList. For example, index 1 ("Document
  /// (...)") stores UnitSystem.Unset and index 2 stores Millimeters; unknown indexes store None.
  /// </summary>
  public int SelectedWidthUnitIndex
  {
    get
    {
      return m_selected_width_unit_index;
    }
    set
    {
      if (!SetProperty(value, ref m_selected_width_unit_index))
      {
        return;
      }

      UnitSystem width_units;
      switch (SelectedWidthUnitIndex)
      {
        case 0:
          width_units = UnitSystem.None;
          break;
        case 1:
          width_units = UnitSystem.Unset;
          break;
        case 2:
          width_units = UnitSystem.Millimeters;
          break;
        case 3:
          width_units = UnitSystem.Meters;
          break;
        case 4:
          width_units = UnitSystem.Inches;
          break;
        case 5:
          width_units = UnitSystem.Feet;
          break;
        default:
          width_units = UnitSystem.None;
          break;
      }

      // The unit is stored both on the row and on its LineType, because OnApply and the macOS
      // paths copy the LineType's WidthUnits into the document.
      LineTypeCollection[SelectedGridViewIndex].WidthUnitSystem = width_units;
      LineTypeCollection[SelectedGridViewIndex].LineType.WidthUnits = width_units;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged?.Invoke(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateDocLinetypesOnMac();
      }
    }
  }

  /// <summary>
  /// Inverse of the setter mapping: Meters gives 3, and 3 maps back to Meters. Units outside the
  /// six listed, such as centimetres, give 0 and show as the first entry.
  /// </summary>
  int GetSelectedWidthUnitIndex(UnitSystem units)
  {
    switch (units)
    {
      case UnitSystem.None:
        return 0;
      case UnitSystem.Unset:
        return 1;
      case UnitSystem.Millimeters:
        return 2;
      case UnitSystem.Meters:
        return 3;
      case UnitSystem.Inches:
        return 4;
      case UnitSystem.Feet:
        return 5;
      default:
        return 0;
    }
  }

  /// <summary>
  /// Get/Set the first name in the Name combo box
  /// </summary>
  public string Name
  {
    get
    {
      return m_name;
    }
    set
    {
      // Does nothing without a document, because a blank name needs the document table to supply
      // an unused one.
      if (Document == null)
      {
        return;
      }

      if (value != null)
      {
        // The name is trimmed, and a name that is blank after trimming is replaced by the table's
        // next unused name. Null is passed through unchanged.
        value = value.Trim();
        if (string.IsNullOrEmpty(value))
        {
          value = Document.Linetypes.GetUnusedLinetypeName();
        }
      }

      if (!SetProperty(value, ref m_name))
      {
        return;
      }

      // Outside the row range only the field keeps the new name; no row is touched.
      if (SelectedGridViewIndex < 0 || SelectedGridViewIndex >= LineTypeCollection.Count)
      {
        return;
      }

      _ = SetProperty(value, ref m_pattern);
      LineTypeCollection[SelectedGridViewIndex].Name = value;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      // The document is updated only when UiUpdate is true and only on macOS. This setter raises
      // no LinetypeChanged event.
      if (!UiUpdate)
      {
        return;
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary> The text representation of the current ltype pattern </summary>
  public string Pattern
  {
    // Re-reads the selected row's text on every get, so conversions done on the rows show up
    // without the field being set. It returns an empty string when no row is selected.
    get
    {
      if (SelectedGridViewIndex < 0 || SelectedGridViewIndex >= LineTypeCollection.Count)
      {
        return string.Empty;
      }

      m_pattern = LineTypeCollection[SelectedGridViewIndex].Pattern;

      return m_pattern;
    }
    set
    {
      if (SelectedGridViewIndex < 0 || SelectedGridViewIndex >= LineTypeCollection.Count)
      {
        return;
      }

      _ = SetProperty(value, ref m_pattern);
      // The text is stored on the row and its LineType segments are rebuilt at once, on every
      // platform.
      LineTypeCollection[SelectedGridViewIndex].Pattern = value;
      UpdateNewLinetypeSegmentsFromUiValues(LineTypeCollection[SelectedGridViewIndex]);
    }
  }

  string m_filter_text = string.Empty;

  public string FilterText
  {
    get => m_filter_text;
    set
    {
      if (!SetProperty(value, ref m_filter_text))
      {
        return;
      }

      FilterLinetypes();
    }
  }

  /// <summary>
  /// Matches names case-insensitively by containment in the current culture; "dash" matches
  /// "Dashed", and an empty filter matches every row.
  /// </summary>
  private void FilterLinetypes()
  {
    try
    {
      string lower_case_filter_text = FilterText.ToLower(CultureInfo.CurrentCulture);
      LineTypeCollection.Filter = filter => filter != null && filter.Name.ToLower(CultureInfo.CurrentCulture).Contains(lower_case_filter_text);
    }
    catch
    {
      // If building the filter throws, the collection is replaced with a new one built from the
      // current rows before the refresh.
      LineTypeCollection = new(m_line_type_collection);
    }

    LineTypeCollection.Refresh();
  }

  /// <summary> Native types for this model. Dont display this as an option any more - it doesnt control appearance on screen </summary>
  public double LinetypeScaleValue
  {
    get
    {
      return m_linetype_linetype_scale;
    }
    // On macOS the scale goes to the document at once with its own undo record, but only while
    // UiUpdate is true. Elsewhere OnApply copies it.
    set
    {
      if (!SetProperty(value, ref m_linetype_linetype_scale))
      {
        return;
      }

      if (HostUtils.RunningOnOSX)
      {
        if (!UiUpdate)
        {
          return;
        }

        Document.UndoRecordingEnabled = true;
        using (new RhinoDocUndoRecord(Document, LocalizeString("Edit Linetype Scale", 2627)))
        {
          Document.Linetypes.LinetypeScale = m_linetype_linetype_scale;
          Document.Views.Redraw();
        }
      }
    }
  }

  /// <summary>
  /// 0 or 1, mirrored with AlwaysModelDistances. Each setter sets the other, and SetProperty's
  /// change check ends the loop; for example, 1 sets AlwaysModelDistances to true, which sets
  /// ScalingStyle back to 1, which is no change.
  /// </summary>
  public int ScalingStyle
  {
    get => m_scaling_style;
    set
    {
      if (!SetProperty(value, ref m_scaling_style))
      {
        return;
      }

      AlwaysModelDistances = value == 1;
    }
  }

  public bool AlwaysModelDistances
  {
    get
    {
      return m_always_model_distances;
    }
    set
    {
      if (!SetProperty(value, ref m_always_model_distances))
      {
        return;
      }

      // Set on both the row's LineType and the current item's LineType, since CurrentLineTypeItem
      // may hold a placeholder instead of the row.
      LineTypeCollection[SelectedGridViewIndex].LineType.AlwaysModelDistances = value;
      CurrentLineTypeItem.LineType.AlwaysModelDistances = value;

      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      ScalingStyle = value ? 1 : 0;

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// The taper is rebuilt after a width change because SetTaper takes the width as the taper's
  /// start width.
  /// </summary>
  public double Width
  {
    get
    {
      return m_width;
    }
    set
    {
      if (!SetProperty(value, ref m_width))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].Width = value;
      LineTypeCollection[SelectedGridViewIndex].LineType.Width = value;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (TaperEnabled)
      {
        UpdateTaper();
      }

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Toggling the taper stores the flag on the row, then applies or removes the taper on its
  /// LineType through UpdateTaper.
  /// </summary>
  public bool TaperEnabled
  {
    get
    {
      return m_taper_enabled;
    }
    set
    {
      if (!SetProperty(value, ref m_taper_enabled))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].TaperEnabled = value;
      UpdateTaper();
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));
      if (!UiUpdate)
      {
        LinetypeChanged?.Invoke(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Middle width of the taper. It becomes the Y of the middle point passed to SetTaper.
  /// </summary>
  public double TaperWidth
  {
    get
    {
      return m_taper_width;
    }
    set
    {
      if (!SetProperty(value, ref m_taper_width))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].TaperWidth = value;
      UpdateTaper();
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Where the taper's middle point sits along the line, passed as the X of the middle point. The
  /// default from GetTaperPoints is 0.5.
  /// </summary>
  public double TaperPosition
  {
    get
    {
      return m_taper_position;
    }
    set
    {
      if (!SetProperty(value, ref m_taper_position))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].TaperPosition = value;
      UpdateTaper();
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged?.Invoke(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Applies the view model's current taper values to the selected row's LineType. For example,
  /// Width 2, position 0.5, middle width 1 and end width 3 give a taper from 2 through (0.5, 1) to
  /// 3. It raises LinetypeChanged itself, so a setter that also raises it notifies twice when
  /// UiUpdate is false.
  /// </summary>
  void UpdateTaper()
  {
    if (TaperEnabled)
    {
      LineTypeCollection[SelectedGridViewIndex].LineType.SetTaper(Width, new Point2d(TaperPosition, TaperWidth), TaperEndWidth);
    }
    else
    {
      LineTypeCollection[SelectedGridViewIndex].LineType.RemoveTaper();
    }

    if (!UiUpdate)
    {
      LinetypeChanged(this, null);
    }
  }

  /// <summary>
  /// End width of the taper, the third argument to SetTaper. The default from GetTaperPoints is the
  /// linetype's own width.
  /// </summary>
  public double TaperEndWidth
  {
    get
    {
      return m_taper_end_width;
    }
    set
    {
      if (!SetProperty(value, ref m_taper_end_width))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].TaperEndWidth = value;
      UpdateTaper();
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// Sets the unit on the row and its LineType but not the combo index. Callers that need the combo
  /// in step set SelectedWidthUnitIndex afterwards, as GetLinetypeCollectionTaperValues does.
  /// </summary>
  public UnitSystem WidthUnitSystem
  {
    get
    {
      return m_width_unit_system;
    }
    set
    {
      if (!SetProperty(value, ref m_width_unit_system))
      {
        return;
      }

      LineTypeCollection[SelectedGridViewIndex].WidthUnitSystem = value;
      LineTypeCollection[SelectedGridViewIndex].LineType.WidthUnits = value;
      CurrentLineTypeItem = LineTypeCollection[SelectedGridViewIndex];
      RaisePropertyChanged(nameof(CurrentLineTypeItem));

      if (!UiUpdate)
      {
        LinetypeChanged(this, null);
      }

      if (HostUtils.RunningOnOSX)
      {
        UpdateCurrentLinetypeOnMac();
      }
    }
  }

  /// <summary>
  /// The order of this list must match the index mapping in SelectedWidthUnitIndex. The second
  /// entry shows the document's model units, for example "Document (Millimeters)". Without a
  /// document the previous list is kept.
  /// </summary>
  void SetupUnitNames()
  {
    if (Document == null)
    {
      return;
    }

    var doc_text = LocalizeString("Document", 2475);
    var unit = Document.ModelUnits;
    var unit_text = $"{doc_text} ({unit.DisplayName})";

    UnitList = new List<string>()
    {
      LocalizeString ("Pixels", 2474),
      unit_text,
      LocalizeString ("Millimeters", 2476),
      LocalizeString ("Meters", 2477),
      LocalizeString ("Inches", 2478),
      LocalizeString ("Feet", 2479),
    };
  }

  #region mac linetypes
  /// <summary>
  /// Saves the pattern-unit choice and passes it to the command-panel view model stored in the
  /// active document's runtime data, if one is there.
  /// </summary>
  void UpdatePatternUnitsViewModels()
  {
    RhinoAppSettings.SetInteger("LinetypeUseMM", m_pattern_units_selected_index);

    if (RhinoDoc.ActiveDoc.RuntimeData.TryGetValue(typeof(LinetypesCommandPanelViewModel), out var x))
    {
      if (x is LinetypesCommandPanelViewModel lt_vm)
      {
        lt_vm.SelectedPatternUnitIndex = m_pattern_units_selected_index;
      }
    }
  }

  /// <summary>
  /// Rebuilds one row's own LineType from its name and pattern text; the document table is not
  /// touched. Unparsable pieces become 0, and odd positions are negated as gaps, so "10.00, 5.00"
  /// gives [10, -5]. The leading space after each comma is accepted because NumberStyles.Number
  /// allows leading whitespace.
  /// </summary>
  static void UpdateNewLinetypeSegmentsFromUiValues(LineTypeItem lti)
  {
    if (lti.Name != lti.LineType.Name)
    {
      lti.LineType.Name = lti.Name;
      lti.LineType.CommitChanges();
    }

    var pattern_in_mm = GetPatternInMm(lti);
    var string_segments = pattern_in_mm.Split(',');
    var double_parse = new List<double>();
    foreach (var ss in string_segments)
    {
      double_parse.Add(double.TryParse(ss, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0);
    }

    for (int i = 0; i < double_parse.Count; i++)
    {
      if (i % 2 != 0)
      {
        double_parse[i] *= -1;
      }
    }

    lti.LineType.SetSegments(double_parse);
    lti.LineType.CommitChanges();
  }

  /// <summary>
  /// Returns an empty string for reference and system rows, so their segments are never rebuilt
  /// from text.
  /// </summary>
  private static string GetPatternInMm(LineTypeItem lineTypeItem)
  {
    if (lineTypeItem.LineType.IsReference || lineTypeItem.LineType.IsSystemComponent)
    {
      return string.Empty;
    }

    return ParsePatternStringInMm(lineTypeItem, lineTypeItem.IsMillimeter);
  }

  /// <summary>
  /// Produces millimetre text from a row's pattern. With useMm false the text is read as inches and
  /// multiplied by 25.4, so "1.0000" becomes about "25.40"; with useMm true each value is only
  /// reformatted to two decimals.
  /// </summary>
  static string ParsePatternStringInMm(LineTypeItem lineTypeItem, bool useMm)
  {
    var pattern = lineTypeItem.Pattern;
    if (string.IsNullOrEmpty(pattern))
    {
      // An empty pattern is treated as a single one-unit dash.
      pattern = "1.00";
    }

    var string_segments = pattern.Split(',');
    var segments_string = string.Empty;

    foreach (var ss in string_segments)
    {
      if (double.TryParse(ss, NumberStyles.Number, CultureInfo.InvariantCulture, out var d))
      {
        var in_to_mm_unit_scale_parse = $"{Localization.FormatNumber(d * 25.4, UnitSystem.Inches, DistanceDisplayMode.Decimal, 2, false)}";
        var mm_to_in_unit_scale_parse = $"{Localization.FormatNumber(d, UnitSystem.Millimeters, DistanceDisplayMode.Decimal, 2, false)}";
        if (!useMm)
        {
          segments_string += $"{in_to_mm_unit_scale_parse}, ";
        }
        else
        {
          segments_string += $"{mm_to_in_unit_scale_parse}, ";
        }
      }
    }

    // The final ", " is trimmed. If nothing parsed, the row's original text is used, and "1.0" is
    // the last fallback.
    segments_string = segments_string.Length > 2 ? segments_string.Substring(0, segments_string.Length - 2) : lineTypeItem.OriginalPattern;
    if (string.IsNullOrEmpty(segments_string))
    {
      segments_string = "1.0";
    }

    return segments_string;
  }
  #endregion //mac

  /// <summary> Parse all pattern strings in list and update units variable </summary>
  /// <param name="useMm"> As true the pattern segments are assumed to be in mm </param>
  void ParsePatternStringsInCollection(bool useMm)
  {
    for (int index = 0; index < LineTypeCollection.Count; index++)
    {
      ConvertPatternToCurrentUiInchOrMmFormat(index, useMm);
    }
  }

  /// <summary>
  /// Rewrites one row's text in the requested units. ConvertRequired records that the text is now
  /// inches, so the next switch to millimetres multiplies by 25.4 instead of only reformatting. For
  /// example, "25.40" with useMm false becomes about "1.0000" with ConvertRequired true, and
  /// switching back gives "25.40".
  /// </summary>
  void ConvertPatternToCurrentUiInchOrMmFormat(int lineTypeCollectionIndex, bool useMm)
  {
    try
    {
      if (LineTypeCollection == null || !LineTypeCollection.Any())
      {
        return;
      }

      if (lineTypeCollectionIndex >= LineTypeCollection.Count)
      {
        return;
      }

      var lti = LineTypeCollection[lineTypeCollectionIndex];
      if (lti == null)
      {
        return;
      }

      // Reference and system rows keep their text as loaded.
      if (lti.LineType.IsReference || lti.LineType.IsSystemComponent)
      {
        return;
      }

      var string_segments = lti.Pattern.Split(',');
      var segments_string = string.Empty;
      var convert = false;

      // If the UI units arent mm try to parse and convert the stored data from (stored as mm) to the current unit system

      foreach (var ss in string_segments)
      {
        if (double.TryParse(ss, NumberStyles.Number, CultureInfo.InvariantCulture, out var d))
        {
          if (useMm)
          {
            if (lti.ConvertRequired)
            {
              var in_to_mm_unit_scale = RhinoMath.UnitScale(UnitSystem.Inches, UnitSystem.Millimeters);
              var in_to_mm_unit_scale_parse = $"{Localization.FormatNumber(d * in_to_mm_unit_scale, UnitSystem.Inches, DistanceDisplayMode.Decimal, 2, false)}";
              segments_string += $"{in_to_mm_unit_scale_parse}, ";
              lti.IsMillimeter = useMm;
            }
            else
            {
              var mm_to_in_unit_scale_parse = Localization.FormatNumber(d, UnitSystem.Millimeters, DistanceDisplayMode.Decimal, 2, false);
              segments_string += $"{mm_to_in_unit_scale_parse}, ";
              lti.IsMillimeter = useMm;
            }
          }
          else
          {
            var mm_to_in_unit_scale = RhinoMath.UnitScale(UnitSystem.Millimeters, UnitSystem.Inches);
            // Inch text keeps four decimals; millimetre text keeps two.
            var mm_to_in_unit_scale_parse = $"{Localization.FormatNumber(d * mm_to_in_unit_scale, UnitSystem.Inches, DistanceDisplayMode.Decimal, 4, false)}";
            segments_string += $"{mm_to_in_unit_scale_parse}, ";
            lti.IsMillimeter = useMm;
            convert = true;
          }
        }
      }

      // Pieces that fail to parse are dropped. If none parse, the row's pattern becomes an empty
      // string.
      lti.ConvertRequired = convert;

      if (segments_string.Length >= 2)
      {
        segments_string = segments_string.Substring(0, segments_string.Length - 2);
      }

      lti.Pattern = segments_string;
    }
    catch (Exception e)
    {
      // Errors are reported and swallowed, and the row's Pattern is assigned only at the end. An
      // exception before that point therefore leaves the row's text as it was.
      HostUtils.DebugString("Exception caught during linetype ConvertPatternToCurrentUiInchOrMmFormat");
      HostUtils.ExceptionReport(e);
    }
  }

  #region private load code
  /// <summary>
  /// Rebuilds the rows from the document. With reset true the existing instance is cleared in
  /// place; otherwise a new instance replaces it through the property.
  /// </summary>
  void LoadLineTypeCollection(bool reset, bool ignoreDeletedDefaults)
  {
    if (LineTypeCollection == null)
    {
      LineTypeCollection = new FilterCollection<LineTypeItem>();
    }

    var last_selected = new FilterCollection<LineTypeItem>();

    // With ignoreDeletedDefaults false (Reload), the current rows are kept aside so that new or
    // imported rows not yet in the document can be added back at the end.
    if (LineTypeCollection != null && !ignoreDeletedDefaults)
    {
      foreach (var l in LineTypeCollection)
      {
        last_selected.Add(l);
      }
    }

    if (reset)
    {
      LineTypeCollection.Clear();
    }
    else
    {
      LineTypeCollection = new FilterCollection<LineTypeItem>();
    }

    if (Document.Linetypes.Count == 0 || !ignoreDeletedDefaults)
    {
      Document.Linetypes.LoadDefaultLinetypes(ignoreDeletedDefaults); // pass false to not load any linetypes that have been deleted by the user
    }

    // The table entry returned for index -1 is listed first, with an empty pattern and no delete
    // button.
    var byLayerLinetype = Document.Linetypes.FindIndex(-1);

    if (byLayerLinetype != null)
    {
      GetTaperPoints(byLayerLinetype, out var midLtParam, out var midWidth, out var endWidth);

      LineTypeCollection.Add(new LineTypeItem()
      {
        Name = byLayerLinetype.Name,
        OriginalPattern = string.Empty,
        Pattern = string.Empty,
        CanDelete = false,
        LineType = byLayerLinetype,
        Width = byLayerLinetype.Width,
        TaperPosition = midLtParam,
        TaperWidth = midWidth,
        TaperEndWidth = endWidth,
      });
    }

    var a = Document.Linetypes
      .Where(c => !c.IsDeleted)
      .Select(CreateLineTypeItem)
      .ToList();

    if (a.Any())
    {
      // Document linetypes follow, sorted by name.
      foreach (var lt in a.OrderBy(c => c.Name))
      {
        LineTypeCollection.Add(lt);    //doc is in inches, and wont do mm conversion if units already in mm etc
        if (!PatternUseMm)
        {
          // Rows are built as millimetre text, so in inch mode each new row is converted at once.
          ConvertPatternToCurrentUiInchOrMmFormat(LineTypeCollection.Count - 1, PatternUseMm);
        }
        // A document linetype that is listed again is taken out of the queued deletions, unless
        // the queued row was a new one. A reload thus cancels deletions that were never applied.
        var item = DeletedItems.FirstOrDefault(c => c.LineType.Name == lt.LineType.Name && !c.NewLinetype);
        if (item != null)
        {
          var item_index = DeletedItems.IndexOf(item);
          DeletedItems.RemoveAt(item_index);
        }
      }
    }

    // Rows kept aside are added back only when no reloaded row has the same linetype name.
    foreach (var lt in last_selected)
    {
      var existing_lt = LineTypeCollection?.FirstOrDefault(c => c.LineType.Name == lt.LineType.Name);
      if (existing_lt == null)
      {
        LineTypeCollection?.Add(lt);
      }
    }

    RaisePropertyChanged("LineTypeCollection");
  }

  /// <summary>
  /// Column 0 sorts by name and column 1 by pattern; other columns are ignored. Choosing the same
  /// column again reverses the order. The result replaces the collection instance.
  /// </summary>
  public void SortLinetypes(int columnIndex)
  {
    if (columnIndex != 0 && columnIndex != 1)
      return;

    if (m_sort_column == columnIndex)
    {
      m_sort_ascending = !m_sort_ascending;
    }
    else
    {
      m_sort_column = columnIndex;
      m_sort_ascending = true;
    }

    // Use LINQ for simplicity so we don't have to write comparers
    IEnumerable<LineTypeItem> sorted_linetypes;

    if (columnIndex == 0)  // Name sorting
    {
      sorted_linetypes = m_sort_ascending
        ? LineTypeCollection.OrderBy(c => c.Name, StringComparer.InvariantCultureIgnoreCase)
        : LineTypeCollection.OrderByDescending(c => c.Name, StringComparer.InvariantCultureIgnoreCase);
    }
    else  // Pattern sorting
    {
      // Pattern keys are the length of a single-value pattern, then the first dash, then the first
      // gap. For "", "1.00" and "5.00, 2.00" the keys are (0,0,0), (1,0,0) and (0,5,2), giving "",
      // "5.00, 2.00", "1.00" in ascending order.
      sorted_linetypes = m_sort_ascending
        ? LineTypeCollection.OrderBy(c => GetContinuousLineLength(c.Pattern))
                            .ThenBy(c => GetFirstDashLength(c.Pattern))
                            .ThenBy(c => GetFirstGapLength(c.Pattern))
        : LineTypeCollection.OrderByDescending(c => GetContinuousLineLength(c.Pattern))
                            .ThenByDescending(c => GetFirstDashLength(c.Pattern))
                            .ThenByDescending(c => GetFirstGapLength(c.Pattern));
    }

    LineTypeCollection = new(sorted_linetypes);
  }

  //We will use the "length" of the line for sorting if it is continuous - means that a sorted first two entries should be, ByLayer, ByParent, Continuous
  private static double GetContinuousLineLength(string pattern)
  {
    // A pattern with a comma scores 0 here, as does text that fails to parse, such as an empty
    // pattern.
    try
    {
      pattern = (pattern ?? string.Empty).ToLowerInvariant();
      return pattern.Contains(",") ? 0.0 : double.Parse(pattern, CultureInfo.InvariantCulture);
    }
    catch
    {
      return 0.0;
    }
  }

  /// <summary>
  /// Splits on ", " as the loaders write it, and returns 0 for single-value or unparsable text.
  /// </summary>
  private static double GetFirstDashLength(string pattern)
  {
    try
    {
      pattern = (pattern ?? string.Empty).ToLowerInvariant();
      if (!pattern.Contains(","))
      {
        return 0.0;
      }

      var parts = pattern.Split(new[] { ", " }, StringSplitOptions.RemoveEmptyEntries);

      return parts.Length > 0 ? double.Parse(parts[0], CultureInfo.InvariantCulture) : 0.0;
    }
    catch
    {
      return 0.0;
    }
  }

  /// <summary>
  /// Second piece of a multi-value pattern, used as the last sort key; 0 when absent or unparsable.
  /// </summary>
  private static double GetFirstGapLength(string pattern)
  {
    try
    {
      pattern = (pattern ?? string.Empty).ToLowerInvariant();
      if (!pattern.Contains(","))
      {
        return 0.0;
      }

      var parts = pattern.Split(new[] { ", " }, StringSplitOptions.RemoveEmptyEntries);

      return parts.Length > 1 ? double.Parse(parts[1], CultureInfo.InvariantCulture) : 0.0;
    }
    catch
    {
      return 0.0;
    }
  }

  /// <summary>
  /// Reads a single taper: exactly three points, the middle one giving (position, width) and the
  /// last giving the end width. Any other point count returns false and leaves the defaults: 0.5,
  /// width 1, and the linetype's own width at the end.
  /// </summary>
  private bool GetTaperPoints(Linetype lt, out double midPointParameter, out double midPointWidth, out double endWidth)
  {
    midPointParameter = 0.5;
    midPointWidth = 1;
    endWidth = lt.Width;
    var pts = lt.GetTaperPoints();

    if (pts.Length == 0)
    {
      return false; // not tapered
    }

    if (pts.Length != 3)
    {
      return false;  // not tapered
    }

    // Only support drawer one taper at the moment
    midPointParameter = pts[1].X;
    midPointWidth = pts[1].Y;
    endWidth = pts[2].Y; // end width

    return true; // tapered
  }

  /// <summary>
  /// Used by the table loader, which adds rows that already exist in the document.
  /// </summary>
  LineTypeItem CreateLineTypeItem(Linetype lt)
  {
    return CreateLineTypeItem(lt, false);
  }

  /// <summary>
  /// Builds a row from a linetype. Segment values are formatted as millimetres with two decimals
  /// and joined with ", ". A linetype with no segments gets "1.0".
  /// </summary>
  LineTypeItem CreateLineTypeItem(Linetype lt, bool import)
  {
    var c = lt.SegmentCount;
    var s = string.Empty;
    var canDelete = false;

    for (int i = 0; i < c; i++)
    {
      lt.GetSegment(i, out var value, out var isDash);
      double.TryParse(value.ToString(CultureInfo.InvariantCulture), NumberStyles.Number, CultureInfo.InvariantCulture, out var parse);
      var segment = $"{Localization.FormatNumber(parse, UnitSystem.Millimeters, DistanceDisplayMode.Decimal, 2, false)}";
      s += $"{segment}, ";
    }

    s = s.Length >= 2 ? s.Substring(0, s.Length - 2) : "1.0";

    // Same rule as the CanDelete property: system, reference and pattern-locked linetypes cannot
    // be deleted.
    canDelete = !lt.IsReference && !lt.IsSystemComponent && !lt.IsPatternLocked;

    var model = new LineTypeItem
    {
      Name = lt.Name,
      Pattern = s,
      OriginalPattern = s,
      PatternMm = s,
      LineType = lt,
      CanDelete = canDelete,
      IsMillimeter = true,
      ConvertRequired = PatternUnitsSelectedIndex == 1,
      LineTypeIndex = lt.Index,
      WidthUnitSystem = lt.WidthUnits,
      Import = import,
      Width = lt.Width,
    };

    model.TaperEnabled = GetTaperPoints(lt, out var midLtParam, out var midWidth, out var endWidth);
    model.TaperEndWidth = endWidth;
    model.TaperWidth = midWidth;
    model.TaperPosition = midLtParam;
    _ = SelectedWidthUnitIndex;

    return model;
  }

  #endregion //private load code

  #region public fields
  #region commands
  public ICommand AddCommand { get; set; }
  public ICommand CopyCommand { get; set; }
  public ICommand DeleteCommand { get; set; }
  public ICommand ImportCommand { get; set; }
  public ICommand ReloadCommand { get; set; }
  #endregion //commands
  #endregion //public fields

  #region commands

  /// <summary>
  /// Adds a one-segment linetype named from "Line Pattern" with the first free two-digit suffix.
  /// For example, if "Line Pattern 01" exists in the rows or the document, ignoring case, the new
  /// name is "Line Pattern 02".
  /// </summary>
  public void AddButtonCommand()
  {
    if (Document == null)
    {
      Document = RhinoDoc.ActiveDoc;
    }

    var base_name_text = LocalizeString("Line Pattern", 1852);
    var index = 1;
    string next_lt_name;

    while (true)
    {
      next_lt_name = string.Format("{0} {1:D2}", base_name_text, index);
      var model_name_exists = LineTypeCollection.Count(c => string.Equals(c.Name, next_lt_name, StringComparison.InvariantCultureIgnoreCase)) > 0;
      var doc_name_exists = Document.Linetypes.Count(c => string.Equals(c.Name, next_lt_name, StringComparison.InvariantCultureIgnoreCase)) > 0;

      if (!model_name_exists && !doc_name_exists)
      {
        break;
      }

      index++;
    }

    var lineType = new Linetype() { Name = next_lt_name };

    // A single dash of length 1 gives the new linetype a valid pattern before it is committed.
    lineType.SetSegment(0, 1, true);
    lineType.CommitChanges();

    var m = CreateLineTypeItem(lineType, true); //imported flag will become false after hitting apply, importing allows the transform property to not display
    m.NewLinetype = true;
    LineTypeCollection.Add(m);

    // On macOS the linetype goes into the document table at once, and the row is rebound to the
    // table entry. Elsewhere AddDocLinetype does this during OnApply because the row stays flagged
    // as new.
    if (HostUtils.RunningOnOSX)
    {
      Document.UndoRecordingEnabled = true;
      using (SuppressDocumentSync())
      {
        using (new RhinoDocUndoRecord(Document, LocalizeString("Add Linetype", 2629)))
        {
          UpdateNewLinetypeSegmentsFromUiValues(m);

          var new_index = Document.Linetypes.Add(m.LineType);

          m.LineType = Document.Linetypes[new_index];
          m.LineTypeIndex = new_index;
          m.Import = false;
          m.NewLinetype = false;
          m.TaperEndWidth = 1;
          m.WidthUnitSystem = UnitSystem.None;
          m.Width = 1;
          m.TaperEnabled = false;
          m.TaperPosition = 0.5;
          m.TaperEndWidth = 1;

          Document.Views.Redraw();
        }
      }
    }

    // Selects the new last row through SelectedRow.
    SelectedRow = LineTypeCollection.Count - 1;
    RaisePropertyChanged(nameof(SelectedRow));

  }

  /// <summary>
  /// Create a duplicate of the current line item with unique name pattern
  /// </summary>
  public void CopyButtonCommand()
  {
    // A row must be selected and in range, because the copy reads the selected row's text and
    // linetype.
    if (SelectedGridViewIndex == -1)
    {
      return;
    }
    if (SelectedGridViewIndex >= LineTypeCollection.Count)
    {
      return;
    }

    if (Document == null)
    {
      Document = RhinoDoc.ActiveDoc;
    }

    var selected = LineTypeCollection[SelectedGridViewIndex];
    var source = selected.LineType;
    var name_regex = new System.Text.RegularExpressions.Regex(@" \d+$");
    var base_name = name_regex.Replace(selected.Name ?? source.Name, string.Empty);

    string next_lt_name;
    var index = 1;
    while (true)
    {
      next_lt_name = string.Format("{0} {1:D2}", base_name, index);
      var model_name_exists = LineTypeCollection.Count(c => string.Equals(c.Name, next_lt_name, StringComparison.InvariantCultureIgnoreCase)) > 0;
      var doc_name_exists = Document.Linetypes.Count(c => string.Equals(c.Name, next_lt_name, StringComparison.InvariantCultureIgnoreCase)) > 0;

      if (!model_name_exists && !doc_name_exists)
      {
        break;
      }

      index++;
    }

    var duplicate = source.DuplicateLinetype();
    duplicate.Name = next_lt_name;
    // The segments are copied from the source explicitly after duplication.
    for (index = 0; index < source.SegmentCount; index++)
    {
      source.GetSegment(index, out var segment_value, out var segment_is_dash);
      double.TryParse(segment_value.ToString(CultureInfo.InvariantCulture), NumberStyles.Number, CultureInfo.InvariantCulture, out var parse);
      duplicate.SetSegment(index, parse, segment_is_dash);
    }
    duplicate.CommitChanges();

    var new_item = CreateLineTypeItem(duplicate, true);
    new_item.NewLinetype = true;
    new_item.IsMillimeter = PatternUseMm;
    // The source row's text is turned into millimetres, then converted back to the UI units below.
    // In inch mode "1.0000" becomes about "25.40" here and about "1.0000" again after the
    // conversion.
    new_item.Pattern = ParsePatternStringInMm(LineTypeCollection[SelectedGridViewIndex], PatternUseMm);
    new_item.OriginalPattern = new_item.Pattern;
    // Marks the millimetre text as needing conversion when inches are shown, so
    // ConvertPatternToCurrentUiInchOrMmFormat divides it rather than reformatting it.
    new_item.ConvertRequired = !PatternUseMm;
    new_item.LineType.LineCapStyle = source.LineCapStyle;
    new_item.LineType.LineJoinStyle = source.LineJoinStyle;
    new_item.Width = source.Width;
    new_item.LineType.Width = new_item.Width;
    new_item.WidthUnitSystem = new_item.WidthUnitSystem;
    new_item.LineType.WidthUnits = new_item.WidthUnitSystem;
    new_item.TaperEnabled = GetTaperPoints(source, out var midLtParam, out var midWidth, out var endWidth);
    new_item.TaperPosition = midLtParam;
    new_item.TaperWidth = midWidth;
    new_item.TaperEndWidth = endWidth;
    new_item.Import = true;
    LineTypeCollection.Add(new_item);

    ConvertPatternToCurrentUiInchOrMmFormat(LineTypeCollection.Count - 1, PatternUseMm);

    // On macOS the copy is added to the document and rebound at once, then its attributes and
    // taper are written through UpdateDocumentLinetypePattern.
    if (HostUtils.RunningOnOSX)
    {
      Document.UndoRecordingEnabled = true;
      using (SuppressDocumentSync())
      {
        using (new RhinoDocUndoRecord(Document, LocalizeString("Copy Linetype", 2630)))
        {
          UpdateNewLinetypeSegmentsFromUiValues(new_item);

          var new_index = Document.Linetypes.Add(new_item.LineType);

          new_item.LineTypeIndex = new_index;
          new_item.LineType = Document.Linetypes[new_index];
          new_item.Import = false;
          new_item.NewLinetype = false;

          UpdateDocumentLinetypePattern(Document.Linetypes[new_index], new_item);
        }
      }
    }

    SelectedRow = LineTypeCollection.Count - 1;
    RaisePropertyChanged(nameof(SelectedRow));
  }

  /// <summary>
  /// Remove linetype that has been selected in the gird view control, resulting in a model update
  /// </summary>
  public void DeleteButtonCommand()
  {
    // Rows that are not yet in the document are only removed from the list. Rows that are in the
    // document may need confirmation and are queued in DeletedItems.
    if (SelectedGridViewIndex < 0)
    {
      return;
    }

    if (Document == null)
    {
      Document = RhinoDoc.ActiveDoc;
    }

    var lti = LineTypeCollection[SelectedGridViewIndex];

    if (!lti.Import && !lti.NewLinetype)
    {
      // The document linetype is looked up by the row's stored table index, and its flags are
      // checked again before anything is queued.
      var mdl_lt = Document.Linetypes.First(c => c.Index == lti.LineTypeIndex);

      // dont delete linetype, if system component
      if (mdl_lt.IsSystemComponent)
      {
        return;
      }

      // dont delete linetype, if read-only reference
      if (mdl_lt.IsReference)
      {
        return;
      }

      // dont delete linetype, if pattern is locked
      if (mdl_lt.IsPatternLocked)
      {
        return;
      }

      // find objects that use this linetype and set them to by layer

      var objects_in_doc = Document.Objects.Where(c => c.Attributes.LinetypeIndex == lti.LineType.Index).ToList();
      if (objects_in_doc.Any())
      {
        var str = objects_in_doc.Count > 1 ? string.Format(LocalizeString("Linetype \"{0}\" is referenced by {1} objects.", 1853), mdl_lt.Name, objects_in_doc.Count) : string.Format(LocalizeString("Linetype \"{0}\" is referenced by 1 object.", 2191), mdl_lt.Name);
        var rhino = LocalizeString("Rhino", 1802);
        var title = $"{rhino} {RhinoApp.Version.Major} {m_title_str}";
        var show_message = ShowMessage(str + "\r\n" + m_str_delete_linetype, title, ShowMessageButton.YesNo, ShowMessageIcon.Information);

        if (show_message != ShowMessageResult.Yes)
        {
          return;
        }

        ObjectsToResetLinetype ??= new List<RhinoObject>();
        ObjectsToResetLinetype.AddRange(objects_in_doc);
      }

      var layers_in_doc = Document.Layers.Where(c => c.LinetypeIndex == lti.LineTypeIndex).ToList();
      if (layers_in_doc.Any())
      {
        var str = layers_in_doc.Count > 1 ? string.Format(LocalizeString("Linetype \"{0}\" is referenced by {1} layers.", 2199), mdl_lt.Name, layers_in_doc.Count) : string.Format(LocalizeString("Linetype \"{0}\" is referenced by 1 layer.", 2200), mdl_lt.Name);
        str += "\r\n" + m_str_delete_linetype;
        var rhino = LocalizeString("Rhino", 1802);
        var title = $"{rhino} {RhinoApp.Version.Major} {m_title_str}";
        var show_message = ShowMessage(str, title, ShowMessageButton.YesNo, ShowMessageIcon.Information);

        // Declining the layer prompt also removes the objects queued by the first prompt for this
        // delete.
        if (show_message != ShowMessageResult.Yes)
        {
          ObjectsToResetLinetype?.RemoveAll(objects_in_doc.Contains);
          return;
        }

        LayersToResetLinetype ??= new List<Layer>();
        LayersToResetLinetype.AddRange(layers_in_doc);
      }

      DeletedItems.Add(lti);
    }

    LineTypeCollection.Remove(lti);

    // On macOS the resets and every queued deletion are applied at once under one undo record.
    // Elsewhere OnApply applies them.
    if (HostUtils.RunningOnOSX)
    {
      Document.UndoRecordingEnabled = true;
      using (new RhinoDocUndoRecord(Document, LocalizeString("Delete Linetype", 2631)))
      {
        ResetObjectLinetype();
        ResetLayerLinetype();
        foreach (var deleted_item in DeletedItems)
        {
          _ = Document.Linetypes.Delete(deleted_item.LineType.Index, true);
        }

        DeletedItems.Clear();
        _ = Document.Linetypes.Delete(lti.LineType.Index, true);
        Document.Views.Redraw();
      }
    }

    // Re-raised so the view re-reads the selection after the row is removed.
    RaisePropertyChanged(nameof(SelectedGridViewIndex));
  }

  /// <summary>
  /// Adds the linetypes checked in the import dialog. Rows whose names clash with existing ones,
  /// ignoring case, are replaced, renamed or skipped. New rows are collected first and added only
  /// after the loop, so Cancel in the conflict dialog adds none of them.
  /// </summary>
  public void ImportButtonCommand(Window window)
  {
    try
    {
      if (Document == null)
      {
        Document = RhinoDoc.ActiveDoc;
      }

      var d = new LinetypeImportDialog(Document, window);
      // Returns without showing the dialog when it has no linetypes to offer.
      if (!d.Linetypes.Any())
      {
        return;
      }

      d.Owner = ParentWindow;
      var result = d.ShowModal(window);
      if (result != Result.Success)
      {
        return; // cancel or non-trapped exit state
      }

      var items = new List<LineTypeItem>();
      var removeItems = new List<LineTypeItem>();
      bool conflictDialogYesToAllResult = false;
      bool conflictDialogNoToAllResult = false;

      foreach (var lt in d.Linetypes)
      {
        if (!lt.Checked)
          continue;

        var newItem = CreateLineTypeItem(lt.Linetype, true);

        var existing = LineTypeCollection.FirstOrDefault(c => string.Equals(c.LineType.Name.ToLowerInvariant(), lt.Linetype.Name.ToLowerInvariant(), StringComparison.InvariantCultureIgnoreCase));

        // After Yes To All (2) later conflicts are not asked about. After No To All (4) later
        // conflicts are skipped. Cancel (0) ends the import and No (3) skips only this linetype.
        if (!conflictDialogYesToAllResult && LineTypeCollection.Any(c => string.Equals(c.LineType.Name.ToLowerInvariant(), lt.Linetype.Name.ToLowerInvariant(), StringComparison.InvariantCultureIgnoreCase)))
        {
          if (conflictDialogNoToAllResult)
            continue; // User selected No To All

          int conflict_result = ImportLinetypeNameConflictDialog(newItem.LineType, existing?.LineType);

          if (conflict_result == 0)
            return; // User selected Cancel

          if (conflict_result == 2)
            conflictDialogYesToAllResult = true; // User selected Yes To All - lets just replace everything without asking

          if (conflict_result == 3)
            continue; // User selected No  Skip just this one and continue loop

          if (conflict_result == 4)
            conflictDialogNoToAllResult = true; // User selected No To All - lets just skip everything without asking
        }

        // A clash with a non-system row replaces it. The imported item takes over the existing
        // table index and is not flagged as new, so OnApply edits the existing linetype in place.
        if (existing != null && !existing.LineType.IsSystemComponent) // Add to Items-list for Replace below 
        {
          newItem.Import = false;
          newItem.NewLinetype = false;
          newItem.LineTypeIndex = existing.LineTypeIndex;
          items.Add(newItem);
          removeItems.Add(existing);
        }
        else
        {
          if (existing != null) // Rename duplicated item for import
          {
            // A clash with a system row is imported under a numbered name. For example,
            // "Continuous" with one row whose name contains it becomes "Continuous 02".
            var s = existing.Name;
            var linenumber = LineTypeCollection.Count(c => c.Name.Contains(s)) + 1;
            var name = s + " " + linenumber.ToString().PadLeft(2, '0');
            newItem.Name = name;
            newItem.LineType.Name = name;
          }

          if (existing == null) // Brand new item, allow transform
          {
            newItem.Import = true;
          }

          items.Add(newItem);
        }
      }

      // Replaced rows are removed before the new ones are added, so the list never holds both.
      foreach (var lt in removeItems)
      {
        _ = LineTypeCollection.Remove(lt);
      }

      foreach (var lt in items)
      {
        LineTypeCollection.Add(lt);
      }

      // On macOS all rows are written to the document at once, with document sync suppressed.
      // Elsewhere OnApply writes them.
      if (HostUtils.RunningOnOSX)
      {
        using (SuppressDocumentSync())
        {
          UpdateDocumentLinetypes();
        }
      }
    }
    catch (Exception e)
    {
      // Errors anywhere in the import are reported and swallowed. Rows already added stay in the
      // list.
      HostUtils.DebugString("Exception caught during linetype import");
      HostUtils.ExceptionReport(e);
    }
  }

  /// <summary>
  /// Reloads defaults as well as document linetypes, keeps unapplied new and imported rows, and
  /// selects the first row.
  /// </summary>
  public void ReloadButtonCommand()
  {
    LoadLineTypeCollection(false, false);
    SelectedGridViewIndex = 0;
  }

  /// <summary>
  /// Called when the page is shown or hidden. Hiding on macOS removes the document and idle
  /// handlers.
  /// </summary>
  public void OnActivate(bool active)
  {
    if (!active)
    {
      if (HostUtils.RunningOnOSX)
      {
        RhinoDoc.LinetypeTableEvent -= RhinoDoc_LinetypeTableEvent_Sync;
        RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged_Sync;
        RhinoApp.Idle -= SyncFromDoc_Idle;
      }
      return;
    }

    if (Document != null)
    {
      LinetypeScaleValue = Document.Linetypes.LinetypeScale;
    }

    // On Windows only the scale is refreshed; the list is kept as edited until Apply.
    if (HostUtils.RunningOnWindows)
    {
      return;
    }

    LoadLineTypeCollection(true, true);

    // Each handler is removed before it is added, so repeated activation leaves exactly one
    // subscription.
    RhinoDoc.LinetypeTableEvent -= RhinoDoc_LinetypeTableEvent_Sync;
    RhinoDoc.LinetypeTableEvent += RhinoDoc_LinetypeTableEvent_Sync;
    RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged_Sync;
    RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged_Sync;
  }

  /// <summary>
  /// True while this instance writes to the linetype table itself. RhinoDoc_LinetypeTableEvent_Sync
  /// then ignores the events those writes raise.
  /// </summary>
  bool m_self_editing;

  /// <summary>
  /// Restores the previous flag value rather than false on dispose, so nested scopes keep
  /// suppression until the outermost one ends.
  /// </summary>
  sealed class SelfEditScope : IDisposable
  {
    readonly LinetypesViewModel m_vm;
    readonly bool m_previous;
    public SelfEditScope(LinetypesViewModel vm)
    {
      m_vm = vm;
      m_previous = vm.m_self_editing;
      vm.m_self_editing = true;
    }
    public void Dispose() => m_vm.m_self_editing = m_previous;
  }

  /// <summary>
  /// Mac/cross-platform path: while active, mark this instance self-editing so its
  /// own LinetypeTableEvent handler doesn't fire and double-update.
  /// </summary>
  internal IDisposable SuppressDocumentSync() => new SelfEditScope(this);

  /// <summary>
  /// Reacts only to this page's document, not to its own edits and not to sort events. The reload
  /// is deferred to the next idle, and removing before adding keeps a single pending Idle handler.
  /// </summary>
  void RhinoDoc_LinetypeTableEvent_Sync(object sender, LinetypeTableEventArgs e)
  {
    if (!ReferenceEquals(e.Document, Document)) return;
    if (m_self_editing) return;

    // Ignore table sort events.
    if (e.EventType == LinetypeTableEventType.Sorted) return;

    m_pending_linetype_table_refresh = true;
    RhinoApp.Idle -= SyncFromDoc_Idle;
    RhinoApp.Idle += SyncFromDoc_Idle;
  }

  /// <summary>
  /// A document property change refreshes only the scale on the next idle, since the
  /// pending-refresh flag is not set.
  /// </summary>
  void RhinoDoc_DocumentPropertiesChanged_Sync(object sender, DocumentEventArgs e)
  {
    if (!ReferenceEquals(e.Document, Document)) return;
    RhinoApp.Idle -= SyncFromDoc_Idle;
    RhinoApp.Idle += SyncFromDoc_Idle;
  }

  /// <summary>
  /// Runs once per scheduling because it unsubscribes first. UiUpdate is false while reloading, so
  /// the scale setter does not write back to the document; the previous value is restored in
  /// finally.
  /// </summary>
  void SyncFromDoc_Idle(object sender, EventArgs e)
  {
    RhinoApp.Idle -= SyncFromDoc_Idle;
    if (Document == null) return;

    bool prev = UiUpdate;
    UiUpdate = false;
    try
    {
      if (m_pending_linetype_table_refresh)
      {
        m_pending_linetype_table_refresh = false;
        LoadLineTypeCollection(true, true);
      }
      LinetypeScaleValue = Document.Linetypes.LinetypeScale;
    }
    finally { UiUpdate = prev; }
  }

  /// <summary>
  /// Set an objects default linetype base off  index -1 (removing the reference to the linetype index in the m_objects[i].m_attribute_baseData)
  /// </summary>
  void ResetObjectLinetype()
  {
    // Sends each queued object back to linetype index -1. The queue is then cleared so a later
    // apply does not repeat the reset.
    if (ObjectsToResetLinetype != null)
    {
      foreach (RhinoObject o in ObjectsToResetLinetype)
      {
        o.Attributes.LinetypeIndex = -1;
        o.CommitChanges();
      }

      ObjectsToResetLinetype = null;
      Document.Views.Redraw();
    }
  }

  /// <summary>
  /// Set a layers default linetype base off index -1 (removing the reference to the linetype index in the m_layers[i].m_linetype_index)
  /// </summary>
  void ResetLayerLinetype()
  {
    // Sends each queued layer back to linetype index -1, then clears the queue.
    if (LayersToResetLinetype != null)
    {
      foreach (Layer o in LayersToResetLinetype)
      {
        o.LinetypeIndex = -1;
      }

      LayersToResetLinetype = null;
      Document.Views.Redraw();
    }
  }

  /// <summary>
  /// When items are deleted, check which items should be removed from the Model doc.
  /// This is important, we dont want the UI to reflect what is in the model, we want the UI to reflect after hitting 'apply'
  /// </summary>
  void DeleteLinetype()
  {
    // Deletes every queued row's linetype from the table by its current index, then clears the
    // queue.
    if (!DeletedItems.Any())
    {
      return;
    }

    foreach (var item in DeletedItems)
    {
      _ = Document.Linetypes.Delete(item.LineType.Index, true);
    }

    DeletedItems.Clear();
  }

  /// <summary> Remove unused linetypes from the document </summary>
  public void PurgeUnusedLinetypes()
  {
    // Finds rows whose linetype is not referenced by any object, layer or section style.
    // Section-style boundaries count whether set on an object, a layer or the document's styles.
    // Unapplied and undeletable rows are never offered.
    if (Document == null)
    {
      Document = RhinoDoc.ActiveDoc;
    }

    var used_list = new List<LineTypeItem>();

    foreach (var lti in LineTypeCollection)
    {
      if (lti.Import || lti.NewLinetype || !lti.CanDelete)
        continue;

      var lti_index = lti.LineType.Index;

      var used_by_objects = Document.Objects.Any(obj =>
          obj.Attributes.LinetypeIndex == lti_index ||
          (obj.Attributes.GetCustomSectionStyle()?.GetBoundaryLinetype() is Linetype slt && slt.Index == lti_index));
      if (used_by_objects)
        continue;

      var used_by_layers = Document.Layers.Any(layer =>
          layer.LinetypeIndex == lti_index ||
          (layer.GetCustomSectionStyle()?.GetBoundaryLinetype() is Linetype slt && slt.Index == lti_index));
      if (used_by_layers)
        continue;

      var used_by_section_styles = Document.SectionStyles.Any(section_style =>
          section_style.GetBoundaryLinetype() is Linetype slt && slt.Index == lti_index);
      if (used_by_section_styles)
        continue;

      used_list.Add(lti);
    }

    var title = LocalizeString("Purge Linetypes", 3090);

    if (!used_list.Any())
    {
      _ = ShowMessage(LocalizeString("No unused linetypes to remove.", 3117),
                       title, ShowMessageButton.OK, ShowMessageIcon.Information);
      return;
    }

    var message = used_list.Count == 1
      ? LocalizeString("Remove 1 unused linetype?", 3118)
      : string.Format(LocalizeString("Remove {0} unused linetypes?", 3119), used_list.Count);
    var result = ShowMessage(message, title, ShowMessageButton.YesNo, ShowMessageIcon.Question);
    if (result != ShowMessageResult.Yes)
      return;

    // On macOS each linetype is deleted at once, and a row is removed only if its table delete
    // succeeded. Elsewhere the rows are queued in DeletedItems for OnApply.
    if (HostUtils.RunningOnOSX)
    {
      Document.UndoRecordingEnabled = true;
      using (new RhinoDocUndoRecord(Document, title))
      {
        foreach (var lti in used_list)
        {
          if (Document.Linetypes.Delete(lti.LineType.Index, false))
          {
            _ = LineTypeCollection.Remove(lti);
          }
        }
      }

      Document.Views.Redraw();
    }
    else
    {
      DeletedItems.AddRange(used_list);

      foreach (var lti in used_list)
      {
        _ = LineTypeCollection.Remove(lti);
      }
    }

    RaisePropertyChanged(nameof(LineTypeCollection));

    var message_purged = used_list.Count == 1
      ? LocalizeString("Purged 1 unused linetype.", 3120)
      : string.Format(LocalizeString("Purged {0} unused linetypes.", 3341), used_list.Count);

    _ = ShowMessage(message_purged, title, ShowMessageButton.OK, ShowMessageIcon.Information);

  }

  /// <summary>
  /// Add new and imported linetypes to the model doc linetype table
  /// When updating a model document, a temp Rhino doc needs to be used that consolidates all updates to the current document when the users precedes.
  /// </summary>
  public bool AddDocLinetype(LineTypeItem lti)
  {
    // Rows that already exist in the document return true without changes.
    if (!lti.Import && !lti.NewLinetype)
    {
      return true;
    }

    // The row's own LineType gets its segments from the UI text before it is added, then the row
    // is rebound to the table entry and its attributes and taper are written there.
    UpdateNewLinetypeSegmentsFromUiValues(lti);

    var new_index = Document.Linetypes.Add(lti.LineType);

    lti.LineTypeIndex = new_index;
    lti.LineType = Document.Linetypes[new_index];
    lti.Import = false;
    lti.NewLinetype = false;

    UpdateDocumentLinetypePattern(lti.LineType, lti);

    return true;
  }

  /// <summary> Update the pattern attributes of edited doc linetypes. DOES NOT ALLOW TRANSFORMATION. TO TRANSFORM, SAVE AS NEW LINETYPE </summary>
  public bool EditDocLinetype(LineTypeItem lt)
  {
    // Rows that cannot be deleted (system, reference, pattern-locked) are never written, and false
    // is returned for them.
    if (!lt.CanDelete)
    {
      return false;
    }

    // The table entry is looked up by the row's stored LineTypeIndex.
    UpdateDocumentLinetypePattern(Document.Linetypes[lt.LineTypeIndex], lt);

    return true;
  }

  void UpdateDocumentLinetypes()
  {
    // Rows not yet in the document are added; all others are edited in place.
    foreach (var lt in LineTypeCollection)
    {
      if (lt.Import || lt.NewLinetype)
      {
        _ = AddDocLinetype(lt);
      }
      else
      {
        _ = EditDocLinetype(lt);
      }
    }
  }

  /// <summary>
  /// On macOS every edit was already written to the document, so Apply returns straight away.
  /// </summary>
  public bool OnApply()
  {
    if (HostUtils.RunningOnOSX)
    {
      return true;
    }

    UpdatePatternUnitsViewModels();
    // Objects and layers are reset before DeleteLinetype, so nothing points at the linetypes it
    // then removes. Remaining rows are written after that, and the scale is copied last.
    ResetObjectLinetype();
    ResetLayerLinetype();
    DeleteLinetype();
    UpdateDocumentLinetypes();
    Document.Linetypes.LinetypeScale = LinetypeScaleValue;
    Document.Views.Redraw();
    return true;
  }

  /// <summary>
  /// Does nothing. The queues filled for OnApply are left as they are.
  /// </summary>
  public void OnCancel()
  {
  }

  #endregion //commands
}
