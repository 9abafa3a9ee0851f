/*
 * Backs a document properties page that lists the document's section styles and edits the selected
 * one: hatch pattern, scale and rotation, display and print colors for pattern, background fill
 * and boundary, boundary linetype and print widths. Selecting a style copies its values into the
 * page properties while m_setup is set. Each later change writes into the shared SectionStyle
 * object and calls ModifySectionStyle. On macOS that call saves the style to the document table at
 * once, and table events trigger idle rebuilds. On Windows, ModifyAllSectionStyles applies queued
 * deletions, modifications and additions together.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using System.Collections.ObjectModel;
using Rhino.Render;
using Rhino.DocObjects;
using Rhino.UI.ObjectProperties;
using System.Collections.Generic;
using Rhino.UI.Forms;
using Rhino.Commands;
using Rhino.DocObjects.Tables;
using Rhino.UI.DialogPanels;
using System.IO;
using Rhino.UI.ViewModels;
using System.Linq;
using System.Text.RegularExpressions;
using System.Globalization;
using Rhino.UI.Internal;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// Most setters follow one pattern: store the value, write it into SectionStyle, recompute a
  /// *Changed flag against SelectedPreset, then call ModifySectionStyle. The color pickers come in
  /// pairs, an index property and an item property, over a list from GetColorOptions whose last
  /// entry is always the editable Other row.
  /// </summary>
  class SectionStylesViewModel : ViewModel
  {
    /// <summary>
    /// Marker for "no index". It is the HatchIndex of the No Hatch Pattern row and the
    /// BoundaryLinetypeIndex of a style whose boundary follows the layer. It is also the Index
    /// given to copied styles; being negative, that Index sends the copy down the add branch of
    /// ModifySectionStyle.
    /// </summary>
    const int ON_UNSET_INT_INDEX = -2147483647;
    /// <summary>
    /// Display value for BoundaryPlotWeightMillimeters when the Custom boundary linetype has a
    /// width not fixed in millimeters or has taper points. The setter never copies this value to
    /// the style and blanks the width text, so the style keeps its last real plot weight.
    /// </summary>
    const double ON_PRINT_WIDTH_VARIES = -20;

    /// <summary>
    /// Baseline the *Changed flags compare against. While m_setup is set, the background fill index
    /// setters copy the loaded style's fill mode and colors into it, so a freshly loaded style
    /// reports no change for those fields.
    /// </summary>
    SectionStyle m_selected_preset = new SectionStyle();
    /// <summary>
    /// Working style every editing setter writes into. When a row is selected, it is the very
    /// object held in SectionStylesCollection, so edits alter the listed entry itself.
    /// </summary>
    SectionStyle m_section_style = new SectionStyle();

    /// <summary>
    /// Replacing the document rebuilds everything, but only when the runtime serial number differs.
    /// Assigning the same document again, or null while the field is already null, compares equal
    /// and skips the rebuild.
    /// </summary>
    RhinoDoc Document
    {
      get => m_document;
      set
      {
        // Computed before the field is overwritten; the null-conditional reads make a null
        // document on either side compare as a null serial.
        bool changed = value?.RuntimeSerialNumber != m_document?.RuntimeSerialNumber;
        m_document = value;
        if (changed)
        {
          // Runs after the field is set because every loader reads Document.
          ProcessDocumentStyles();
        }
      }
    }

    RhinoDoc m_document;
    /// <summary>
    /// Held weakly so this view model does not keep the options page alive; Page yields null once
    /// the page is collected or when none was given.
    /// </summary>
    System.WeakReference<OptionsDialogPage> m_page;

    OptionsDialogPage Page
    {
      get
      {
        if (m_page == null || !m_page.TryGetTarget(out var page))
          return null;
        return page;
      }
    }

    /// <summary>
    /// Kept as a field because AddImportedSectionStyleHatches reads its pending hatch and style
    /// lists after the modal dialog has closed.
    /// </summary>
    public SectionStylesImportDialog ImportDialog;
    public bool HatchesImportedOrChanged;
    /// <summary>
    /// macOS only: while true, ProcessDocumentStyles returns at once. It is set from
    /// DocumentIsAlive at the end of every rebuild and cleared by the idle handler to force one.
    /// </summary>
    bool m_mac_loaded;

    // Sentinel labels kept as fields so LocalizeString is evaluated at
    // construction time rather than on every method call.
    readonly string m_none = Localization.LocalizeString("None", 3097);
    readonly string m_no_hatch_pattern = Localization.LocalizeString("No Hatch Pattern", 3453);

    /// <summary>
    /// Rows of the boundary linetype combo, rebuilt by GetBoundaryLineType: By Layer at 0, then
    /// Continuous, then the other document linetypes by name, with Custom as the last row.
    /// </summary>
    FilterCollection<ObjectPropertySourceItem> m_boundary_linetype_items = new FilterCollection<ObjectPropertySourceItem>();
    int m_boundary_linetype_selected_index;
    /// <summary>
    /// m_document can still reference a closed document, so aliveness is checked by looking the
    /// serial number up again; the lookup returns null once the document is gone.
    /// </summary>
    bool DocumentIsAlive =>
      m_document != null
      && RhinoDoc.FromRuntimeSerialNumber(m_document.RuntimeSerialNumber) != null;

    /// <summary>
    /// Starting picker source modes. Loading a style through the SectionStyle setter recomputes
    /// them in SyncPickerPropertiesFromSectionStyle, which writes these fields directly so no Apply
    /// method runs.
    /// </summary>
    DisplayAndPrintColorSourceMode m_backfill_display_source_mode = DisplayAndPrintColorSourceMode.Viewport;
    DisplayAndPrintColorSourceMode m_backfill_print_source_mode = DisplayAndPrintColorSourceMode.Viewport;
    DisplayAndPrintColorSourceMode m_boundary_display_source_mode = DisplayAndPrintColorSourceMode.ByObject;
    DisplayAndPrintColorSourceMode m_boundary_print_source_mode = DisplayAndPrintColorSourceMode.ByLayer;
    DisplayAndPrintColorSourceMode m_pattern_display_source_mode = DisplayAndPrintColorSourceMode.ByLayer;
    DisplayAndPrintColorSourceMode m_pattern_print_source_mode = DisplayAndPrintColorSourceMode.ByLayer;

    /// <summary>
    /// Labels for the rows that GetColorOptions and GetBoundaryLineType build. They are display
    /// text only; the rows' Tag strings carry the meaning the setters test.
    /// </summary>
    readonly string m_by_object = Localization.LocalizeString("By Object", 1117);
    readonly string m_by_layer = Localization.LocalizeString("By Layer", 3132);
    readonly string m_custom = Localization.LocalizeString("Custom...", 3134);
    readonly string m_viewport = Localization.LocalizeString("Viewport", 3003);
    readonly string m_black = Localization.LocalizeString("Black", 1230);
    readonly string m_white = Localization.LocalizeString("White", 1231);
    readonly string m_red = Localization.LocalizeString("Red", 1232);
    readonly string m_yellow = Localization.LocalizeString("Yellow", 1233);
    readonly string m_green = Localization.LocalizeString("Green", 1234);
    readonly string m_cyan = Localization.LocalizeString("Cyan", 1235);
    readonly string m_blue = Localization.LocalizeString("Blue", 1236);
    readonly string m_magenta = Localization.LocalizeString("Magenta", 1237);
    readonly string m_other = Localization.LocalizeString("Other", 1238);

    /// <summary>
    /// Document indices of styles removed from the list outside macOS. ProcessDocumentStyles
    /// replaces the list, dropping pending deletions, and ModifyAllSectionStyles consumes and
    /// clears it.
    /// </summary>
    List<int> m_deleted_document_styles = new List<int>();

    /// <summary>
    /// Assigning Document first runs the full rebuild when doc is not null. That rebuild does not
    /// use Page, so the page reference can be stored afterwards. With a null doc no rebuild happens
    /// and the style and hatch collections stay null.
    /// </summary>
    public SectionStylesViewModel(RhinoDoc doc, OptionsDialogPage page)
    {
      Document = doc;
      SetPage(page);
    }
    /// <summary>
    /// Replaces the weak reference; passing null drops it so Page returns null.
    /// </summary>
    public void SetPage(OptionsDialogPage page)
    {
      m_page = page == null
        ? null
        : new System.WeakReference<OptionsDialogPage>(page);
    }

    /// <summary>
    /// Each time a user changes documents, this will refresh the page and the data.
    /// On the Mac, also re-subscribes to the section style table and close document events.
    /// </summary>
    public void RefreshData()
    {
      // On macOS this returns early when the last rebuild ran against a live document, so
      // revisiting the page keeps the current list. The idle handler clears m_mac_loaded when a
      // real rebuild is needed.
      ProcessDocumentStyles();

      // Outside macOS, edits stay on the page until ModifyAllSectionStyles, so no table or close
      // events are watched.
      if (!Rhino.Runtime.HostUtils.RunningOnOSX)
        return;

      // Refresh the boundary-linetype combo against the current document's linetype table.
      GetBoundaryLineType(SectionStyle);

      // Remove the handler first in case we have re-visited this page.
      RhinoDoc.SectionStyleTableEvent -= RhinoDoc_SectionStyleTableEvent;
      RhinoDoc.SectionStyleTableEvent += RhinoDoc_SectionStyleTableEvent;

      // Same remove-then-add step for the close event; RhinoDoc_CloseDocument drops both
      // subscriptions when this page's document closes.
      RhinoDoc.CloseDocument -= RhinoDoc_CloseDocument;
      RhinoDoc.CloseDocument += RhinoDoc_CloseDocument;
    }

    /// <summary>
    /// Both events are static and fire for every document, so closings of other documents are
    /// ignored here.
    /// </summary>
    private void RhinoDoc_CloseDocument(object sender, DocumentEventArgs e)
    {
      if (m_document != null && e.DocumentSerialNumber == m_document.RuntimeSerialNumber)
      {
        RhinoDoc.SectionStyleTableEvent -= RhinoDoc_SectionStyleTableEvent;
        RhinoDoc.CloseDocument -= RhinoDoc_CloseDocument;
      }
    }

    /// <summary>
    /// Filters table changes to this page's document and defers the reaction to the next idle
    /// instead of rebuilding inside the event. If the document has closed, the handler detaches
    /// itself instead.
    /// </summary>
    public void RhinoDoc_SectionStyleTableEvent(object sender, SectionStyleTableEventArgs args)
    {
      if (!DocumentIsAlive)
      {
        // Unsubscribe so stale static references do not keep this ViewModel alive
        RhinoDoc.SectionStyleTableEvent -= RhinoDoc_SectionStyleTableEvent;
        return;
      }

      // Events without a document, or from another document, are dropped.
      if (args?.Document == null || args.Document.RuntimeSerialNumber != m_document.RuntimeSerialNumber)
        return;

      // Idle's EventArgs carry nothing, so the latest table args are kept here for RhinoApp_Idle.
      // A later event arriving before idle replaces an earlier one.
      m_section_style_table_args = args;

      RhinoApp.Idle += RhinoApp_Idle;
    }

    SectionStyleTableEventArgs m_section_style_table_args;

    /// <summary>
    /// Detaches first so each subscription runs once. It then rebuilds, unless the change was a
    /// modification of a style that is not in the list.
    /// </summary>
    private void RhinoApp_Idle(object sender, EventArgs e)
    {
      RhinoApp.Idle -= RhinoApp_Idle;

      if (m_section_style_table_args == null)
        return;

      // Only Modified events are filtered; every other event type falls to the else branch and
      // rebuilds.
      if (m_section_style_table_args.EventType == SectionStyleTableEventType.Modified)
      {
        // Only react to styles that are shown on this page
        int modded_style_index = m_section_style_table_args.NewState.Index;
        // Matched by document table index, so a renamed style is still found.
        if (SectionStylesCollection.FirstOrDefault(c => c.Index == modded_style_index) == null)
          return;

        var _ = m_section_style_table_args.NewState;

        // Changed style might be in use. Rebuild the page
        m_mac_loaded = false; // Simulating page init
        // m_mac_loaded was just cleared, so the rebuild runs on macOS instead of returning at its
        // first check.
        ProcessDocumentStyles();
      }
      else
      {
        // A new style has been added - rebuild the page
        m_mac_loaded = false; // Simulating page init
        ProcessDocumentStyles();
      }
    }

    /// <summary>
    /// This is called when a user changes documents. Will
    /// refresh the section styles, hatch patterns and color lists.
    /// </summary>
    void ProcessDocumentStyles()
    {
      // Other platforms always rebuild; macOS skips once loaded.
      if (Rhino.Runtime.HostUtils.RunningOnOSX && m_mac_loaded)
        return; // Already loaded

      // A fresh list, so deletions queued before this rebuild are discarded and their styles
      // reappear from the document.
      DeletedDocumentStyles = new List<int>();

      // Styles load before hatches, and both must exist before SelectedSectionStyleIndex runs
      // below, because the SectionStyle setter looks up the hatch list and the color lists.
      LoadSectionStyleCollection();
      LoadHatchCollection();

      // Each list gets the current style's color as its Other row. Pattern and boundary lists
      // start with By Object. The background fill lists start with Viewport then None, because
      // includeViewport is true and useByObject false.
      PatternColorItems = GetColorOptions(SectionStyle.HatchPatternColor.ToEto(), false, true);
      BackFillColorItems = GetColorOptions(SectionStyle.BackgroundFillColor.ToEto(), true, false);
      BoundaryColorItems = GetColorOptions(SectionStyle.BoundaryColor.ToEto(), false, true);

      // Print lists use diamond swatches. HatchPatternPrintColorItems drives the print picker;
      // PatternPrintColorItems, built the same way, is read by
      // SyncPickerPropertiesFromSectionStyle.
      HatchPatternPrintColorItems = GetColorOptions(SectionStyle.HatchPatternPrintColor.ToEto(), false, true, true);
      BackFillPrintColorItems = GetColorOptions(SectionStyle.BackgroundFillPrintColor.ToEto(), true, false, true);
      BoundaryPrintColorItems = GetColorOptions(SectionStyle.BoundaryPrintColor.ToEto(), false, true, true);
      PatternPrintColorItems = GetColorOptions(SectionStyle.HatchPatternPrintColor.ToEto(), false, true, true);

      // Rebuilds the linetype rows against the current document and reselects the row for the
      // current style.
      GetBoundaryLineType(SectionStyle);

      // Raised before the selection is restored, so a bound list already shows the new rows.
      RaisePropertyChanged(nameof(SectionStylesCollection));

      if (SectionStylesCollection.Any())
      {
        // An index past the end, or the -1 left by an empty filter, yields null here and resets
        // the selection to the first row. Example: index 5 with three styles loaded selects row 0.
        var selected_section_style = SectionStylesCollection.ElementAtOrDefault(m_selected_section_style_index);

        if (selected_section_style == null)
        {
          SelectedSectionStyleIndex = 0;
        }
      }

      RaisePropertyChanged(nameof(PatternColorItems));
      RaisePropertyChanged(nameof(HatchPatternPrintColorItems));
      RaisePropertyChanged(nameof(HatchPatternPrintColorSelectedIndex));
      RaisePropertyChanged(nameof(BackFillColorItems));
      RaisePropertyChanged(nameof(BoundaryColorItems));
      RaisePropertyChanged(nameof(BoundaryLinetypeSelectedIndex));
      RaisePropertyChanged(nameof(PatternColorSelectedIndex));
      RaisePropertyChanged(nameof(BackFillColorSelectedIndex));
      RaisePropertyChanged(nameof(BackFillPrintColorItems));
      RaisePropertyChanged(nameof(BackFillPrintColorSelectedIndex));
      RaisePropertyChanged(nameof(BoundaryColorSelectedIndex));
      RaisePropertyChanged(nameof(BoundaryPrintColorItems));
      RaisePropertyChanged(nameof(BoundaryPrintColorSelectedIndex));

      // Reassigning the index reloads the selected style into every picker even when the number is
      // unchanged, since the setter does not stop on equal values. With an empty list, index 0
      // yields a new unsaved SectionStyle.
      SelectedSectionStyleIndex = m_selected_section_style_index;
      // A rebuild against a closed document stays unmarked, so the next visit tries again.
      m_mac_loaded = DocumentIsAlive;

      // Raised after the lists and the selection are final.
      SectionStylesReloaded?.Invoke(this, EventArgs.Empty);
    }

    public event EventHandler SectionStylesReloaded;

    FilterCollection<SectionStyle> m_section_styles_collection;
    /// <summary>
    /// Replaces both collections with new instances holding the same style objects, ordered by
    /// name, skipping deleted and unnamed entries. Without a live document the old collections are
    /// kept.
    /// </summary>
    private void LoadSectionStyleCollection()
    {
      if (Document == null)
        return;

      if (!DocumentIsAlive)
        return;

      SectionStylesCollection = new FilterCollection<SectionStyle>();
      StartUpCollection = new FilterCollection<SectionStyle>();

      foreach (var ss in Document.SectionStyles.OrderBy(c => c.Name).Where(c => !c.IsDeleted && c.Name != null).ToList())
      {
        // When two table entries share one index, only the first in name order is kept.
        if (!SectionStylesCollection.Any(c => c.Index == ss.Index))
        {
          SectionStylesCollection.Add(ss);
          StartUpCollection.Add(ss);
        }
      }
    }

    string m_filter_text;
    /// <summary>
    /// Filters the style list by a case-insensitive substring of the name, using invariant lower
    /// case: "sec" keeps "Section Style 01". Setting the same text again does nothing. Otherwise
    /// the selection moves to the first visible row, or to -1 when none match, and the editing
    /// controls follow.
    /// </summary>
    public string FilterText
    {
      get { return m_filter_text; }
      set
      {
        if (!SetProperty(ref m_filter_text, value))
          return;

        // Null or empty text removes the filter, showing every row.
        if (string.IsNullOrEmpty(value))
          SectionStylesCollection.Filter = null;
        else
          SectionStylesCollection.Filter = filter => filter.Name.ToLowerInvariant().Contains(value.ToLowerInvariant());

        SectionStylesCollection.Refresh();

        if (SectionStylesCollection.Any())
          SelectedSectionStyleIndex = 0;
        else
          SelectedSectionStyleIndex = -1;

        ControlsEnabled = SelectedSectionStyleIndex >= 0;
      }
    }

    /// <summary>
    /// Assigning a style pushes each of its fields into the page properties, in order, and many of
    /// those setters write the value back into this same object. A null value is replaced by a new
    /// SectionStyle; that assignment re-enters this setter with a non-null value before the
    /// controls are disabled.
    /// </summary>
    public SectionStyle SectionStyle
    {
      get { return m_section_style; }
      set
      {
        SetProperty(ref m_section_style, value);
        if (SectionStyle == null)
        {
          CanDelete = false;
          SectionStyle = new SectionStyle();
          ControlsEnabled = false;
        }
        else
        {
          Name = SectionStyle.Name;

          // A HatchIndex missing from the list falls back to row 0, No Hatch Pattern.
          // HatchPatternSelectedIndex then writes the unset marker back into the style's
          // HatchIndex.
          var selected_hatch = HatchCollection.FirstOrDefault(c => c.HatchIndex == SectionStyle.HatchIndex);
          HatchPatternSelectedIndex = selected_hatch == null ? 0 : HatchCollection.IndexOf(selected_hatch);

          // The style stores radians and the page shows degrees: π/4 radians shows as 45.
          HatchRotation = Rhino.RhinoMath.ToDegrees(value.HatchRotationRadians);

          HatchScale = value.HatchScale;

          BoundaryWidthScale = value.BoundaryWidthScale;

          BoundaryVisible = value.BoundaryVisible;

          // The Find methods select the row whose color equals the style's, or store the color in
          // the Other row and select that. They run before the source modes are derived, so the
          // lists already hold the style's colors.
          FindPatternColor(SectionStyle.HatchPatternColor.ToEto());

          FindHatchPatternPrintColor(SectionStyle.HatchPatternPrintColor.ToEto());

          FindBackFillColor(SectionStyle.BackgroundFillColor);

          FindBackFillPrintColor(SectionStyle.BackgroundFillPrintColor);

          FindBoundaryFillColor(SectionStyle.BoundaryColor.ToEto());

          FindBoundaryPrintColor(SectionStyle.BoundaryPrintColor.ToEto());

          // BoundaryLinetype must be set before RecomputeBoundaryPrintWidthSentinel below, which
          // inspects it.
          BoundaryLinetype = EffectiveBoundaryLinetype(value);
          BoundaryLinetypeSelectedIndex = GetBoundaryLinetypeSelectedIndex(value);

          // Plot Width: mirror the sentinel back into the combo
          BoundaryPlotWeightMillimeters = SectionStyle.BoundaryPlotWeightMillimeters;
          BoundaryPrintWidthVaries = false;
          RecomputeBoundaryPrintWidthSentinel();
          HatchPatternPlotWeightMillimeters = SectionStyle.HatchPatternPlotWeightMillimeters;
          HatchPrintWidthVaries = false;

          // Closed-curve filling maps to AllowOpenFills true; any other rule shows false.
          AllowOpenFills = SectionStyle.SectionFillRule == Rhino.DocObjects.ObjectSectionFillRule.ClosedCurves;

          // Runs after the Find calls because it matches the style's colors against rows those
          // calls may have changed.
          SyncPickerPropertiesFromSectionStyle();
          // Returns early while m_setup is set. When a style is assigned directly with m_setup
          // clear, this saves it to the document on macOS.
          ModifySectionStyle();
        }
      }
    }

    /// <summary>
    /// The setter raises no change notification; code that replaces the collection raises it
    /// itself.
    /// </summary>
    public FilterCollection<SectionStyle> SectionStylesCollection
    {
      get { return m_section_styles_collection; }
      set { m_section_styles_collection = value; }
    }

    /// <summary>
    /// Filled with the same style objects as SectionStylesCollection on each load; the add, delete,
    /// purge and import commands leave it alone.
    /// </summary>
    FilterCollection<SectionStyle> m_start_up_collection;
    public FilterCollection<SectionStyle> StartUpCollection
    {
      get { return m_start_up_collection; }
      set { m_start_up_collection = value; }
    }

    public List<int> DeletedDocumentStyles
    {
      get { return m_deleted_document_styles; }
      set { m_deleted_document_styles = value; }
    }

    int m_selected_section_style_index;
    /// <summary>
    /// Selecting a row loads that style with m_setup set, so the setter cascade from SectionStyle
    /// neither saves the style nor runs any Apply method. A negative value leaves an empty new
    /// style and disables delete.
    /// </summary>
    public int SelectedSectionStyleIndex
    {
      get { return m_selected_section_style_index; }
      set
      {
        m_setup = true;

        SetProperty(ref m_selected_section_style_index, value);

        // Empty Collection
        if (value < 0)
        {
          CanDelete = false;
          SectionStyle = new SectionStyle();
          return;
        }

        // An index past the end falls back to a new unsaved style instead of throwing: index 7
        // with three rows loads a blank style.
        var selected_style = SectionStylesCollection.ElementAtOrDefault(value) ?? new SectionStyle();

        SectionStyle = selected_style;

        CanDelete = true;

        // Cleared only after the load, so edits the user makes from here on reach
        // ModifySectionStyle.
        m_setup = false;

      }

    }

    /// <summary>
    /// Reference for the *Changed flags. BoundaryVisibleChanged, for example, is true when the
    /// working style's visibility differs from the preset's.
    /// </summary>
    public SectionStyle SelectedPreset
    {
      get { return m_selected_preset; }
      set { SetProperty(ref m_selected_preset, value); }
    }

    /// <summary>
    /// After LoadHatchCollection, row 0 is always No Hatch Pattern, followed by the non-deleted
    /// document patterns in table order.
    /// </summary>
    ObservableCollection<HatchItem> m_hatches;
    public ObservableCollection<HatchItem> HatchCollection
    {
      get { return m_hatches; }
      private set { SetProperty(ref m_hatches, value); }
    }

    int m_hatch_pattern_selected_index;
    /// <summary>
    /// Any value other than -1 must be a valid row; -1, sent when the combo clears, is ignored.
    /// Choosing a different row also saves the style, while reselecting the same row only rewrites
    /// HatchIndex and the dependent flags.
    /// </summary>
    public int HatchPatternSelectedIndex
    {
      get { return m_hatch_pattern_selected_index; }
      set
      {
        // Captured before SetProperty overwrites the field.
        bool same = value == m_hatch_pattern_selected_index;

        SetProperty(ref m_hatch_pattern_selected_index, value);

        if (value == -1) { return; }

        // The style records the row's table index; the No Hatch Pattern row writes the unset
        // marker.
        SectionStyle.HatchIndex = HatchCollection[HatchPatternSelectedIndex].HatchIndex;

        var hatch = HatchCollection[HatchPatternSelectedIndex];

        // SelectedHatchItem maps back to an index by name, so for this row it finds the same index
        // and the two setters stop. When two rows share a name, the later row wins and the
        // selection moves to it.
        SelectedHatchItem = hatch;

        // No hatch pattern is 0 index
        EnableSectionOptions = HatchPatternSelectedIndex > 0;

        // Selection hatches contain random index integers in the combo box
        EnableBackFillControls = SelectedHatchItem?.HatchPattern?.FillType == HatchPatternFillType.Gradient && SelectedHatchItem.HatchIndex != ON_UNSET_INT_INDEX;

        if (!same)
          ModifySectionStyle();
      }
    }

    /// <summary>
    /// Raised with null args whenever the selected item actually changes, before the index is
    /// synchronised.
    /// </summary>
    public event System.ComponentModel.PropertyChangedEventHandler SelectedHatchItemChanged;
    HatchItem m_selected_hatch_item;
    /// <summary>
    /// Setting an item moves HatchPatternSelectedIndex to the last row with the same name.
    /// Assigning an item equal to the current one does nothing.
    /// </summary>
    public HatchItem SelectedHatchItem
    {
      get
      {
        return m_selected_hatch_item;
      }

      set
      {
        if (!SetProperty(ref m_selected_hatch_item, value))
          return;

        SelectedHatchItemChanged?.Invoke(this, null);

        var hp = HatchCollection.LastOrDefault(c => c.Name == m_selected_hatch_item.Name);

        if (hp == null)
          return;

        int indx = HatchCollection.IndexOf(hp);

        if (HatchCollection.ElementAtOrDefault(indx) == null)
          return;

        if (indx != HatchPatternSelectedIndex)
        {
          HatchPatternSelectedIndex = indx;
        }
      }
    }

    double m_hatch_rotation;
    /// <summary>
    /// Degrees on the page, radians in the style. SetProperty compares doubles exactly, so any
    /// different value saves.
    /// </summary>
    public double HatchRotation
    {
      get { return m_hatch_rotation; }
      set
      {
        if (!SetProperty(ref m_hatch_rotation, value))
          return;

        SectionStyle.HatchRotationRadians = Rhino.RhinoMath.ToRadians(value);

        ModifySectionStyle();

      }
    }

    bool m_hatch_rotation_changed;
    public bool HatchRotationChanged
    {
      get { return m_hatch_rotation_changed; }
      set { SetProperty(ref m_hatch_rotation_changed, value); }
    }

    bool m_hatch_scale_changed;

    double m_hatch_scale;
    /// <summary>
    /// Copied to the style as is; only a different value saves.
    /// </summary>
    public double HatchScale
    {
      get { return m_hatch_scale; }
      set
      {
        if (!SetProperty(ref m_hatch_scale, value))
          return;

        SectionStyle.HatchScale = value;

        ModifySectionStyle();
      }
    }

    public bool HatchScaleChanged
    {
      get { return m_hatch_scale_changed; }
      set { SetProperty(ref m_hatch_scale_changed, value); }
    }

    FilterCollection<ObjectPropertySourceItem> m_pattern_color_items;
    public FilterCollection<ObjectPropertySourceItem> PatternColorItems
    {
      get { return m_pattern_color_items; }
      set { SetProperty(ref m_pattern_color_items, value); }
    }

    ObjectPropertySourceItem m_pattern_color_item;
    /// <summary>
    /// Writes the item's color as the style's hatch pattern color and flags a change when it
    /// differs from the preset. Assigning the same item again still writes and saves, since the
    /// SetProperty result is not checked.
    /// </summary>
    public ObjectPropertySourceItem PatternColorItem
    {
      get { return m_pattern_color_item; }
      set
      {
        SetProperty(ref m_pattern_color_item, value);

        SectionStyle.HatchPatternColor = PatternColorItem.Color.ToSystemDrawing();

        PatternColorChanged = value.Color.ToSystemDrawing() != SelectedPreset.HatchPatternColor;

        ModifySectionStyle();
      }
    }

    Color m_pattern_color;
    /// <summary>
    /// Writes the display color without touching the change flag; FindPatternColor uses it to
    /// mirror the selected row.
    /// </summary>
    public Color PatternColor
    {
      get { return m_pattern_color; }
      set
      {
        SetProperty(ref m_pattern_color, value);

        SectionStyle.HatchPatternColor = value.ToSystemDrawing();

        ModifySectionStyle();
      }
    }

    int m_pattern_color_selected_index;

    /// <summary>
    /// Re-applies the row even when the index is unchanged, which the Other picker relies on. -1 is
    /// ignored.
    /// </summary>
    public int PatternColorSelectedIndex
    {
      get { return m_pattern_color_selected_index; }
      set
      {
        SetProperty(ref m_pattern_color_selected_index, value);

        if (value == -1) { return; }

        PatternColorItem = PatternColorItems[value];

        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Acts only while the last row, Other, is selected. The dialog starts from the Other color,
    /// and a transparent white start is shown as opaque white.
    /// </summary>
    void SetPatternOtherColor()
    {
      if (PatternColorSelectedIndex != PatternColorItems.Count - 1)
      {
        return;
      }

      Color startColor = PatternColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        // The first row with an equal color wins, so a picked color that matches a named row
        // selects that row and the Other row keeps its old color.
        var c = PatternColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          PatternColorSelectedIndex = PatternColorItems.IndexOf(c);
          PatternColorItem = PatternColorItems[PatternColorSelectedIndex];
          RaisePropertyChanged("PatternColorItem");
          // Raised again on the UI loop so the combo reads the index after it finishes its own
          // update.
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(PatternColorSelectedIndex));
          });
        }
        else
        {
          // No row matched, so the Other row takes the new color and Refresh redraws the list.
          PatternColorItems[PatternColorItems.Count - 1].Color = newColor;
          PatternColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(PatternColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            // Setting -1 and then the last index makes SetProperty see two real changes, so the
            // combo is notified even though the index was already last.
            PatternColorSelectedIndex = -1;
            PatternColorSelectedIndex = PatternColorItems.Count - 1;
            PatternColorItem = PatternColorItems[PatternColorItems.Count - 1];
          }
        }
        // Runs once more after the dialog; on macOS, with m_setup clear, this writes the final
        // color to the document.
        ModifySectionStyle();
      }
    }

    bool m_pattern_color_changed;
    public bool PatternColorChanged
    {
      get { return m_pattern_color_changed; }
      set { SetProperty(ref m_pattern_color_changed, value); }
    }

    bool m_enable_section_options;
    public bool EnableSectionOptions
    {
      get { return m_enable_section_options; }
      set { SetProperty(ref m_enable_section_options, value); }
    }

    bool m_enable_back_fill_controls;
    public bool EnableBackFillControls
    {
      get { return m_enable_back_fill_controls; }
      set { SetProperty(ref m_enable_back_fill_controls, value); }
    }

    /// <summary>
    /// True while SelectedSectionStyleIndex loads a style. During that time ModifySectionStyle
    /// returns early, the source-mode setters skip their Apply method, and the background fill
    /// index setters copy the loaded values into SelectedPreset.
    /// </summary>
    bool m_setup;
    FilterCollection<ObjectPropertySourceItem> m_back_fill_color_items;
    /// <summary>
    /// The setter raises nothing; ProcessDocumentStyles raises the change after building the list.
    /// </summary>
    public FilterCollection<ObjectPropertySourceItem> BackFillColorItems
    {
      get { return m_back_fill_color_items; }
      set { m_back_fill_color_items = value; }
    }

    int m_back_fill_color_selected_index;
    /// <summary>
    /// The row's Tag decides the fill: "None" and "Viewport" set that mode with a transparent white
    /// color, and any other tag fills solid with the row's color. Rows here are Viewport at 0, None
    /// at 1, then the named colors, with Other last.
    /// </summary>
    public int BackFillColorSelectedIndex
    {
      get { return m_back_fill_color_selected_index; }
      set
      {
        SetProperty(ref m_back_fill_color_selected_index, value);

        if (value == -1) { return; }

        BackFillColorItem = BackFillColorItems[value];

        if (BackFillColorItem.Tag?.ToString() == "None")
        {
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.None;
          SectionStyle.BackgroundFillColor = (Colors.White with { A = 0 }).ToSystemDrawing();

          if (m_setup)
          {
            SelectedPreset.BackgroundFillMode = SectionBackgroundFillMode.None;
            SelectedPreset.BackgroundFillColor = (Colors.White with { A = 0 }).ToSystemDrawing();
          }
        }
        else if (BackFillColorItem.Tag?.ToString() == "Viewport")
        {
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.Viewport;
          SectionStyle.BackgroundFillColor = (Colors.White with { A = 0 }).ToSystemDrawing();

          if (m_setup)
          {
            SelectedPreset.BackgroundFillMode = SectionBackgroundFillMode.Viewport;
            SelectedPreset.BackgroundFillColor = (Colors.White with { A = 0 }).ToSystemDrawing();
          }
        }
        else
        {
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.SolidColor;
          SectionStyle.BackgroundFillColor = BackFillColorItem.Color.ToSystemDrawing();

          if (m_setup)
          {
            SelectedPreset.BackgroundFillMode = SectionBackgroundFillMode.SolidColor;
            SelectedPreset.BackgroundFillColor = (Colors.White with { A = 0 }).ToSystemDrawing();
          }
        }

        // During a load, this final copy overrides the branch values above and leaves the preset
        // equal to the style, so the flag computes false.
        if (m_setup)
          SelectedPreset.BackgroundFillColor = SectionStyle.BackgroundFillColor;

        // Compares both color and mode. Example: a style loaded with solid red and then switched
        // to None differs in both, which sets the flag.
        BackfillColorChanged = SectionStyle.BackgroundFillColor != SelectedPreset.BackgroundFillColor || SectionStyle.BackgroundFillMode != SelectedPreset.BackgroundFillMode;

        ModifySectionStyle();
      }
    }

    ObjectPropertySourceItem m_back_fill_color_item;
    /// <summary>
    /// Mirrors the row's color into BackFillColor; the style is written by the index setter.
    /// </summary>
    public ObjectPropertySourceItem BackFillColorItem
    {
      get { return m_back_fill_color_item; }
      set
      {
        SetProperty(ref m_back_fill_color_item, value);
        BackFillColor = value.Color;
      }
    }

    Color m_back_fill_color;
    public Color BackFillColor
    {
      get { return m_back_fill_color; }
      set
      {
        SetProperty(ref m_back_fill_color, value);
      }
    }

    bool m_backfill_color_changed;
    public bool BackfillColorChanged
    {
      get { return m_backfill_color_changed; }
      set { SetProperty(ref m_backfill_color_changed, value); }
    }

    /// <summary>
    /// Same flow as the pattern Other picker, for the background fill list. Outside macOS, the
    /// index setter alone applies the Other row.
    /// </summary>
    public void BackFillOtherColorPicker()
    {
      if (BackFillColorSelectedIndex != BackFillColorItems.Count - 1)
      {
        return;
      }

      Color startColor = BackFillColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        var c = BackFillColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          BackFillColorSelectedIndex = BackFillColorItems.IndexOf(c);

          BackFillColorItem = BackFillColorItems[BackFillColorSelectedIndex];

          RaisePropertyChanged("BackFillColorItem");
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(BackFillColorSelectedIndex));
          });
        }
        else
        {
          BackFillColorItems[BackFillColorItems.Count - 1].Color = newColor;
          BackFillColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(BackFillColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            BackFillColorSelectedIndex = -1;
            BackFillColorSelectedIndex = BackFillColorItems.Count - 1;
          }
        }
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// With a matching color, the style's fill mode chooses the row: Viewport and None select their
    /// tagged rows whatever the color, and solid fills select the matched row. Example: solid
    /// opaque red selects row 4, Red. Without a match, the color goes into the Other row.
    /// </summary>
    void FindBackFillColor(System.Drawing.Color color)
    {
      var c = BackFillColorItems.FirstOrDefault(c => c.Color == color.ToEto());
      if (c != null)
      {
        if (SectionStyle.BackgroundFillMode == SectionBackgroundFillMode.Viewport)
        {
          var useSame = BackFillColorItems.FirstOrDefault(c => c.Tag.Equals("Viewport"));

          if (useSame != null)
          {
            BackFillColorSelectedIndex = BackFillColorItems.IndexOf(useSame);
          }
        }
        else if (SectionStyle.BackgroundFillMode == SectionBackgroundFillMode.None)
        {
          var noFill = BackFillColorItems.FirstOrDefault(c => c.Tag.Equals("None"));

          if (noFill != null)
          {
            BackFillColorSelectedIndex = BackFillColorItems.IndexOf(noFill);
          }
        }
        else
        {
          BackFillColorSelectedIndex = BackFillColorItems.IndexOf(c);
        }

        BackFillColorItem = BackFillColorItems[BackFillColorSelectedIndex];
        BackFillColor = BackFillColorItem.Color;

        if (BoundaryColorSelectedIndex > 1)
          SectionStyle.BackgroundFillColor = BackFillColor.ToSystemDrawing();

        RaisePropertyChanged("BackFillColorItem");
      }
      else
      {
        // No row matched: Other takes the color and the style is written directly.
        BackFillColorItems[BackFillColorItems.Count - 1].Color = color.ToEto();
        BackFillColor = color.ToEto();
        SectionStyle.BackgroundFillColor = BackFillColor.ToSystemDrawing();

        BackFillColorItems.Refresh();
        // Selecting row 1, None, and then the last row forces two change notifications. The second
        // selection writes a solid fill with the Other color, overriding what row 1 applied.
        BackFillColorSelectedIndex = 1;
        BackFillColorSelectedIndex = BackFillColorItems.Count - 1;
        RaisePropertyChanged(nameof(BackFillColorSelectedIndex));
      }
    }

    /// <summary>
    /// While a style loads only the field changes; afterwards the mode is applied to the style and
    /// saved.
    /// </summary>
    public DisplayAndPrintColorSourceMode BackFillDisplaySourceMode
    {
      get => m_backfill_display_source_mode;
      set
      {
        if (!SetProperty(ref m_backfill_display_source_mode, value))
          return;
        if (!m_setup)
          ApplyBackFillDisplaySource();
        ModifySectionStyle();
      }
    }

    Color m_backfill_display_color;
    /// <summary>
    /// Writes the style only in Color mode. In other modes the value is remembered for a later
    /// switch to Color.
    /// </summary>
    public Color BackFillDisplayColor
    {
      get => m_backfill_display_color;
      set
      {
        if (!SetProperty(ref m_backfill_display_color, value))
          return;
        if (m_backfill_display_source_mode == DisplayAndPrintColorSourceMode.Color)
        {
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.SolidColor;
          SectionStyle.BackgroundFillColor = value.ToSystemDrawing();
        }
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Gated like the display mode: applied and saved only outside a load.
    /// </summary>
    public DisplayAndPrintColorSourceMode BackFillPrintSourceMode
    {
      get => m_backfill_print_source_mode;
      set
      {
        if (!SetProperty(ref m_backfill_print_source_mode, value))
          return;
        if (!m_setup)
          ApplyBackFillPrintSource();
        ModifySectionStyle();
      }
    }

    Color m_backfill_print_color_value;
    /// <summary>
    /// Only Color mode writes this value into the style's print color.
    /// </summary>
    public Color BackFillPrintColorValue
    {
      get => m_backfill_print_color_value;
      set
      {
        if (!SetProperty(ref m_backfill_print_color_value, value))
          return;
        if (m_backfill_print_source_mode == DisplayAndPrintColorSourceMode.Color)
          SectionStyle.BackgroundFillPrintColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Maps a source mode onto the style's fill mode. By Layer and By Object have no case and leave
    /// the style as it is.
    /// </summary>
    void ApplyBackFillDisplaySource()
    {
      switch (m_backfill_display_source_mode)
      {
        case DisplayAndPrintColorSourceMode.Viewport:
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.Viewport;
          break;
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.SolidColor;
          SectionStyle.BackgroundFillColor = m_backfill_display_color.ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.None:
          SectionStyle.BackgroundFillMode = SectionBackgroundFillMode.None;
          break;
      }
    }

    /// <summary>
    /// Every mode except Color clears the print color to transparent white, the value this page
    /// writes when a color is not explicit; Color writes the remembered value.
    /// </summary>
    void ApplyBackFillPrintSource()
    {
      switch (m_backfill_print_source_mode)
      {
        case DisplayAndPrintColorSourceMode.ByLayer:
        case DisplayAndPrintColorSourceMode.ByObject:
        case DisplayAndPrintColorSourceMode.Viewport:
        case DisplayAndPrintColorSourceMode.None:
          SectionStyle.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.BackgroundFillPrintColor = m_backfill_print_color_value.ToSystemDrawing();
          break;
      }
    }

    /// <summary>
    /// Same gating as the background fill modes: applied only outside a load.
    /// </summary>
    public DisplayAndPrintColorSourceMode BoundaryDisplaySourceMode
    {
      get => m_boundary_display_source_mode;
      set
      {
        if (!SetProperty(ref m_boundary_display_source_mode, value))
          return;
        if (!m_setup)
          ApplyBoundaryDisplaySource();
        ModifySectionStyle();
      }
    }

    Color m_boundary_display_color_value;
    /// <summary>
    /// Written to the style's boundary color only in Color mode.
    /// </summary>
    public Color BoundaryDisplayColorValue
    {
      get => m_boundary_display_color_value;
      set
      {
        if (!SetProperty(ref m_boundary_display_color_value, value))
          return;
        if (m_boundary_display_source_mode == DisplayAndPrintColorSourceMode.Color)
          SectionStyle.BoundaryColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Applied and saved only outside a load.
    /// </summary>
    public DisplayAndPrintColorSourceMode BoundaryPrintSourceMode
    {
      get => m_boundary_print_source_mode;
      set
      {
        if (!SetProperty(ref m_boundary_print_source_mode, value))
          return;
        if (!m_setup)
          ApplyBoundaryPrintSource();
        ModifySectionStyle();
      }
    }

    Color m_boundary_print_color_value;
    /// <summary>
    /// Written to the boundary print color only in Color mode.
    /// </summary>
    public Color BoundaryPrintColorValue
    {
      get => m_boundary_print_color_value;
      set
      {
        if (!SetProperty(ref m_boundary_print_color_value, value))
          return;
        if (m_boundary_print_source_mode == DisplayAndPrintColorSourceMode.Color)
          SectionStyle.BoundaryPrintColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Color writes the remembered color, and By Layer and By Object write transparent white;
    /// Viewport and None leave the style unchanged.
    /// </summary>
    void ApplyBoundaryDisplaySource()
    {
      switch (m_boundary_display_source_mode)
      {
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.BoundaryColor = m_boundary_display_color_value.ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.ByLayer:
        case DisplayAndPrintColorSourceMode.ByObject:
          var clear = Colors.White with { A = 0 };
          SectionStyle.BoundaryColor = clear.ToSystemDrawing();
          break;
      }
    }

    /// <summary>
    /// Same mapping as the display variant, applied to the boundary print color.
    /// </summary>
    void ApplyBoundaryPrintSource()
    {
      switch (m_boundary_print_source_mode)
      {
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.BoundaryPrintColor = m_boundary_print_color_value.ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.ByLayer:
        case DisplayAndPrintColorSourceMode.ByObject:
          var clear = Colors.White with { A = 0 };
          SectionStyle.BoundaryPrintColor = clear.ToSystemDrawing();
          break;
      }
    }

    /// <summary>
    /// Color from layer maps to By Layer, color from parent to By Object, and every other source to
    /// Color.
    /// </summary>
    public static DisplayAndPrintColorSourceMode FromObjectColorSource(ObjectColorSource src)
    {
      switch (src)
      {
        case ObjectColorSource.ColorFromLayer: return DisplayAndPrintColorSourceMode.ByLayer;
        case ObjectColorSource.ColorFromParent: return DisplayAndPrintColorSourceMode.ByObject;
        default: return DisplayAndPrintColorSourceMode.Color;
      }
    }

    /// <summary>
    /// Same mapping for plot color sources.
    /// </summary>
    public static DisplayAndPrintColorSourceMode FromPlotColorSource(ObjectPlotColorSource src)
    {
      switch (src)
      {
        case ObjectPlotColorSource.PlotColorFromLayer: return DisplayAndPrintColorSourceMode.ByLayer;
        case ObjectPlotColorSource.PlotColorFromParent: return DisplayAndPrintColorSourceMode.ByObject;
        default: return DisplayAndPrintColorSourceMode.Color;
      }
    }

    /// <summary>
    /// Unknown fill modes fall back to Viewport, the same as the Viewport case.
    /// </summary>
    public static DisplayAndPrintColorSourceMode FromBackFillMode(SectionBackgroundFillMode mode)
    {
      switch (mode)
      {
        case SectionBackgroundFillMode.None: return DisplayAndPrintColorSourceMode.None;
        case SectionBackgroundFillMode.Viewport: return DisplayAndPrintColorSourceMode.Viewport;
        case SectionBackgroundFillMode.SolidColor: return DisplayAndPrintColorSourceMode.Color;
        default: return DisplayAndPrintColorSourceMode.Viewport;
      }
    }

    bool m_boundary_visible_changed;
    bool m_boundary_width_changed;
    double m_boundary_width_scale;

    bool m_boundary_visible;
    /// <summary>
    /// Only a changed value is written, flagged against the preset and saved.
    /// </summary>
    public bool BoundaryVisible
    {
      get { return m_boundary_visible; }
      set
      {
        if (!SetProperty(ref m_boundary_visible, value))
          return;

        SectionStyle.BoundaryVisible = value;

        BoundaryVisibleChanged = SectionStyle.BoundaryVisible != SelectedPreset.BoundaryVisible;

        ModifySectionStyle();
      }
    }

    public bool BoundaryVisibleChanged
    {
      get { return m_boundary_visible_changed; }
      set { SetProperty(ref m_boundary_visible_changed, value); }
    }

    /// <summary>
    /// Compared with the preset within RhinoMath.ZeroTolerance, so rounding-level differences do
    /// not raise the flag.
    /// </summary>
    public double BoundaryWidthScale
    {
      get { return m_boundary_width_scale; }
      set
      {
        if (!SetProperty(ref m_boundary_width_scale, value))
          return;

        SectionStyle.BoundaryWidthScale = value;

        BoundaryWidthChanged = Rhino.RhinoMath.EpsilonEquals(SectionStyle.BoundaryWidthScale, SelectedPreset.BoundaryWidthScale, Rhino.RhinoMath.ZeroTolerance) == false;

        ModifySectionStyle();
      }
    }

    public bool BoundaryWidthChanged
    {
      get { return m_boundary_width_changed; }
      set { SetProperty(ref m_boundary_width_changed, value); }
    }

    ObjectPropertySourceItem m_boundary_color_item;
    bool m_boundary_color_changed;
    /// <summary>
    /// Sets the change flag only; BoundaryColorSelectedIndex writes the color into the style.
    /// </summary>
    public ObjectPropertySourceItem BoundaryColorItem
    {
      get { return m_boundary_color_item; }
      set
      {
        SetProperty(ref m_boundary_color_item, value);
        BoundaryColorChanged = value.Color.ToSystemDrawing() != SelectedPreset.BoundaryColor;
      }
    }
    Color m_boundary_color;
    /// <summary>
    /// Display mirror of the selected boundary row's color, set by FindBoundaryFillColor.
    /// </summary>
    public Color BoundaryColor
    {
      get { return m_boundary_color; }
      set { SetProperty(ref m_boundary_color, value); }
    }

    public bool BoundaryColorChanged
    {
      get { return m_boundary_color_changed; }
      set { SetProperty(ref m_boundary_color_changed, value); }
    }

    FilterCollection<ObjectPropertySourceItem> m_boundary_color_items;
    /// <summary>
    /// The setter raises nothing; ProcessDocumentStyles raises the change after building the list.
    /// </summary>
    public FilterCollection<ObjectPropertySourceItem> BoundaryColorItems
    {
      get { return m_boundary_color_items; }
      set { m_boundary_color_items = value; }
    }

    int m_boundary_color_selected_index;
    /// <summary>
    /// Writes the chosen row's color as the boundary color. This includes the By Object row, whose
    /// color is that of a default SectionStyle; SyncPickerPropertiesFromSectionStyle reads that
    /// color back as By Object.
    /// </summary>
    public int BoundaryColorSelectedIndex
    {
      get { return m_boundary_color_selected_index; }
      set
      {
        SetProperty(ref m_boundary_color_selected_index, value);

        if (value == -1) { return; }

        BoundaryColorItem = BoundaryColorItems[value];

        SectionStyle.BoundaryColor = BoundaryColorItem.Color.ToSystemDrawing();

        BoundaryColorChanged = SectionStyle.BoundaryColor != SelectedPreset.BoundaryColor;

        ModifySectionStyle();

      }
    }

    /// <summary>
    /// Other picker for the boundary list. It does not call ModifySectionStyle itself; the index
    /// setter it runs does.
    /// </summary>
    void SetBoundaryOtherColor()
    {
      if (BoundaryColorSelectedIndex != BoundaryColorItems.Count - 1)
      {
        return;
      }

      Color startColor = BoundaryColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        var c = BoundaryColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          BoundaryColorSelectedIndex = BoundaryColorItems.IndexOf(c);

          BoundaryColorItem = BoundaryColorItems[BoundaryColorSelectedIndex];

          RaisePropertyChanged("BoundaryColorItem");
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(BoundaryColorSelectedIndex));
          });
        }
        else
        {
          BoundaryColorItems[BoundaryColorItems.Count - 1].Color = newColor;
          BoundaryColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(BoundaryColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            BoundaryColorSelectedIndex = -1;
            BoundaryColorSelectedIndex = BoundaryColorItems.Count - 1;
          }

          // The flag is recomputed on the UI loop, after the index changes above have run.
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            BoundaryColorChanged = SectionStyle.BoundaryColor != SelectedPreset.BoundaryColor;
          });
        }
      }
    }

    /// <summary>
    /// Selects the row with an equal color, or stores the color in Other. Row 0, By Object, carries
    /// the default boundary color, so a style with that color selects By Object.
    /// </summary>
    void FindBoundaryFillColor(Color color)
    {
      var c = BoundaryColorItems.FirstOrDefault(c => c.Color == color);
      if (c != null)
      {
        BoundaryColorSelectedIndex = BoundaryColorItems.IndexOf(c);

        BoundaryColorItem = BoundaryColorItems[BoundaryColorSelectedIndex];

        BoundaryColor = BoundaryColorItem.Color;

        SectionStyle.BoundaryColor = BoundaryColor.ToSystemDrawing();

        RaisePropertyChanged("BoundaryColorItem");
      }
      else
      {
        BoundaryColorItems[BoundaryColorItems.Count - 1].Color = color;
        BoundaryColor = color;
        SectionStyle.BoundaryColor = BoundaryColor.ToSystemDrawing();

        BoundaryColorItems.Refresh();
        BoundaryColorSelectedIndex = 1;
        BoundaryColorSelectedIndex = BoundaryColorItems.Count - 1;
        RaisePropertyChanged(nameof(BoundaryColorSelectedIndex));
      }
    }

    void FindPatternColor(Color color)
    {
      var c = PatternColorItems.FirstOrDefault(c => c.Color == color);

      if (c != null)
      {
        PatternColorSelectedIndex = PatternColorItems.IndexOf(c);

        PatternColorItem = PatternColorItems[PatternColorSelectedIndex];
        PatternColor = PatternColorItem.Color;

        SectionStyle.HatchPatternColor = PatternColor.ToSystemDrawing();

        RaisePropertyChanged("PatternColorItem");
      }
      else
      {
        PatternColorItems[PatternColorItems.Count - 1].Color = color;
        PatternColor = color;

        SectionStyle.HatchPatternColor = PatternColor.ToSystemDrawing();

        PatternColorItems.Refresh();
        // Row 1 is Black in this list. The detour makes the last-row selection a real change so
        // the combo updates, and the second assignment rewrites the style with the Other color.
        PatternColorSelectedIndex = 1;
        PatternColorSelectedIndex = PatternColorItems.Count - 1;
        RaisePropertyChanged(nameof(PatternColorSelectedIndex));
      }
    }

    FilterCollection<ObjectPropertySourceItem> m_pattern_print_color_items;
    /// <summary>
    /// Built like HatchPatternPrintColorItems; SyncPickerPropertiesFromSectionStyle matches against
    /// it to decide the pattern print source mode.
    /// </summary>
    public FilterCollection<ObjectPropertySourceItem> PatternPrintColorItems
    {
      get { return m_pattern_print_color_items; }
      set { SetProperty(ref m_pattern_print_color_items, value); }
    }

    // Sync the picker states from SectionStyle without re-writing SectionStyle.
    // Pattern and boundary pickers resolve to ByObject or Color.
    public void SyncPickerPropertiesFromSectionStyle()
    {
      // A color equal to the By Object row's color means By Object. Any other color, matched or
      // not, means Color, so By Layer is never derived here. Backing fields are written directly
      // so no Apply method or save runs, and notifications are raised by hand.
      var dispMatch = PatternColorItems.FirstOrDefault(c => c.Color == SectionStyle.HatchPatternColor.ToEto());
      m_pattern_display_source_mode = (dispMatch?.Tag?.ToString() == "ByObject")
        ? DisplayAndPrintColorSourceMode.ByObject
        : DisplayAndPrintColorSourceMode.Color;
      // In modes other than Color, the remembered color is reset to black.
      m_pattern_display_color = m_pattern_display_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.HatchPatternColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(PatternDisplaySourceMode));
      RaisePropertyChanged(nameof(PatternDisplayColor));

      var printMatch = PatternPrintColorItems.FirstOrDefault(c => c.Color == SectionStyle.HatchPatternPrintColor.ToEto());
      m_pattern_print_source_mode = (printMatch?.Tag?.ToString() == "ByObject")
        ? DisplayAndPrintColorSourceMode.ByObject
        : DisplayAndPrintColorSourceMode.Color;
      m_pattern_print_color_value = m_pattern_print_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.HatchPatternPrintColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(PatternPrintSourceMode));
      RaisePropertyChanged(nameof(PatternPrintColorValue));

      // BackFill
      m_backfill_display_source_mode = FromBackFillMode(SectionStyle.BackgroundFillMode);
      // Fill modes None, Viewport and SolidColor map to None, Viewport and Color.
      m_backfill_display_color = m_backfill_display_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.BackgroundFillColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(BackFillDisplaySourceMode));
      RaisePropertyChanged(nameof(BackFillDisplayColor));
      var bfPrintMatch = BackFillPrintColorItems.FirstOrDefault(c => c.Color == SectionStyle.BackgroundFillPrintColor.ToEto());
      var bfPrintTag = bfPrintMatch?.Tag?.ToString();
      // The print source is None when the fill itself is None. Otherwise, a print color matching
      // the None or Viewport row means Viewport and any other color means Color. Example: a solid
      // fill whose print color equals the Red row gives Color.
      m_backfill_print_source_mode = SectionStyle.BackgroundFillMode == SectionBackgroundFillMode.None
        ? DisplayAndPrintColorSourceMode.None
        : (bfPrintTag == "None" || bfPrintTag == "Viewport")
          ? DisplayAndPrintColorSourceMode.Viewport
          : DisplayAndPrintColorSourceMode.Color;
      m_backfill_print_color_value = m_backfill_print_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.BackgroundFillPrintColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(BackFillPrintSourceMode));
      RaisePropertyChanged(nameof(BackFillPrintColorValue));

      // Boundary
      var bndDispMatch = BoundaryColorItems.FirstOrDefault(c => c.Color == SectionStyle.BoundaryColor.ToEto());
      // Boundary display and print follow the pattern rule: a color equal to the By Object row's
      // color means By Object, anything else means Color.
      m_boundary_display_source_mode = (bndDispMatch?.Tag?.ToString() == "ByObject")
        ? DisplayAndPrintColorSourceMode.ByObject
        : DisplayAndPrintColorSourceMode.Color;
      m_boundary_display_color_value = m_boundary_display_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.BoundaryColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(BoundaryDisplaySourceMode));
      RaisePropertyChanged(nameof(BoundaryDisplayColorValue));

      var bndPrintMatch = BoundaryPrintColorItems.FirstOrDefault(c => c.Color == SectionStyle.BoundaryPrintColor.ToEto());
      m_boundary_print_source_mode = (bndPrintMatch?.Tag?.ToString() == "ByObject")
        ? DisplayAndPrintColorSourceMode.ByObject
        : DisplayAndPrintColorSourceMode.Color;
      m_boundary_print_color_value = m_boundary_print_source_mode == DisplayAndPrintColorSourceMode.Color
        ? SectionStyle.BoundaryPrintColor.ToEto()
        : Colors.Black;
      RaisePropertyChanged(nameof(BoundaryPrintSourceMode));
      RaisePropertyChanged(nameof(BoundaryPrintColorValue));
    }

    FilterCollection<ObjectPropertySourceItem> m_hatch_pattern_print_color_items;
    public FilterCollection<ObjectPropertySourceItem> HatchPatternPrintColorItems
    {
      get { return m_hatch_pattern_print_color_items; }
      set { SetProperty(ref m_hatch_pattern_print_color_items, value); }
    }

    ObjectPropertySourceItem m_hatch_pattern_print_color_item;
    /// <summary>
    /// Writes the print color, flags a difference from the preset and saves, even when the same
    /// item is assigned again.
    /// </summary>
    public ObjectPropertySourceItem HatchPatternPrintColorItem
    {
      get { return m_hatch_pattern_print_color_item; }
      set
      {
        SetProperty(ref m_hatch_pattern_print_color_item, value);

        SectionStyle.HatchPatternPrintColor = HatchPatternPrintColorItem.Color.ToSystemDrawing();

        HatchPatternPrintColorChanged = value.Color.ToSystemDrawing() != SelectedPreset.HatchPatternPrintColor;

        ModifySectionStyle();
      }
    }

    Color m_hatch_pattern_print_color;
    /// <summary>
    /// Writes the print color without a change flag; FindHatchPatternPrintColor uses it.
    /// </summary>
    public Color HatchPatternPrintColor
    {
      get { return m_hatch_pattern_print_color; }
      set
      {
        SetProperty(ref m_hatch_pattern_print_color, value);

        SectionStyle.HatchPatternPrintColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    int m_hatch_pattern_print_color_selected_index;
    /// <summary>
    /// -1 is ignored. Any other index must be a valid row and is re-applied even when unchanged.
    /// </summary>
    public int HatchPatternPrintColorSelectedIndex
    {
      get { return m_hatch_pattern_print_color_selected_index; }
      set
      {
        SetProperty(ref m_hatch_pattern_print_color_selected_index, value);

        if (value == -1) { return; }

        HatchPatternPrintColorItem = HatchPatternPrintColorItems[value];

        ModifySectionStyle();

      }
    }

    /// <summary>
    /// Print variant of the Other picker. Outside macOS it also re-assigns the item explicitly
    /// after the index round trip.
    /// </summary>
    void SetHatchPatternPrintOtherColor()
    {
      if (HatchPatternPrintColorSelectedIndex != HatchPatternPrintColorItems.Count - 1)
      {
        return;
      }

      Color startColor = HatchPatternPrintColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        var c = HatchPatternPrintColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          HatchPatternPrintColorSelectedIndex = HatchPatternPrintColorItems.IndexOf(c);
          HatchPatternPrintColorItem = HatchPatternPrintColorItems[HatchPatternPrintColorSelectedIndex];
          RaisePropertyChanged("HatchPatternPrintColorItem");
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(HatchPatternPrintColorSelectedIndex));
          });
        }
        else
        {
          HatchPatternPrintColorItems[HatchPatternPrintColorItems.Count - 1].Color = newColor;
          HatchPatternPrintColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(HatchPatternPrintColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            HatchPatternPrintColorSelectedIndex = -1;
            HatchPatternPrintColorSelectedIndex = HatchPatternPrintColorItems.Count - 1;
            HatchPatternPrintColorItem = HatchPatternPrintColorItems[HatchPatternPrintColorItems.Count - 1];
          }
        }
        ModifySectionStyle();
      }
    }

    bool m_hatch_pattern_print_color_changed;
    public bool HatchPatternPrintColorChanged
    {
      get { return m_hatch_pattern_print_color_changed; }
      set { SetProperty(ref m_hatch_pattern_print_color_changed, value); }
    }

    /// <summary>
    /// Selects the matching print row or stores the color in Other, the same way as
    /// FindPatternColor.
    /// </summary>
    void FindHatchPatternPrintColor(Color color)
    {
      var c = HatchPatternPrintColorItems.FirstOrDefault(c => c.Color == color);
      if (c != null)
      {
        HatchPatternPrintColorSelectedIndex = HatchPatternPrintColorItems.IndexOf(c);

        HatchPatternPrintColorItem = HatchPatternPrintColorItems[HatchPatternPrintColorSelectedIndex];

        HatchPatternPrintColor = HatchPatternPrintColorItem.Color;

        SectionStyle.HatchPatternPrintColor = HatchPatternPrintColor.ToSystemDrawing();

        RaisePropertyChanged("HatchPatternPrintColorItem");
      }
      else
      {
        HatchPatternPrintColorItems[HatchPatternPrintColorItems.Count - 1].Color = color;
        HatchPatternPrintColor = color;
        SectionStyle.HatchPatternPrintColor = HatchPatternPrintColor.ToSystemDrawing();

        HatchPatternPrintColorItems.Refresh();
        HatchPatternPrintColorSelectedIndex = 1;
        HatchPatternPrintColorSelectedIndex = HatchPatternPrintColorItems.Count - 1;
        RaisePropertyChanged(nameof(HatchPatternPrintColorSelectedIndex));
      }
    }

    FilterCollection<ObjectPropertySourceItem> m_back_fill_print_color_items;
    public FilterCollection<ObjectPropertySourceItem> BackFillPrintColorItems
    {
      get { return m_back_fill_print_color_items; }
      set { SetProperty(ref m_back_fill_print_color_items, value); }
    }

    int m_back_fill_print_color_selected_index;
    /// <summary>
    /// Tags "None" and "Viewport" set a transparent white print color; other rows print in their
    /// own color. During a load the preset is made equal to the style, so the flag starts false.
    /// </summary>
    public int BackFillPrintColorSelectedIndex
    {
      get { return m_back_fill_print_color_selected_index; }
      set
      {
        SetProperty(ref m_back_fill_print_color_selected_index, value);

        if (value == -1) { return; }

        BackFillPrintColorItem = BackFillPrintColorItems[value];

        if (BackFillPrintColorItem.Tag?.ToString() == "None")
        {
          SectionStyle.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();

          if (m_setup)
            SelectedPreset.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();

        }
        else if (BackFillPrintColorItem.Tag?.ToString() == "Viewport")
        {
          SectionStyle.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();

          if (m_setup)
            SelectedPreset.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();

        }
        else
        {
          SectionStyle.BackgroundFillPrintColor = BackFillPrintColorItem.Color.ToSystemDrawing();

          if (m_setup)
            SelectedPreset.BackgroundFillPrintColor = (Colors.White with { A = 0 }).ToSystemDrawing();
        }

        if (m_setup)
          SelectedPreset.BackgroundFillPrintColor = SectionStyle.BackgroundFillPrintColor;

        BackFillPrintColorChanged = SectionStyle.BackgroundFillPrintColor != SelectedPreset.BackgroundFillPrintColor;

        ModifySectionStyle();
      }
    }

    ObjectPropertySourceItem m_back_fill_print_color_item;
    /// <summary>
    /// Mirrors the row's color only; the index setter writes the style.
    /// </summary>
    public ObjectPropertySourceItem BackFillPrintColorItem
    {
      get { return m_back_fill_print_color_item; }
      set
      {
        SetProperty(ref m_back_fill_print_color_item, value);
        BackFillPrintColor = value.Color;
      }
    }

    Color m_back_fill_print_color;
    public Color BackFillPrintColor
    {
      get { return m_back_fill_print_color; }
      set
      {
        SetProperty(ref m_back_fill_print_color, value);
      }
    }

    bool m_back_fill_print_color_changed;
    public bool BackFillPrintColorChanged
    {
      get { return m_back_fill_print_color_changed; }
      set { SetProperty(ref m_back_fill_print_color_changed, value); }
    }

    /// <summary>
    /// Other picker for the background fill print list, following the same flow as
    /// BackFillOtherColorPicker.
    /// </summary>
    public void BackFillPrintOtherColorPicker()
    {
      if (BackFillPrintColorSelectedIndex != BackFillPrintColorItems.Count - 1)
      {
        return;
      }

      Color startColor = BackFillPrintColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        var c = BackFillPrintColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          BackFillPrintColorSelectedIndex = BackFillPrintColorItems.IndexOf(c);

          BackFillPrintColorItem = BackFillPrintColorItems[BackFillPrintColorSelectedIndex];

          RaisePropertyChanged("BackFillPrintColorItem");
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(BackFillPrintColorSelectedIndex));
          });
        }
        else
        {
          BackFillPrintColorItems[BackFillPrintColorItems.Count - 1].Color = newColor;
          BackFillPrintColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(BackFillPrintColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            BackFillPrintColorSelectedIndex = -1;
            BackFillPrintColorSelectedIndex = BackFillPrintColorItems.Count - 1;
          }
        }
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Unlike the other Find methods, the matched branch leaves the style write to the index
    /// setter, which takes the color from the row.
    /// </summary>
    void FindBackFillPrintColor(System.Drawing.Color color)
    {
      var c = BackFillPrintColorItems.FirstOrDefault(c => c.Color == color.ToEto());
      if (c != null)
      {
        BackFillPrintColorSelectedIndex = BackFillPrintColorItems.IndexOf(c);

        BackFillPrintColorItem = BackFillPrintColorItems[BackFillPrintColorSelectedIndex];

        BackFillPrintColor = BackFillPrintColorItem.Color;

        RaisePropertyChanged("BackFillPrintColorItem");
      }
      else
      {
        BackFillPrintColorItems[BackFillPrintColorItems.Count - 1].Color = color.ToEto();
        BackFillPrintColor = color.ToEto();
        BackFillPrintColorItems.Refresh();
        BackFillPrintColorSelectedIndex = 1;
        BackFillPrintColorSelectedIndex = BackFillPrintColorItems.Count - 1;
        RaisePropertyChanged(nameof(BackFillPrintColorSelectedIndex));
      }
    }
    FilterCollection<ObjectPropertySourceItem> m_boundary_print_color_items;
    public FilterCollection<ObjectPropertySourceItem> BoundaryPrintColorItems
    {
      get { return m_boundary_print_color_items; }
      set { SetProperty(ref m_boundary_print_color_items, value); }
    }

    int m_boundary_print_color_selected_index;
    /// <summary>
    /// Writes the row's color as the boundary print color, flags it against the preset and saves.
    /// </summary>
    public int BoundaryPrintColorSelectedIndex
    {
      get { return m_boundary_print_color_selected_index; }
      set
      {
        SetProperty(ref m_boundary_print_color_selected_index, value);

        if (value == -1) { return; }

        BoundaryPrintColorItem = BoundaryPrintColorItems[value];

        SectionStyle.BoundaryPrintColor = BoundaryPrintColorItem.Color.ToSystemDrawing();

        BoundaryPrintColorChanged = SectionStyle.BoundaryPrintColor != SelectedPreset.BoundaryPrintColor;

        ModifySectionStyle();

      }
    }

    ObjectPropertySourceItem m_boundary_print_color_item;
    /// <summary>
    /// Mirrors the color and sets the flag; the style is written by the index setter.
    /// </summary>
    public ObjectPropertySourceItem BoundaryPrintColorItem
    {
      get { return m_boundary_print_color_item; }
      set
      {
        SetProperty(ref m_boundary_print_color_item, value);

        BoundaryPrintColor = value.Color;
        BoundaryPrintColorChanged = value.Color.ToSystemDrawing() != SelectedPreset.BoundaryPrintColor;
      }
    }

    Color m_boundary_print_color;
    public Color BoundaryPrintColor
    {
      get { return m_boundary_print_color; }
      set
      {
        SetProperty(ref m_boundary_print_color, value);
      }
    }
    bool m_boundary_print_color_changed;
    public bool BoundaryPrintColorChanged
    {
      get { return m_boundary_print_color_changed; }
      set { SetProperty(ref m_boundary_print_color_changed, value); }
    }

    /// <summary>
    /// Boundary print Other picker. Like the boundary picker, it recomputes the change flag on the
    /// UI loop after storing a new Other color.
    /// </summary>
    void BoundaryPrintOtherColorPicker()
    {
      if (BoundaryPrintColorSelectedIndex != BoundaryPrintColorItems.Count - 1)
      {
        return;
      }

      Color startColor = BoundaryPrintColorItems.LastOrDefault()?.Color ?? Colors.White;

      // If Transparent set default color to white
      if (startColor == (Colors.White with { A = 0 }))
      {
        startColor = Colors.White;
      }

      ColorDialog dialog = new ColorDialog { Color = startColor };
      dialog.AllowAlpha = true;

      // show dialog
      var result = dialog.ShowDialog(RhinoEtoApp.MainWindow);

      if (result == DialogResult.Ok)
      {
        Color newColor = dialog.Color;

        var c = BoundaryPrintColorItems.FirstOrDefault(c => c.Color == newColor);

        if (c != null)
        {
          BoundaryPrintColorSelectedIndex = BoundaryPrintColorItems.IndexOf(c);

          BoundaryPrintColorItem = BoundaryPrintColorItems[BoundaryPrintColorSelectedIndex];

          RaisePropertyChanged("BoundaryPrintColorItem");
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            RaisePropertyChanged(nameof(BoundaryPrintColorSelectedIndex));
          });
        }
        else
        {
          BoundaryPrintColorItems[BoundaryPrintColorItems.Count - 1].Color = newColor;
          BoundaryPrintColorItems.Refresh();

          // Mac re-orders the items in the combo box automatically and does not update the selected index
          // So we must do it for them
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            Eto.Forms.Application.Instance.AsyncInvoke(() =>
            {
              RaisePropertyChanged(nameof(BoundaryPrintColorSelectedIndex));
            });
          }
          else // Windows has the correct behaviour
          {
            BoundaryPrintColorSelectedIndex = -1;
            BoundaryPrintColorSelectedIndex = BoundaryPrintColorItems.Count - 1;
          }

          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            BoundaryPrintColorChanged = SectionStyle.BoundaryPrintColor != SelectedPreset.BoundaryPrintColor;
          });
        }
      }
    }

    /// <summary>
    /// Same matching rule as FindBoundaryFillColor, applied to the print list.
    /// </summary>
    void FindBoundaryPrintColor(Color color)
    {
      var c = BoundaryPrintColorItems.FirstOrDefault(c => c.Color == color);
      if (c != null)
      {
        BoundaryPrintColorSelectedIndex = BoundaryPrintColorItems.IndexOf(c);

        BoundaryPrintColorItem = BoundaryPrintColorItems[BoundaryPrintColorSelectedIndex];

        BoundaryPrintColor = BoundaryPrintColorItem.Color;

        SectionStyle.BoundaryPrintColor = BoundaryPrintColor.ToSystemDrawing();

        RaisePropertyChanged("BoundaryPrintColorItem");
      }
      else
      {
        BoundaryPrintColorItems[BoundaryPrintColorItems.Count - 1].Color = color;
        BoundaryPrintColor = color;
        SectionStyle.BoundaryPrintColor = BoundaryPrintColor.ToSystemDrawing();

        BoundaryPrintColorItems.Refresh();
        BoundaryPrintColorSelectedIndex = 1;
        BoundaryPrintColorSelectedIndex = BoundaryPrintColorItems.Count - 1;
        RaisePropertyChanged(nameof(BoundaryPrintColorSelectedIndex));
      }
    }

    bool m_boundary_print_width_changed;

    /// <summary>
    /// Raises a notification on every assignment, even when SetProperty finds the value unchanged.
    /// </summary>
    public bool BoundaryPrintWidthChanged
    {
      get => m_boundary_print_width_changed;
      set { SetProperty(ref m_boundary_print_width_changed, value); RaisePropertyChanged(nameof(BoundaryPrintWidthChanged)); }
    }

    public DisplayAndPrintColorSourceMode PatternDisplaySourceMode
    {
      get => m_pattern_display_source_mode;
      set
      {
        if (!SetProperty(ref m_pattern_display_source_mode, value))
          return;
        // Do nothing while loading a section style — the data is already on SectionStyle.
        if (!m_setup)
          ApplyPatternDisplaySource();
        ModifySectionStyle();
      }
    }

    Color m_pattern_display_color;
    /// <summary>
    /// Always stored, but written to the style only in Color mode.
    /// </summary>
    public Color PatternDisplayColor
    {
      get => m_pattern_display_color;
      set
      {
        if (!SetProperty(ref m_pattern_display_color, value))
          return;
        if (m_pattern_display_source_mode == DisplayAndPrintColorSourceMode.Color)
          SectionStyle.HatchPatternColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Applied and saved only outside a load, like the display mode.
    /// </summary>
    public DisplayAndPrintColorSourceMode PatternPrintSourceMode
    {
      get => m_pattern_print_source_mode;
      set
      {
        if (!SetProperty(ref m_pattern_print_source_mode, value))
          return;
        if (!m_setup)
          ApplyPatternPrintSource();
        ModifySectionStyle();
      }
    }

    Color m_pattern_print_color_value;
    /// <summary>
    /// Written to the pattern print color only in Color mode.
    /// </summary>
    public Color PatternPrintColorValue
    {
      get => m_pattern_print_color_value;
      set
      {
        if (!SetProperty(ref m_pattern_print_color_value, value))
          return;
        if (m_pattern_print_source_mode == DisplayAndPrintColorSourceMode.Color)
          SectionStyle.HatchPatternPrintColor = value.ToSystemDrawing();
        ModifySectionStyle();
      }
    }

    /// <summary>
    /// Color writes the remembered color, and By Layer and By Object write transparent white; other
    /// modes leave the style alone.
    /// </summary>
    void ApplyPatternDisplaySource()
    {
      switch (m_pattern_display_source_mode)
      {
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.HatchPatternColor = m_pattern_display_color.ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.ByLayer:
        case DisplayAndPrintColorSourceMode.ByObject:
          var clear = Colors.White with { A = 0 };
          SectionStyle.HatchPatternColor = clear.ToSystemDrawing();
          break;
      }
    }

    /// <summary>
    /// Same mapping as the display variant, applied to the pattern print color.
    /// </summary>
    void ApplyPatternPrintSource()
    {
      switch (m_pattern_print_source_mode)
      {
        case DisplayAndPrintColorSourceMode.Color:
          SectionStyle.HatchPatternPrintColor = m_pattern_print_color_value.ToSystemDrawing();
          break;
        case DisplayAndPrintColorSourceMode.ByLayer:
        case DisplayAndPrintColorSourceMode.ByObject:
          var clear = Colors.White with { A = 0 };
          SectionStyle.HatchPatternPrintColor = clear.ToSystemDrawing();
          break;
      }
    }

    Linetype m_boundary_linetype;
    /// <summary>
    /// Plain property with no notification. It holds the linetype the page treats as current, which
    /// may be a custom shape that is not in the document table.
    /// </summary>
    public Linetype BoundaryLinetype
    {
      get { return m_boundary_linetype; }
      set { m_boundary_linetype = value; }
    }

    public FilterCollection<ObjectPropertySourceItem> BoundaryLinetypeItems
    {
      get => m_boundary_linetype_items;
      set => SetProperty(ref m_boundary_linetype_items, value);
    }

    /// <summary>
    /// The change flag is recomputed on the UI loop so that it compares the style after the current
    /// handler has finished changing it.
    /// </summary>
    public int BoundaryLinetypeSelectedIndex
    {
      get => m_boundary_linetype_selected_index;
      set
      {
        SetProperty(ref m_boundary_linetype_selected_index, value);
        Eto.Forms.Application.Instance.AsyncInvoke(LinetypesMatch);
      }
    }

    /// <summary>
    /// Handles the three dropdown branches (By Layer, stored linetype, Custom).
    /// </summary>
    public void BoundaryLinetypeDropDownClosed()
    {
      // Captured before the Custom dialog opens, because this index depends on the row count.
      int current_custom_index = CustomLinetypeIndex;
      var selected_index = BoundaryLinetypeSelectedIndex;

      // "By Layer"
      if (selected_index <= 0)
      {
        // Both the custom shape and the stored index are cleared, so EffectiveBoundaryLinetype
        // returns null, meaning By Layer. A selection of -1 lands here too.
        SectionStyle.RemoveBoundaryLinetype();
        SectionStyle.BoundaryLinetypeIndex = ON_UNSET_INT_INDEX;
        BoundaryLinetype = null;
        BoundaryPrintWidthShowSetByCustomLinetype = false;
        // Shows the style's own plot weight again, replacing the varies marker if it was
        // displayed.
        BoundaryPlotWeightMillimeters = SectionStyle.BoundaryPlotWeightMillimeters;
        ModifySectionStyle();
        Eto.Forms.Application.Instance.AsyncInvoke(LinetypesMatch);
      }
      else if (selected_index != current_custom_index)
      {
        // A row whose linetype is no longer in the table changes nothing.
        var item = BoundaryLinetypeItems.ElementAtOrDefault(selected_index);
        var linetype = item == null
          ? null
          : Document?.Linetypes.FindIndex(item.Index);

        if (linetype == null)
          return;

        // The style keeps the table index, and the "set by custom linetype" display is cleared.
        SectionStyle.BoundaryLinetypeIndex = item.Index;
        BoundaryLinetype = linetype;
        BoundaryPrintWidthShowSetByCustomLinetype = false;
        BoundaryPlotWeightMillimeters = SectionStyle.BoundaryPlotWeightMillimeters;
        ModifySectionStyle();
        Eto.Forms.Application.Instance.AsyncInvoke(LinetypesMatch);
      }
      else
      {
        // The previous index and a new Linetype built from the current one are kept so Cancel can
        // restore them. The dialog works on that new object.
        var selected_linetype_index = SectionStyle.BoundaryLinetypeIndex;

        BoundaryLinetype = EffectiveBoundaryLinetype(SectionStyle);
        var original_linetype = BoundaryLinetype != null ? new Linetype(BoundaryLinetype) : null;

        var dlg = new LinetypeDialogCustom(Document, original_linetype);
        // Each change made in the dialog is written to the style and saved at once, so on macOS
        // the document follows the dialog live.
        dlg.ViewModel.OnLinetypeChanged = lt =>
        {
          SectionStyle.SetBoundaryLinetype(lt);
          ModifySectionStyle();
        };
        dlg.ShowModal(RhinoEtoApp.MainWindow);

        if (dlg.Result == Result.Success)
        {
          BoundaryLinetype = dlg.ViewModel.Linetype;
          // The Custom row keeps the accepted linetype so it can display it.
          BoundaryLinetypeItems[current_custom_index].Linetype = BoundaryLinetype;
          SectionStyle.SetBoundaryLinetype(BoundaryLinetype);

          // A width that is not fixed in millimeters, or any taper, makes the print width vary.
          bool saved_custom = BoundaryLinetype.WidthUnits != UnitSystem.Millimeters
            || BoundaryLinetype.GetTaperPoints().Length > 0;
          if (saved_custom)
          {
            BoundaryPrintWidthShowSetByCustomLinetype = true;
            BoundaryPlotWeightMillimeters = ON_PRINT_WIDTH_VARIES;
          }
          else
          {
            BoundaryPrintWidthShowSetByCustomLinetype = false;
            // Rounded to four decimals, so a width of 0.123456 mm shows as 0.1235.
            BoundaryPlotWeightMillimeters = Math.Round(BoundaryLinetype.Width, 4);
          }

          ModifySectionStyle();
          Eto.Forms.Application.Instance.AsyncInvoke(LinetypesMatch);
        }
        else
        {
          // User cancelled the Custom dialog. Restore the state the style had
          // before the dialog was opened.
          if (original_linetype != null && selected_linetype_index == ON_UNSET_INT_INDEX)
          {
            // The style held only a custom shape before the dialog, so that shape is put back and
            // the Custom row mirrors it.
            SectionStyle.SetBoundaryLinetype(original_linetype);
            BoundaryLinetype = SectionStyle.GetBoundaryLinetype();
            BoundaryLinetypeItems[current_custom_index].Linetype = BoundaryLinetype;
          }
          else if (selected_linetype_index != ON_UNSET_INT_INDEX)
          {
            // The style pointed at a table linetype before the dialog, so that index is restored.
            SectionStyle.BoundaryLinetypeIndex = selected_linetype_index;
            BoundaryLinetype = EffectiveBoundaryLinetype(SectionStyle);
          }

          ModifySectionStyle();
        }
      }
    }

    bool m_boundary_linetype_changed;
    public bool BoundaryLinetypeChanged
    {
      get { return m_boundary_linetype_changed; }
      set { SetProperty(ref m_boundary_linetype_changed, value); }
    }

    // Check for linetype changes. Linetype Combo deals with custom linetypes not in the document table.
    void LinetypesMatch()
    {
      // The flag is set when the stored index or the custom shapes differ from the preset.
      bool indexChanged = SectionStyle.BoundaryLinetypeIndex != SelectedPreset.BoundaryLinetypeIndex;

      // Either linetype may be null, which using permits; both are disposed after the comparison.
      using (var lt1 = SectionStyle.GetBoundaryLinetype())
      using (var lt2 = SelectedPreset.GetBoundaryLinetype())
      {
        BoundaryLinetypeChanged = indexChanged || !AreLinetypesEqual(lt1, lt2);
      }
    }

    /// <summary>
    /// Stops at the first difference, checking identity, null, Id, name ignoring case, pattern
    /// string, width within ZeroTolerance, width units, cap and join styles, then the taper points
    /// pairwise. Linetypes with equal shapes but different Ids are unequal, while "Dashed" and
    /// "dashed" with everything else equal are equal.
    /// </summary>
    public bool AreLinetypesEqual(Linetype lt1, Linetype lt2)
    {
      // If both are the same object or both are null, they're equal
      if (ReferenceEquals(lt1, lt2))
        return true;

      // If one is null and the other isn't, they're not equal
      if (lt1 == null || lt2 == null)
        return false;

      // Different ids are not equal
      if (lt1.Id != lt2.Id)
        return false;

      // If names differ (but not null), they're not equal
      if (!string.Equals(lt1.Name, lt2.Name, StringComparison.OrdinalIgnoreCase))
        return false;

      // Compare all other essential properties
      if (!string.Equals(lt1.PatternString(true), lt2.PatternString(true), StringComparison.Ordinal))
        return false;

      if (!Rhino.RhinoMath.EpsilonEquals(lt1.Width, lt2.Width, Rhino.RhinoMath.ZeroTolerance))
        return false;

      if (lt1.WidthUnits != lt2.WidthUnits)
        return false;

      // Compare line cap and join styles
      if (lt1.LineCapStyle != lt2.LineCapStyle ||
          lt1.LineJoinStyle != lt2.LineJoinStyle)
        return false;

      // Compare taper points
      var taperPoints1 = lt1.GetTaperPoints();
      var taperPoints2 = lt2.GetTaperPoints();
      // Taper lists of different lengths differ before any point is compared.
      if (taperPoints1.Length != taperPoints2.Length)
        return false;

      for (int i = 0; i < taperPoints1.Length; i++)
      {
        // Both coordinates of each pair must agree within ZeroTolerance, in order.
        if (!Rhino.RhinoMath.EpsilonEquals(taperPoints1[i].X, taperPoints2[i].X, Rhino.RhinoMath.ZeroTolerance) ||
            !Rhino.RhinoMath.EpsilonEquals(taperPoints1[i].Y, taperPoints2[i].Y, Rhino.RhinoMath.ZeroTolerance))
          return false;
      }

      return true;
    }

    //Print settings tab
    bool m_boundary_print_width_varies;
    public bool BoundaryPrintWidthVaries
    {
      get { return m_boundary_print_width_varies; }
      set { SetProperty(ref m_boundary_print_width_varies, value); }
    }

    double m_boundary_plot_weight_millimeters;
    /// <summary>
    /// The varies marker is shown but never stored in the style. -10, 0, -1 and the marker clear
    /// the text; other values become invariant-culture text, so 0.35 shows as "0.35" in any locale.
    /// </summary>
    public double BoundaryPlotWeightMillimeters
    {
      get { return m_boundary_plot_weight_millimeters; }
      set
      {
        if (!SetProperty(ref m_boundary_plot_weight_millimeters, value))
          return;

        if (value != ON_PRINT_WIDTH_VARIES)
          SectionStyle.BoundaryPlotWeightMillimeters = value;

        if (value == -10
          || value == 0
          || value == -1
          || value == ON_PRINT_WIDTH_VARIES)
          m_boundary_print_width_text = null;
        else
          m_boundary_print_width_text = value.ToString(CultureInfo.InvariantCulture);

        RaisePropertyChanged(nameof(BoundaryPrintWidthText));
        ModifySectionStyle();
      }
    }

    bool m_boundary_print_width_show_set_by_custom_linetype;
    /// <summary>
    /// True while the print width is shown as set by the Custom linetype instead of a number.
    /// </summary>
    public bool BoundaryPrintWidthShowSetByCustomLinetype
    {
      get { return m_boundary_print_width_show_set_by_custom_linetype; }
      set { SetProperty(ref m_boundary_print_width_show_set_by_custom_linetype, value); }
    }

    /// <summary>
    /// Strip any taper from the Custom slot and set its physical width.
    /// </summary>
    public void OnUserPickedPrintWidth(double mm)
    {
      // Ignored for widths of zero or less, when Custom is not the selected row, or when the style
      // holds no custom shape. Example: 0.25 strips the taper and sets a 0.25 mm width, so the
      // result no longer counts as a varying width.
      if (mm <= 0)
        return;
      if (BoundaryLinetypeSelectedIndex != CustomLinetypeIndex)
        return;

      var work = SectionStyle.GetBoundaryLinetype();
      if (work == null)
        return;

      work.RemoveTaper();
      work.Width = mm;
      work.WidthUnits = UnitSystem.Millimeters;
      SectionStyle.SetBoundaryLinetype(work);

      BoundaryLinetype = SectionStyle.GetBoundaryLinetype();
      BoundaryLinetypeItems[CustomLinetypeIndex].Linetype = BoundaryLinetype;

      // Picking a fixed width collapses the varying state to the fixed branch.
      BoundaryPrintWidthShowSetByCustomLinetype = false;

      ModifySectionStyle();
    }

    /// <summary>
    /// Shows the varies marker only when the Custom row is selected and its linetype has a
    /// non-millimeter width or taper. Otherwise the flag is cleared and the plot weight is left as
    /// it is.
    /// </summary>
    void RecomputeBoundaryPrintWidthSentinel()
    {
      bool customHasShape = BoundaryLinetype != null
        && (BoundaryLinetype.WidthUnits != UnitSystem.Millimeters
            || BoundaryLinetype.GetTaperPoints().Length > 0);
      bool customIsSelected = BoundaryLinetypeSelectedIndex == CustomLinetypeIndex;

      bool showCustom = customIsSelected && customHasShape;
      BoundaryPrintWidthShowSetByCustomLinetype = showCustom;
      if (showCustom)
        BoundaryPlotWeightMillimeters = ON_PRINT_WIDTH_VARIES;
    }

    string m_boundary_print_width_text;
    public string BoundaryPrintWidthText
    {
      get { return m_boundary_print_width_text; }
      set { SetProperty(ref m_boundary_print_width_text, value); }
    }

    // Hatch Pattern print width
    bool m_hatch_print_width_varies;
    public bool HatchPrintWidthVaries
    {
      get { return m_hatch_print_width_varies; }
      set { SetProperty(ref m_hatch_print_width_varies, value); }
    }

    double m_hatch_plot_weight_millimeters;

    /// <summary>
    /// Unlike the boundary weight, every value is written to the style. -10, 0 and -1 clear the
    /// text; other values become invariant-culture text.
    /// </summary>
    public double HatchPatternPlotWeightMillimeters
    {
      get
      {
        return m_hatch_plot_weight_millimeters;
      }

      set
      {
        if (SetProperty(ref m_hatch_plot_weight_millimeters, value))
        {
          SectionStyle.HatchPatternPlotWeightMillimeters = value;

          if (value == -10
            || value == 0
            || value == -1)
            m_hatch_print_width_text = null;
          else
            m_hatch_print_width_text = value.ToString(CultureInfo.InvariantCulture);

          RaisePropertyChanged(nameof(HatchPrintWidthText));
          ModifySectionStyle();
        }
      }
    }

    string m_hatch_print_width_text;
    public string HatchPrintWidthText
    {
      get { return m_hatch_print_width_text; }
      set { SetProperty(ref m_hatch_print_width_text, value); }
    }

    bool m_allow_open_fills;
    /// <summary>
    /// Writes ClosedCurves for true and SolidObjects for false. The setter does not call
    /// ModifySectionStyle, so on macOS the rule reaches the document with the next change that
    /// does.
    /// </summary>
    public bool AllowOpenFills
    {
      get
      {
        return m_allow_open_fills;
      }

      set
      {
        if (!SetProperty(ref m_allow_open_fills, value))
          return;

        SectionStyle.SectionFillRule = value ? ObjectSectionFillRule.ClosedCurves : ObjectSectionFillRule.SolidObjects;
      }
    }

    string m_name;
    /// <summary>
    /// The text is stored first, but only a valid component name is written to the style. An
    /// invalid one stays in the box while the style keeps its previous name. No save is made here;
    /// outside a load, the list is told to redraw the edited name.
    /// </summary>
    public string Name
    {
      get { return m_name; }
      set
      {
        if (!SetProperty(ref m_name, value))
          return;

        if (!ModelComponent.IsValidComponentName(value))
          return;

        SectionStyle.Name = value;

        // Keep the section style list in sync while the user is editing the name.
        if (m_setup)
          return;

        RaisePropertyChanged(nameof(SectionStyle));
        RaisePropertyChanged(nameof(SectionStylesCollection));
      }
    }

    bool m_controls_enabled;
    public bool ControlsEnabled
    {
      get { return m_controls_enabled; }
      set { SetProperty(ref m_controls_enabled, value); }
    }

    bool m_can_delete;
    /// <summary>
    /// Swaps the delete icon whenever the value actually changes.
    /// </summary>
    public bool CanDelete
    {
      get { return m_can_delete; }
      set
      {
        if (SetProperty(ref m_can_delete, value))
        {
          RaisePropertyChanged(nameof(DeleteImage));
        }
      }
    }

    /// <summary>
    /// A hot or gray 16 by 16 delete icon, chosen by CanDelete.
    /// </summary>
    public Image DeleteImage => Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(CanDelete ? Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg : Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16));

    /// <summary>
    /// Populates the Hatch list box with the Document Hatch table.
    /// </summary>
    public void LoadHatchCollection()
    {
      // Builds a new list each time: the No Hatch Pattern row with the unset marker and a 120 by
      // 120 preview, then each non-deleted document pattern. An exception is reported and
      // swallowed, leaving whatever rows were already added.
      try
      {
        HatchCollection = new ObservableCollection<HatchItem>();

        var noneBitmap = HatchGrid.GetNoneBitmap(new Size(120, 120));

        HatchCollection.Add(new HatchItem { GeneratePreview = true, Name = m_no_hatch_pattern, Image = noneBitmap, HatchIndex = ON_UNSET_INT_INDEX });

        // Add default hatches to the hatch table if they dont exist
        AddDefaultHatchesToHatchTable();

        // All other hatch patterns
        foreach (var hp in Document.HatchPatterns.Where(c => !c.IsDeleted))
        {
          // Rows keep the table index, which HatchPatternSelectedIndex writes into the style.
          HatchCollection.Add(new HatchItem
          {
            GeneratePreview = true,
            HatchPattern = hp,
            Name = hp.Name,
            // Index is used to indentify the pattern. ID does not work for document patterns.
            HatchIndex = hp.Index
          });
        }
      }
      catch (Exception e)
      {
        Rhino.Runtime.HostUtils.DebugString("Exception caught during HatchObjectPropertiesViewModel LoadHatchCollection");
        Rhino.Runtime.HostUtils.ExceptionReport(e);
      }
    }

    /// <summary>
    /// Document is null here, so assigning a non-null active document goes through the Document
    /// setter and runs a full ProcessDocumentStyles from inside this call.
    /// </summary>
    void AddDefaultHatchesToHatchTable()
    {
      // If the doc is null use the active document
      if (Document == null)
      {
        Document = RhinoDoc.ActiveDoc;
      }
      HatchGrid.LoadDefaultHatchPatterns(Document, false);
    }

    /// <summary>
    /// Builds a fresh list whose last row is always Other with the given color. useByObject puts By
    /// Object first, otherwise None. includeViewport adds Viewport at 1, after By Object, or at 0,
    /// before None. Example: the background fill list is Viewport, None, Black, White, Red, Yellow,
    /// Green, Cyan, Blue, Magenta, Other.
    /// </summary>
    FilterCollection<ObjectPropertySourceItem> GetColorOptions(Color otherColor, bool includeViewport, bool useByObject, bool useDiamond = false)
    {
      var collection = new FilterCollection<ObjectPropertySourceItem>
    {
        new ObjectPropertySourceItem { UseDiamondSwatch = useDiamond, Text = m_black, ShowColors=true, Color = Colors.Black, Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text = m_white, ShowColors=true, Color = Colors.White, Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_red, ShowColors=true, Color = Colors.Red, Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_yellow, ShowColors=true,Color = Colors.Yellow , Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_green, ShowColors=true,Color = Color.FromArgb(0,255,0,255), Tag="SolidColor" },
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_cyan, ShowColors=true,Color = Colors.Cyan, Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_blue, ShowColors=true,Color = Colors.Blue,
      Tag="SolidColor"},
       new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_magenta, ShowColors=true, Color = Colors.Magenta, Tag="SolidColor"},
        new ObjectPropertySourceItem {UseDiamondSwatch = useDiamond, Text=m_other, ShowColors = true, Color = otherColor, Tag="SolidColor"},
    };

      // Non-color rows also carry a color, the default SectionStyle's boundary color, so color
      // lookups by equality can land on them.
      var boundaryColor = new SectionStyle().BoundaryColor.ToEto();

      if (useByObject)
      {
        collection.Insert(0, new ObjectPropertySourceItem { Text = m_by_object, UseDiamondSwatch = useDiamond, ShowColors = true, Color = boundaryColor, Tag = "ByObject" });
        // Print lists get a diamond image on the By Object row.
        if (useDiamond)
          collection[0].Image = BitmapHelpers.DrawDiamond(new Size(17, 17), Colors.White, Colors.Gray);
      }
      else
        collection.Insert(0, new ObjectPropertySourceItem { Text = m_none, ShowColors = true, UseDiamondSwatch = useDiamond, Color = boundaryColor, Tag = "None" });

      // If viewport AND is hatch pattern
      if (includeViewport && useByObject)
      {
        collection.Insert(1, new ObjectPropertySourceItem { Text = m_viewport, ShowColors = true, Color = boundaryColor, Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(Rhino.Resources.ResourceIds.DisplayDisplayPanelSvg, new Size(16, 16)), Tag = "Viewport" });
      }
      else if (includeViewport)
      {
        collection.Insert(0, new ObjectPropertySourceItem { Text = m_viewport, ShowColors = true, Color = boundaryColor, Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(Rhino.Resources.ResourceIds.DisplayDisplayPanelSvg, new Size(16, 16)), Tag = "Viewport" });
      }

      return collection;
    }

    private string GetNextAvailableName(string inputName)
    {
      // Null or empty input gives an empty name.
      if (string.IsNullOrEmpty(inputName))
        return string.Empty;

      // Create a regex where the group pattern is:
      //  - ^: The search matches the beginning of the string.
      //  - (: Start capturing group.
      //  - .*?: Search any sequence of characters, but don't be greedy (as possible as it can - ?).
      //  - : Search for the space character.
      //  - ?: The previous space and numbers are optional.
      //  - )
      var regex = new Regex(@"^(.*?)(?: (\d+))?$");
      // The pattern always matches, since the lazy group may take the whole string. Example:
      // "Section Style 07" splits into the base "Section Style" and the suffix 07.
      var baseMatch = regex.Match(inputName);

      // Now extract the group.
      var baseName = baseMatch.Success ? baseMatch.Groups[1].Value : inputName;
      // Stays 0 when no row uses the base name, which gives the suffix 01.
      int maxIndex = 0;

      // Create a search pattern based on the base name and a digit.
      var searchRegex = new Regex($@"^{Regex.Escape(baseName)}(?: (\d+))?$");

      // Only exact matches count, case-sensitive: "Section Style" counts as 1, "Section Style 03"
      // as 3, and "Section Style Copy" not at all. With the first two present the result is
      // "Section Style 04"; the D2 format pads to two digits.
      foreach (var c in SectionStylesCollection)
      {
        if (c.Name == null)
          continue;

        var match = searchRegex.Match(c.Name);
        if (match.Success)
        {
          if (match.Groups[1].Success && int.TryParse(match.Groups[1].Value, out int index))
          {
            maxIndex = Math.Max(maxIndex, index); //including the number
          }
          else
          {
            maxIndex = Math.Max(maxIndex, 1); //consider this as 1
          }
        }
      }

      // Return the name adding 1 or default sequential number if no other sequential name exists.
      return $"{baseName} {(maxIndex + 1):D2}";
    }

    /// <summary>
    /// Rebuilds the linetype rows and reselects. An empty linetype table is filled with defaults
    /// first. Without a document, only By Layer and Custom are listed.
    /// </summary>
    private void GetBoundaryLineType(SectionStyle sectionStyle)
    {
      BoundaryLinetype = EffectiveBoundaryLinetype(sectionStyle);

      BoundaryLinetypeItems.Clear();

      // "By Layer" entry
      BoundaryLinetypeItems.Add(new ObjectPropertySourceItem
      {
        Text = m_by_layer,
        ObjectLinetypeSource = ObjectLinetypeSource.LinetypeFromLayer
      });

      if (Document != null)
      {
        if (Document.Linetypes.Count == 0)
        {
          Document.Linetypes.LoadDefaultLinetypes(true);
        }

        // Always add "Continuous" linetype
        var continuous = Document.Linetypes.FindName(Document.Linetypes.ContinuousLinetypeName);
        if (continuous != null)
        {
          BoundaryLinetypeItems.Add(new ObjectPropertySourceItem
          {
            Text = continuous.Name,
            Index = continuous.Index,
            ObjectLinetypeSource = ObjectLinetypeSource.LinetypeFromObject
          });
        }

        // Sort the remaining ones
        var linetypesList = new List<ObjectPropertySourceItem>();
        // Deleted and reference linetypes are left out. Continuous is skipped here because it
        // already has row 1.
        foreach (var linetype in Document.Linetypes.Where(c => !c.IsDeleted && !c.IsReference))
        {
          // Avoid adding duplicate linetype
          if (continuous == null || linetype.Index != continuous.Index)
          {
            linetypesList.Add(new ObjectPropertySourceItem
            {
              Text = linetype.Name,
              Index = linetype.Index,
              ObjectLinetypeSource = ObjectLinetypeSource.LinetypeFromObject
            });
          }
        }

        // The remaining linetypes follow Continuous, sorted by display text.
        BoundaryLinetypeItems.AddRange(linetypesList.OrderBy(c => c.Text));
      }

      // Custom is always the last row.
      BoundaryLinetypeItems.Add(new ObjectPropertySourceItem
      {
        Text = m_custom,
        ObjectLinetypeSource = ObjectLinetypeSource.LinetypeFromObject,
        Linetype = sectionStyle.GetBoundaryLinetype()
      });

      // Selected after Custom is added, because the index lookup uses the Custom row's position.
      BoundaryLinetypeSelectedIndex = GetBoundaryLinetypeSelectedIndex(sectionStyle);
      RaisePropertyChanged(nameof(BoundaryLinetypeItems));
    }

    /// <summary>
    /// Index of the Custom combo item, which is always the last item in the list.
    /// </summary>
    int CustomLinetypeIndex => Math.Max(0, BoundaryLinetypeItems.Count - 1);

    /// <summary>
    /// Stored linetype resolved against the document table. Preserves any user-typed custom shape held on the style.
    /// </summary>
    Linetype EffectiveBoundaryLinetype(Rhino.DocObjects.SectionStyle style)
    {
      // A custom shape on the style wins over its index. An unset index means By Layer and returns
      // null. Otherwise the table entry is returned, or null when there is no document or the
      // index is missing.
      if (style == null)
        return null;

      // Custom shape held on the style wins.
      var custom = style.GetBoundaryLinetype();
      if (custom != null)
        return custom;

      int stored = style.BoundaryLinetypeIndex;
      if (stored == ON_UNSET_INT_INDEX)
        return null; // By Layer

      return Document?.Linetypes.FindIndex(stored);
    }

    /// <summary>
    /// Map a section style's linetype index to the combo position. Falls back to Custom
    /// when the style only holds a custom linetype.
    /// </summary>
    int GetBoundaryLinetypeSelectedIndex(Rhino.DocObjects.SectionStyle style)
    {
      // Searches only the rows between By Layer and Custom. Example: stored index 7 held by row 3
      // returns 3. With no matching row, a style with a custom shape selects Custom and any other
      // style selects By Layer.
      int stored = style?.BoundaryLinetypeIndex ?? ON_UNSET_INT_INDEX;

      if (stored != ON_UNSET_INT_INDEX)
      {
        for (int i = 1; i < CustomLinetypeIndex; i++)
        {
          if (BoundaryLinetypeItems[i].Index == stored)
            return i;
        }
      }

      return style?.GetBoundaryLinetype() == null ? 0 : CustomLinetypeIndex;
    }

    #region Commands

    // ========= Add / Copy =========

    public void AddButtonCommand()
    {
      // Clears the filter first, which also resets the selection, so the new row is visible once
      // it is appended and selected.
      if (Document is null)
        return;

      if (FilterText is not null)
      {
        FilterText = null;
        RaisePropertyChanged(nameof(SectionStylesCollection));
      }

      var baseName = Localization.LocalizeString("Section Style", 3098);
      // Named from the localized base with the next free number, e.g. "Section Style 02" when
      // "Section Style 01" exists.
      var section_style = new SectionStyle
      {
        Name = GetNextAvailableName(baseName)
      };

      SectionStylesCollection.Add(section_style);

      // Selecting the new row loads it with m_setup set, so no save happens there.
      SelectedSectionStyleIndex = SectionStylesCollection.Count - 1;

      RaisePropertyChanged(nameof(SectionStylesCollection));
      // Runs with m_setup clear, unlike the call made during selection; outside macOS it returns
      // at once.
      ModifySectionStyle();
    }

    public void CopyButtonCommand()
    {
      if (SectionStyle is null)
        return;

      // The copy gets the unset index so it is treated as a new style when saved.
      var copy = new SectionStyle(SectionStyle)
      {
        // Reset to an unset index so the add path creates a new style record.
        Index = ON_UNSET_INT_INDEX
      };

      // An unnamed source falls back to the localized base name.
      var sourceName = SectionStyle.Name;
      if (string.IsNullOrEmpty(sourceName))
        sourceName = Localization.LocalizeString("Section Style", 3099);

      copy.Name = GetNextAvailableName(sourceName);

      // The copy is appended but is neither selected nor saved here.
      SectionStylesCollection.Add(copy);
    }

    // ========= Delete =========

    public void DeleteButtonWindowsCommand(int row)
    {
      // row indexes the list as shown; an out-of-range row does nothing.
      var selected_style = SectionStylesCollection.ElementAtOrDefault(row);

      if (selected_style is null)
        return;

      // Check usage
      if (selected_style.InUse)
      {
        // Counts the layers, non-clipping-plane objects and clipping planes that use this style,
        // and reports each kind on its own line.
        int layer_count = Document.Layers
          .Count(c => c.SectionStyleIndex == selected_style.Index);

        int object_count = Document.Objects
          .Count(c => c.Attributes.SectionStyleIndex == selected_style.Index
                   && c.ObjectType != ObjectType.ClipPlane);

        int clippingPlaneCount = Document.Objects
          .Count(c => c.Attributes.SectionStyleIndex == selected_style.Index
                   && c.ObjectType == ObjectType.ClipPlane);

        var messageLines = new List<string>();

        if (object_count > 0)
        {
          messageLines.Add(
            string.Format(
              Localization.LocalizeString(
                "Section style \"{0}\" is referenced by {1}.", 3100),
              selected_style.Name,
              object_count == 1
                ? Localization.LocalizeString("one object", 3101)
                : string.Format(Localization.LocalizeString("{0} objects", 3102), object_count)));
        }

        if (layer_count > 0)
        {
          messageLines.Add(
            string.Format(
              Localization.LocalizeString(
                "Section style \"{0}\" is referenced by {1}.", 3103),
              selected_style.Name,
              layer_count == 1
                ? Localization.LocalizeString("one layer", 3104)
                : string.Format(Localization.LocalizeString("{0} layers", 3105), layer_count)));
        }

        if (clippingPlaneCount > 0)
        {
          messageLines.Add(
            string.Format(
              Localization.LocalizeString(
                "Section style \"{0}\" is referenced by {1}.", 3106),
              selected_style.Name,
              clippingPlaneCount == 1
                ? Localization.LocalizeString("one clipping plane", 3107)
                : string.Format(Localization.LocalizeString("{0} clipping planes", 3108), clippingPlaneCount)));
        }

        // A style marked in use but with no counted reference is deleted without asking.
        if (messageLines.Count > 0)
        {
          messageLines.Add(
            Localization.LocalizeString(
              "Do you want to delete the section style?", 3109));

          // Only No stops the deletion.
          if (Dialogs.ShowMessage(
            string.Join("\n", messageLines),
            Localization.LocalizeString("Delete Section Style", 3110),
            ShowMessageButton.YesNo,
            ShowMessageIcon.Warning) == ShowMessageResult.No)
          {
            return;
          }
        }
      }

      // The document is untouched on this path. The index is queued for ModifyAllSectionStyles,
      // which skips indices it cannot find in the table.
      DeletedDocumentStyles.Add(selected_style.Index);
      SectionStylesCollection.RemoveAt(row);
      SectionStylesCollection.Refresh();
    }

    /// <summary>
    /// macOS only: deletes from the document under its own undo record and removes the row only
    /// when the table reports success. A row whose style is not in the table is left alone.
    /// </summary>
    public void DeleteButtonMacOsCommand(int row)
    {
      if (!Rhino.Runtime.HostUtils.RunningOnOSX)
        return;

      var selected_style = SectionStylesCollection.ElementAtOrDefault(row);
      if (selected_style is null)
        return;

      var style_in_document = Document.SectionStyles.FindIndex(selected_style.Index);

      if (style_in_document is null)
        return;

      using (new RhinoDocUndoRecord(Document,
        Localization.LocalizeString("Delete Section Style", 3111)))
      {
        if (Document.SectionStyles.Delete(style_in_document.Index, false))
        {
          SectionStylesCollection.RemoveAt(row);
        }
      }

      SectionStylesCollection.Refresh();
    }

    // ========= Import =========

    public void ImportButtonCommand()
    {
      // The dialog is built with the document. When it finds no styles, the user is told and the
      // dialog is not shown.
      ImportDialog = new SectionStylesImportDialog(Document);

      if (!ImportDialog.SectionStyles.Any())
      {
        Dialogs.ShowMessage(
          Localization.LocalizeString("The selected file does not contain any document section styles.", 3112),
          Localization.LocalizeString("No Section Styles Found", 3113));
        return;
      }

      ImportDialog.ShowModal(RhinoEtoApp.MainWindowForOwner);

      // Read after the modal closes. Hatch changes are committed when either pending list has
      // entries.
      var pending = ImportDialog.PendingSectionStyleChanges;

      // Hatch edits done in the sub-dialog were buffered there;
      // commit them to the document now that Import is accepted.
      if ((ImportDialog.PendingHatchChanges != null && ImportDialog.PendingHatchChanges.Any())
        || (pending != null && pending.Any()))
        AddImportedSectionStyleHatches();

      if (pending is null)
        return;

      foreach (var style in pending)
      {
        // AddNew appends. Any other action replaces the row with the same name in place, and a
        // name not in the list is skipped.
        if (style.Action == SectionStylesImportDialog.SectionStyleImportAction.AddNew)
        {
          SectionStylesCollection.Add(style.Style);
        }
        else
        {
          var existing = SectionStylesCollection.FirstOrDefault(c => c.Name == style.Name);
          if (existing != null)
          {
            int index = SectionStylesCollection.IndexOf(existing);
            if (index >= 0)
            {
              SectionStylesCollection.RemoveAt(index);
              SectionStylesCollection.Insert(index, style.Style);
            }
          }
        }
      }

      // SortStyles alternates direction on each call, so the order after an import depends on the
      // stored setting.
      SortStyles();
      // Selecting row 0 loads it with m_setup set, so nothing is saved here.
      SelectedSectionStyleIndex = 0;
    }

    /// <summary>
    /// Under one undo record, applies pending hatch changes to the table. It then points pending
    /// styles at the resulting hatch indices and sets their Index so they save as new styles or as
    /// replacements. The styles themselves are not written to the table here.
    /// </summary>
    private void AddImportedSectionStyleHatches()
    {
      if (Document == null)
        return;

      bool hatchCollectionUpdated = false;

      var pendingHatches = this.ImportDialog?.PendingHatchChanges;
      var pendingStyles = this.ImportDialog?.PendingSectionStyleChanges;

      // Case-insensitive, so a style asking for "grid" finds a pattern added as "Grid".
      var hatchNameToIndex = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

      using (new RhinoDocUndoRecord(Document,
        Localization.LocalizeString("Import Section Styles", 3114)))
      {
        if (pendingHatches != null
          && pendingHatches.Any()
          && pendingHatches != null
          && pendingHatches.Count > 0)
        {
          foreach (var hatchItem in pendingHatches)
          {
            if (hatchItem == null)
              continue;

            if (hatchItem.Action == SectionStylesImportDialog.HatchImportAction.AddNew)
            {
              // AppliedIndex records the table result, and only successful adds enter the name
              // map.
              int newIndex = Document.HatchPatterns.Add(hatchItem.Pattern);
              hatchItem.AppliedIndex = newIndex;

              if (newIndex >= 0)
              {
                if (!string.IsNullOrEmpty(hatchItem.Pattern?.Name))
                  hatchNameToIndex[hatchItem.Pattern.Name] = newIndex;
              }

              if (!hatchCollectionUpdated && newIndex >= 0)
                hatchCollectionUpdated = true;
            }
            else if (hatchItem.Action == SectionStylesImportDialog.HatchImportAction.Replace)
            {
              // The pattern takes the row's name before it overwrites the existing entry; a failed
              // modify records -1.
              hatchItem.Pattern.Name = hatchItem.Name;
              var replaced = Document.HatchPatterns.Modify(hatchItem.Pattern, hatchItem.ExistingIndex, true);
              hatchItem.AppliedIndex = replaced ? hatchItem.ExistingIndex : -1;

              if (hatchItem.AppliedIndex >= 0 && !string.IsNullOrEmpty(hatchItem.Name))
                hatchNameToIndex[hatchItem.Name] = hatchItem.AppliedIndex;

              if (!hatchCollectionUpdated && replaced)
                hatchCollectionUpdated = true;
            }
          }
        }

        if (pendingStyles != null && pendingStyles.Any())
        {
          foreach (var styleItem in pendingStyles)
          {
            if (styleItem?.Style == null)
              continue;

            // Only styles without a valid hatch index are resolved, first from patterns added or
            // replaced in this import, then by name in the table. Unmatched names leave the index
            // as it is.
            if (styleItem.Style.HatchIndex < 0
                && !string.IsNullOrEmpty(styleItem.HatchName))
            {
              if (hatchNameToIndex.TryGetValue(styleItem.HatchName, out int hatchIndex))
              {
                styleItem.Style.HatchIndex = hatchIndex;
              }
              else
              {
                var hatch = Document.HatchPatterns.FindName(styleItem.HatchName);
                if (hatch != null)
                  styleItem.Style.HatchIndex = hatch.Index;
              }
            }

            if (styleItem.Action == SectionStylesImportDialog.SectionStyleImportAction.AddNew)
            {
              // -1 makes the later save add the style as new.
              styleItem.Style.Index = -1;
            }
            else if (styleItem.Action == SectionStylesImportDialog.SectionStyleImportAction.Replace
                     && styleItem.ExistingIndex >= 0)
            {
              // The existing table index makes the later save modify that entry.
              styleItem.Style.Index = styleItem.ExistingIndex;
            }
          }
        }

        // The hatch list is rebuilt only when a pattern was actually added or replaced.
        if (hatchCollectionUpdated)
        {
          LoadHatchCollection();
        }
      }

      return;
    }
    // ========= Sorting =========

    public void SortStyles()
    {
      // A stored 1 sorts ascending and stores 0; anything else sorts descending and stores 1.
      // Consecutive calls therefore alternate, and the setting persists between sessions.
      if (PersistentSettings.RhinoAppSettings.GetInteger("SectionStylesByNameSort", 0) == 1)
      {
        SectionStylesCollection = new FilterCollection<SectionStyle>(
          SectionStylesCollection.OrderBy(c => c.Name));
        PersistentSettings.RhinoAppSettings.SetInteger("SectionStylesByNameSort", 0);
      }
      else
      {
        SectionStylesCollection = new FilterCollection<SectionStyle>(
          SectionStylesCollection.OrderByDescending(c => c.Name));
        PersistentSettings.RhinoAppSettings.SetInteger("SectionStylesByNameSort", 1);
      }

      RaisePropertyChanged(nameof(SectionStylesCollection));
    }

    // ========= Modify & Persist =========

    public void ModifySectionStyle()
    {
      // Guards in order: a load in progress, a platform other than macOS, and no style.
      if (m_setup) { return; }
      if (!Rhino.Runtime.HostUtils.RunningOnOSX)
        return; // Changes are not saved while in session. Saved at the end of the session.

      if (SectionStyle is null)
        return;

      // Existing style: this page's table handler is detached while the table is modified, so the
      // change does not schedule a rebuild of the page that made it.
      if (SectionStyle.Index >= 0)
      {
        // Existing style — modify it
        RhinoDoc.SectionStyleTableEvent -= RhinoDoc_SectionStyleTableEvent;

        // A style removed from the table elsewhere is not modified, but the views still redraw and
        // the handler is reattached.
        if (Document.SectionStyles.FindIndex(SectionStyle.Index) != null)
        {
          using (new RhinoDocUndoRecord(Document,
            Localization.LocalizeString("Modify Section Style", 3115)))
          {
            Document.SectionStyles.Modify(SectionStyle, SectionStyle.Index, false);
          }
        }

        Document.Views.Redraw();
        RhinoDoc.SectionStyleTableEvent += RhinoDoc_SectionStyleTableEvent;
      }
      else if (SectionStyle.Index < 0 && SectionStyle.Name != null)
      {
        // New style — add it
        using (new RhinoDocUndoRecord(Document,
          Localization.LocalizeString("Create Section Style", 3116)))
        {
          RhinoDoc.SectionStyleTableEvent -= RhinoDoc_SectionStyleTableEvent;

          // The new table index is stored so the next edit takes the modify branch. Example: Add
          // returns 5, Index becomes 5, and a later rotation change modifies entry 5. An unnamed
          // style with a negative index is never added.
          int new_index = Document.SectionStyles.Add(SectionStyle);
          SectionStyle.Index = new_index;

          Document.Views.Redraw();
          RhinoDoc.SectionStyleTableEvent += RhinoDoc_SectionStyleTableEvent;
        }
      }
    }

    // On Windows, changes are kept on the page and written to the document
    // when the page is closed.
    public void ModifyAllSectionStyles()
    {
      // Runs on Windows only, as the page's final write: deletions first, then existing styles,
      // then new ones.
      if (!Rhino.Runtime.HostUtils.RunningOnWindows)
        return;
      if (Document is null)
        return;

      // Delete styles that are marked for deletion — batch for undo grouping
      if (DeletedDocumentStyles.Any())
      {
        // Filter to only styles that actually exist and are not already deleted
        var indices_to_delete = new List<int>();
        // Indices no longer in the table, or already deleted, are skipped; the rest are removed in
        // one quiet call.
        foreach (var index in DeletedDocumentStyles)
        {
          var style = Document.SectionStyles.FindIndex(index);
          if (style is not null && !style.IsDeleted)
            indices_to_delete.Add(index);
        }
        if (indices_to_delete.Any())
          Document.SectionStyles.Delete(indices_to_delete, quiet: true);
        // Cleared so a second call does not attempt the deletions again.
        DeletedDocumentStyles.Clear();
      }

      // Modify existing styles and add new ones
      foreach (var style in SectionStylesCollection.Where(c => c.Index >= 0))
      {
        // A listed style whose table entry is gone or deleted is added again as a new style
        // instead of modified.
        var existing = Document.SectionStyles.FindIndex(style.Index);
        if (existing is not null && !existing.IsDeleted)
          Document.SectionStyles.Modify(style, style.Index, false);
        else
          Document.SectionStyles.Add(style);
      }

      // Styles that were never saved are added now.
      foreach (var style in SectionStylesCollection.Where(c => c.Index < 0))
        Document.SectionStyles.Add(style);

      // Clearing the filter also resets the selection to the first row.
      FilterText = null;
    }

    #endregion

    #region Hatch management

    /// <summary>
    /// Not null while a picker is open; HatchPatternPicker uses it to refuse a second one.
    /// </summary>
    public HatchGridPopupDialog PickerDialog;
    /// <summary>
    /// Opens the hatch grid semi-modally. Picks in the grid apply at once, matched by name. If the
    /// grid closes without success, the pattern held before opening is reselected. onClose runs
    /// after either outcome, but not when an already open picker is only focused.
    /// </summary>
    public void HatchPatternPicker(Action onClose = null)
    {
      // Already open? Bring it forward instead of stacking another dialog.
      if (PickerDialog is not null)
      {
        // Returns without calling onClose.
        PickerDialog.Focus();
        return;
      }

      PickerDialog = new HatchGridPopupDialog(SelectedHatchItem, Document, true, false);

      RaisePropertyChanged(nameof(HatchCollection));

      // Refreshes the Hatch Grid with the imported hatches
      PickerDialog.OnHatchesImported += (sender, args) =>
      {
        // Imported patterns show up as rows of a rebuilt list.
        LoadHatchCollection();
      };

      // Capture the pattern currently in the SectionStyle before the user picks a new one.
      var previous_hp = SelectedHatchItem.HatchPattern;

      PickerDialog.OnHatchItemSelected += (_, hatchItem) =>
      {
        // Matched by name, with the first row winning; a pick whose name is not listed is ignored.
        var selected_hatch = HatchCollection.FirstOrDefault(c => c.Name == hatchItem.Name);

        if (selected_hatch is null)
          return;

        // Queued on the UI loop rather than run inside the grid's event.
        Eto.Forms.Application.Instance.InvokeAsync(() => selected_hatch.ResizeImage());

        SelectedHatchItem = selected_hatch;
        int index = HatchCollection.IndexOf(SelectedHatchItem);

        if (HatchCollection.ElementAtOrDefault(index) != null)
        {
          HatchPatternSelectedIndex = index;
        }
      };

      // Blocks until the grid closes; picks arrive through the handler above in the meantime.
      var result = PickerDialog.ShowSemiModal(Document, RhinoEtoApp.MainWindow);

      // Null the reference so the guard at the top of the method doesn't block the next picker invocation.
      PickerDialog = null;

      // Revert to the previous pattern on Cancel/Close.
      if (result != Result.Success && previous_hp != null)
      {
        // The previous pattern is looked up by name; if it no longer exists, the current pick
        // stays.
        var found = HatchCollection.FirstOrDefault(c => c.Name == previous_hp.Name);
        if (found != null)
        {
          found.ResizeImage();
          SelectedHatchItem = found;
          int idx = HatchCollection.IndexOf(SelectedHatchItem);
          if (HatchCollection.ElementAtOrDefault(idx) != null)
            HatchPatternSelectedIndex = idx;
        }
      }

      if (onClose != null)
        onClose();
    }

    /// <summary>
    /// Import <see cref="HatchPattern"/>s from user-selected .pat or .3dm files via the
    /// <see cref="HatchImportUi"/> dialog, then add the checked patterns to the
    /// document table (renaming on conflict) and refresh the Hatch Pattern list.
    /// </summary>
    public void ImportHatches()
    {
      // Any exception is reported and swallowed; patterns added to the table before it stay there.
      try
      {
        // CurrentFilterIndex 2 preselects the third filter, the combined one.
        var openFileDialog = new Eto.Forms.OpenFileDialog
        {
          MultiSelect = true,
          Title = Rhino.UI.Localization.LocalizeString("Import Hatch Pattern", 1825),
          Filters =
          {
            new Eto.Forms.FileFilter(
              Rhino.UI.Localization.LocalizeString("Rhino 3D Models (*.3dm)", 1793),
              Rhino.UI.Localization.LocalizeString("*.3dm", 1794)),
            new Eto.Forms.FileFilter(
              Rhino.UI.Localization.LocalizeString("Hatch Pattern Files (*.pat)", 1826),
              Rhino.UI.Localization.LocalizeString("*.pat", 1827)),
            new Eto.Forms.FileFilter(
              Rhino.UI.Localization.LocalizeString("Supported Files (*.*)", 1798),
              Rhino.UI.Localization.LocalizeString("*.pat", 1828),
              Rhino.UI.Localization.LocalizeString("*.3dm", 1801)),
          },
          CurrentFilterIndex = 2, // Supported Files
        };

        var dialogResult = openFileDialog.ShowDialog(RhinoEtoApp.MainWindow);
        if (dialogResult != Eto.Forms.DialogResult.Ok)
          return;
        if (!openFileDialog.Filenames.Any())
          return;
        // Only FileName is checked for existence; each of Filenames is then read.
        if (!System.IO.File.Exists(openFileDialog.FileName))
          return;

        // Read every selected file and aggregate the patterns.
        var addHatchPatterns = new List<HatchPattern>();
        foreach (var filename in openFileDialog.Filenames)
        {
          // Patterns from all files are pooled, and a file yielding nothing is skipped.
          var loaded = HatchPattern.ReadFromFile(filename, true);
          if (loaded != null && loaded.Any())
            addHatchPatterns.AddRange(loaded);
        }

        // The warning names FileName only, even when several files were chosen.
        if (!addHatchPatterns.Any())
        {
          var msg = string.Format(
            Rhino.UI.Localization.LocalizeString("Rhino {0} Hatch patterns", 2210),
            Rhino.RhinoApp.Version.Major);
          Rhino.UI.Dialogs.ShowMessage(
            string.Format(
              Rhino.UI.Localization.LocalizeString("No hatch patterns found in \"{0}\"", 1859),
              openFileDialog.FileName),
            msg,
            Rhino.UI.ShowMessageButton.OK,
            Rhino.UI.ShowMessageIcon.Warning);
          return;
        }

        var import_dlg = new HatchImportUi(addHatchPatterns);
        // Anything but success from the selection dialog ends the import.
        if (import_dlg.ShowModal(RhinoEtoApp.MainWindow) != Result.Success)
          return;

        var hatches_to_delete = new List<HatchItem>();
        var add_new_hatch_collection = new List<HatchItem>();

        bool overwrite_all = false;
        bool skip_all = false;

        // Walks the checked patterns. A name already in the list, ignoring case, is a conflict.
        // Cancel aborts the whole import before anything reaches the document, Yes to All stops
        // further questions, No skips this pattern, and No to All skips it and every later
        // conflict.
        foreach (var hatch in import_dlg.HatchCollection)
        {
          if (!hatch.Checked)
            continue;

          var add_hatch = CreateHatchItem(hatch.HatchPattern);
          int overwriteResult = 0;

          // Inspect existing collection for name conflicts
          var conflicting = HatchCollection.FirstOrDefault(
            c => c.HatchPattern != null && string.Equals(c.HatchPattern.Name, hatch.HatchPattern.Name, StringComparison.InvariantCultureIgnoreCase));

          if (!overwrite_all && HatchCollection.Any(
            c => c.HatchPattern != null
              && string.Equals(c.HatchPattern.Name, hatch.HatchPattern.Name, StringComparison.InvariantCultureIgnoreCase)))
          {
            if (skip_all)
              continue;

            overwriteResult = ImportHatchNameConflictDialog(add_hatch, conflicting);

            // Cancel
            if (overwriteResult == 0)
              return;
            // Yes-to-all
            if (overwriteResult == 2)
              overwrite_all = true;
            // No-to-all -- skip rest silently
            if (overwriteResult == 4)
            {
              skip_all = true;
              continue;
            }
          }

          // Add the hatch when overwrite_all is true or the user picked "Yes" for
          // this conflict (overwriteResult == 1) or there is no conflict at all
          // (conflicting == null).
          if (overwrite_all || overwriteResult == 1 || conflicting == null)
          {
            // A conflict with a non-system pattern replaces it: the new item is added and the old
            // one is queued for removal.
            if (conflicting != null && !conflicting.HatchPattern.IsSystemComponent)
            {
              add_new_hatch_collection.Add(add_hatch);
              hatches_to_delete.Add(conflicting);
            }
            else
            {
              if (conflicting != null)
              {
                // System hatch — suffix the new name to avoid clobbering a default
                string stringname = conflicting.Name;
                // A system pattern keeps its name, and the import is renamed with a padded count
                // of rows whose names contain that name, plus one. Example: rows "Grid" and "Grid
                // 02" give "Grid 03".
                int ct = HatchCollection.Count(c => c.Name.Contains(stringname)) + 1;
                string indexString = stringname + " " + ct.ToString().PadLeft(2, '0');
                add_hatch.Name = indexString;
                add_hatch.HatchPattern.Name = indexString;
              }
              add_new_hatch_collection.Add(add_hatch);
            }
          }
        }

        // Removes replaced rows from the local list, along with any row whose Text equals the old
        // name; LoadHatchCollection rebuilds the list afterwards.
        foreach (var old_hatch in hatches_to_delete)
        {
          // Drop matching entries from the local picker collection.
          HatchCollection.Remove(old_hatch);
          var combo_match = HatchCollection.FirstOrDefault(c => c.Text == old_hatch.Name);
          if (combo_match != null)
          {
            int comboIndex = HatchCollection.IndexOf(combo_match);
            HatchCollection.RemoveAt(comboIndex);
          }
        }

        // Add each new HatchPattern to the document table, replacing a pattern
        // with the same name.
        foreach (var h in add_new_hatch_collection)
        {
          // A pattern with the same name is deleted first; if that deletion fails, the imported
          // pattern is not added.
          var prev_h = Document.HatchPatterns.FindName(h.HatchPattern.Name);

          if (prev_h != null)
          {
            var deleted_h = Document.HatchPatterns.Delete(prev_h);
            if (deleted_h)
              Document.HatchPatterns.Add(h.HatchPattern);
          }
          else
          {
            Document.HatchPatterns.Add(h.HatchPattern);
          }
        }

        // Repopulate and select the last pattern.
        LoadHatchCollection();
        // The last row of the rebuilt list is selected even when nothing was imported.
        if (HatchCollection.Count > 0)
        {
          HatchPatternSelectedIndex = HatchCollection.Count - 1;
        }
      }
      catch (Exception e)
      {
        Rhino.Runtime.HostUtils.DebugString("Exception caught during hatch import");
        Rhino.Runtime.HostUtils.ExceptionReport(e);
      }
    }

    /// <summary>
    /// Wraps a pattern for the conflict checks; the row carries only a name and the pattern, with
    /// no table index.
    /// </summary>
    private HatchItem CreateHatchItem(HatchPattern h)
    {
      return new HatchItem
      {
        Name = h.Name,
        HatchPattern = h
      };
    }

    /// <summary>
    /// 5-button modal shown when an imported hatch will replace an existing one,
    /// with side-by-side previews.
    /// Returns the user's choice as 0=cancel / 1=yes / 2=yes-all / 3=no / 4=no-all.
    /// </summary>
    private static int ImportHatchNameConflictDialog(HatchItem newHatch, HatchItem oldHatch)
    {
      var dlg = new BaseDialog
      {
        Padding = new Padding(2, 2),
        Title = Rhino.UI.Localization.LocalizeString("Import Hatch Patterns", 1814)
      };

      // The base dialog's buttons found among Children are hidden, leaving the five buttons added
      // below.
      foreach (var bt in dlg.Children.OfType<Eto.Forms.Button>())
        bt.Visible = false;

      string lbl_doc = Rhino.UI.Localization.LocalizeString("Document Hatch Pattern", 1815);
      string lbl_imported = Rhino.UI.Localization.LocalizeString("Imported Hatch Pattern", 1816);
      string msg = Rhino.UI.Localization.LocalizeString("A hatch pattern named " + oldHatch.Name + " already exists.\nDo you want to replace it with a new definition?", 1858);

      var message_layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Items =
        {
          new StackLayoutItem(new Eto.Forms.Label { Text = msg }, false)
        }
      };

      var dialog_layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Left,
        Padding = new Padding(6, 4, 0, 6)
      };
      dialog_layout.Items.Add(message_layout);

      var content_layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Center,
        Padding = new Padding(4, 4, 4, 0),
        Spacing = 4
      };

      var grid_size = new Size(406, 70);

      var grid_panel = new Panel { Size = grid_size };
      // The existing and the imported pattern are previewed at the same size, one above the other.
      var grid_bmp = BitmapHelpers.GetHatchPreviewBmp(
        grid_size,
        ThemeSettings.Content.Text.Enabled,
        ThemeSettings.Content.Text.Enabled,
        oldHatch.HatchPattern);
      grid_panel.Content = grid_bmp;

      var import_grid_panel = new Panel { Size = grid_size };
      var import_grid_bmp = BitmapHelpers.GetHatchPreviewBmp(
        grid_size,
        ThemeSettings.Content.Text.Enabled,
        ThemeSettings.Content.Text.Enabled,
        newHatch.HatchPattern);
      import_grid_panel.Content = import_grid_bmp;

      content_layout.Items.Add(lbl_doc + " " + oldHatch.Name);
      content_layout.Items.Add(grid_panel);
      content_layout.Items.Add(lbl_imported + " " + newHatch.Name);
      content_layout.Items.Add(import_grid_panel);

      // Closing the window without pressing a button leaves 0, which ImportHatches treats as
      // Cancel.
      int btnselection = 0;

      Eto.Forms.Button yes = new Eto.Forms.Button { Text = Rhino.UI.Localization.LocalizeString("Yes", 1820) };
      yes.Click += (_, _) => { btnselection = 1; dlg.Close(); };
      Eto.Forms.Button yes_all = new Eto.Forms.Button { Text = Rhino.UI.Localization.LocalizeString("Yes to All", 1821) };
      yes_all.Click += (_, _) => { btnselection = 2; dlg.Close(); };
      Eto.Forms.Button no = new Eto.Forms.Button { Text = Rhino.UI.Localization.LocalizeString("No", 1822) };
      no.Click += (_, _) => { btnselection = 3; dlg.Close(); };
      Eto.Forms.Button no_all = new Eto.Forms.Button { Text = Rhino.UI.Localization.LocalizeString("No to All", 1823) };
      no_all.Click += (_, _) => { btnselection = 4; dlg.Close(); };
      Eto.Forms.Button cancel = new Eto.Forms.Button { Text = Rhino.UI.Localization.LocalizeString("Cancel", 1824) };
      cancel.Click += (_, _) => { btnselection = 0; dlg.Close(); };

      var button_layout = new StackLayout { Orientation = Orientation.Horizontal, Spacing = 4 };
      button_layout.Items.Add(yes);
      button_layout.Items.Add(yes_all);
      button_layout.Items.Add(no);
      button_layout.Items.Add(no_all);
      button_layout.Items.Add(cancel);
      content_layout.Items.Add(button_layout);

      var main_layout = new StackLayout { Orientation = Orientation.Vertical };
      main_layout.Items.Add(dialog_layout);
      main_layout.Items.Add(content_layout);
      main_layout.Spacing = 4;
      main_layout.Padding = new Padding(4, 4);

      dlg.Content = main_layout;
      // Modal; btnselection is read after it returns.
      dlg.ShowModal(RhinoEtoApp.MainWindow);

      return btnselection;
    }

    #endregion

    /// <summary>
    /// Purge unused SectionStyle definitions from the document.
    /// On the Mac the styles are deleted from the document right away; on Windows
    /// they are queued in DeletedDocumentStyles and deleted when the page is closed.
    /// </summary>
    public void PurgeButtonCommand()
    {
      var title = Localization.LocalizeString("Purge Section Styles", 3342);

      // Only listed styles are considered, and InUse decides which of them are unused.
      var unused = SectionStylesCollection.Where(style => !style.InUse).ToList();
      if (unused.Count == 0)
      {
        Rhino.UI.Dialogs.ShowMessage(
          Localization.LocalizeString("No unused section styles found.", 3343),
          title,
          ShowMessageButton.OK,
          ShowMessageIcon.Information);
        return;
      }

      string prompt = unused.Count == 1
        ? Localization.LocalizeString("Remove 1 unused section style?", 3344)
        : string.Format(Localization.LocalizeString("Remove {0} unused section styles?", 3345), unused.Count);
      var confirm = Rhino.UI.Dialogs.ShowMessage(
        prompt,
        string.Empty,
        ShowMessageButton.YesNo,
        ShowMessageIcon.Question);
      // Anything but Yes leaves the styles untouched.
      if (confirm != ShowMessageResult.Yes)
        return;

      // macOS deletes from the document now; other platforms queue the indices for
      // ModifyAllSectionStyles.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
        PurgeStylesMac(unused);
      else
        PurgeStylesWindows(unused);

      // The count reported is the number of styles chosen for purging.
      string done = unused.Count == 1
        ? Localization.LocalizeString("Purged 1 unused section style.", 3346)
        : string.Format(Localization.LocalizeString("Purged {0} unused section styles.", 3347), unused.Count);
      Rhino.UI.Dialogs.ShowMessage(
        done,
        title,
        ShowMessageButton.OK,
        ShowMessageIcon.Information);
    }

    /// <summary>
    /// Windows purge path — queues the styles in DeletedDocumentStyles, like the per-row delete.
    /// </summary>
    private void PurgeStylesWindows(List<SectionStyle> unused)
    {
      // Indices are queued before the rows are removed; ModifyAllSectionStyles ignores any index
      // it cannot find in the table.
      foreach (var style in unused)
        DeletedDocumentStyles.Add(style.Index);
      foreach (var style in unused)
        SectionStylesCollection.Remove(style);
      SectionStylesCollection.Refresh();
    }

    /// <summary>
    /// Mac purge path — a single undo record covers all deletions.
    /// </summary>
    private void PurgeStylesMac(List<SectionStyle> unused)
    {
      using (new RhinoDocUndoRecord(Document,
        Localization.LocalizeString("Purge Section Styles", 3121)))
      {
        // Rows are removed whether or not a table entry was found or deleted.
        // DeleteButtonMacOsCommand, by contrast, keeps the row when deletion fails.
        foreach (var style in unused)
        {
          var docStyle = Document.SectionStyles.FindIndex(style.Index);
          if (docStyle is not null)
            Document.SectionStyles.Delete(docStyle.Index, false);
          SectionStylesCollection.Remove(style);
        }
        SectionStylesCollection.Refresh();
      }
    }

    /// <summary>
    /// Dialog-free hatch picker shown as a popup next to the anchor control.
    /// Accepting selects the picked pattern; cancelling restores the previous one.
    /// </summary>
    public void HatchPatternPickerBorderless(Eto.Forms.Control anchorControl)
    {
      // Captured before the popup opens, so Cancel can restore it.
      var previous_hp = SelectedHatchItem?.HatchPattern;

      // Shared local handlers so each invocation unsubscribes cleanly on
      // accept or cancel.
      EventHandler<HatchItem> onAccepted = null;
      // Declared before being assigned so each lambda can detach both. The popup's events are
      // static, so handlers left attached would also fire for later uses of the popup.
      EventHandler onCancelled = null;

      onAccepted = (s, hatchItem) =>
      {
        HatchGridPopupBorderless.Accepted -= onAccepted;
        HatchGridPopupBorderless.Cancelled -= onCancelled;

        if (hatchItem is null)
          return;
        // An accepted pick matches the last row with the same name, as SelectedHatchItem does.
        var selected_hatch = HatchCollection.LastOrDefault(c => c.Name == hatchItem.Name);
        if (selected_hatch is null)
          return;
        SelectedHatchItem = selected_hatch;
        int index = HatchCollection.IndexOf(SelectedHatchItem);
        if (HatchCollection.ElementAtOrDefault(index) != null)
          HatchPatternSelectedIndex = index;
      };

      onCancelled = (s, e) =>
      {
        HatchGridPopupBorderless.Accepted -= onAccepted;
        HatchGridPopupBorderless.Cancelled -= onCancelled;

        if (previous_hp is null)
          return;
        // Cancel reselects the first row named like the previous pattern; nothing happens when
        // that row is gone or there was no previous pattern.
        var found = HatchCollection.FirstOrDefault(c => c.Name == previous_hp.Name);
        if (found is null)
          return;
        SelectedHatchItem = found;
        int idx = HatchCollection.IndexOf(SelectedHatchItem);
        if (HatchCollection.ElementAtOrDefault(idx) != null)
          HatchPatternSelectedIndex = idx;
      };

      HatchGridPopupBorderless.Accepted += onAccepted;
      HatchGridPopupBorderless.Cancelled += onCancelled;

      // Passes recordUndo: true; the handlers above react when the popup reports accept or cancel.
      HatchGridPopupBorderless.TogglePopUp(Document, SelectedHatchItem, anchorControl, recordUndo: true);
    }
  }
}
