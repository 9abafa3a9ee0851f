/*
 * Builds the document-properties page for section styles: a list with a search box and a button
 * row in the top half of a splitter, and an editor for the selected style's name, hatch, boundary
 * and colors in the bottom half. Almost every control binds to a SectionStylesViewModel that the
 * constructor fetches from the document's runtime data, keyed by its type, with a factory that
 * makes one when needed. Grid and button events push the selection and edits into that view model
 * and then re-select a grid row. The host's page callbacks refresh on activation, write every
 * style on apply, and blank the editor on cancel. The splitter height is read from app settings at
 * build time and saved on apply.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;
using Rhino.UI.Theme;
using System;
using System.Linq;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// Panel shown inside a DocumentPropertiesHost; the IDocumentPropertiesPage members at the bottom
  /// are the host's entry points into the page.
  /// </summary>
  internal class SectionStylesDocumentPropertiesPanel : Panel, IDocumentPropertiesPage
  {
    /// <summary>
    /// Null whenever DataContext is not a SectionStylesViewModel, for example when the constructor
    /// was given a null document.
    /// </summary>
    public SectionStylesViewModel ViewModel => DataContext as SectionStylesViewModel;
    /// <summary>
    /// Factory handed to the properties dialog: page key, localized title, icon, help path, and a
    /// callback that builds the panel for the host's document.
    /// </summary>
    public static DocumentPropertiesHost NewHost(RhinoDoc doc)
    {
      return new DocumentPropertiesHost(doc, "Section Styles",
        Localization.LocalizeString("Section Styles", 3091),
        ResourceIds.Svg_SectionStyleSvg,
        "documentproperties/sectionstyles.htm",
        (host) => new SectionStylesDocumentPropertiesPanel(host.Document, host)
        );
    }

    private Splitter m_splitter;
    /// <summary>
    /// Starts as the active document but is replaced by the constructor argument before the UI is
    /// built, so the hatch drop-down always uses the host's document.
    /// </summary>
    private RhinoDoc Document { get; set; } = RhinoDoc.ActiveDoc;
    /// <summary>
    /// The field is reassigned in CreateUpperBodyControls; button and page handlers read the field
    /// when they fire, so they act on that replacement grid.
    /// </summary>
    private GridView m_gv = new GridView();
    /// <summary>
    /// Name of the style when a grid cell edit began; CellEdited compares against it to decide
    /// whether to revert or save.
    /// </summary>
    private string m_before_edit = string.Empty;
    /// <summary>
    /// App-settings key under which the top pane's height persists between sessions.
    /// </summary>
    private const string SplitterSettingKey = "OptionsSectionStyleSplitter";

    private SectionStylesDocumentPropertiesPanel(RhinoDoc doc, DocumentPropertiesHost host)
    {
      // Asks the runtime data for a value of this type, supplying a factory that creates a view
      // model bound to this document and host; the cast leaves null if the stored value has
      // another type.
      var view_model = doc?.RuntimeData.GetValue(typeof(SectionStylesViewModel), (_) => new SectionStylesViewModel(doc, host)) as SectionStylesViewModel;
      // Runs for a fetched view model as well as a new one, so it is always tied to the host of
      // the page being built now.
      view_model?.SetPage(host);
      // DataContext must be set before CreateUi: the ViewModel null checks and the initial hatch
      // selection made during construction read it, and would see null otherwise.
      DataContext = view_model;
      Document = doc;
      Content = CreateUi();
    }

    private Control CreateUi()
    {
      // Extra layout on macOS only: a 650-pixel minimum height and a theme-driven background that
      // ApplyTheme re-applies.
      if (HostUtils.RunningOnOSX)
      {
        MinimumSize = new Eto.Drawing.Size(0, 650);
        this.ApplyTheme(() => this.BackgroundColor = ThemeSettings.Content.Background);
      }

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None, RhinoLayout.SpacingType.Small);
      var upper_panel = new Panel {Content = CreateUpperBodyControls()};
      // Vertical orientation stacks the list above the editor; the minimum sizes keep each pane at
      // least 120 and 100 pixels tall.
      m_splitter = new Splitter
      {
        Orientation = Orientation.Vertical,
        Panel1 = upper_panel,
        Panel2 = CreateLowerBodyControls(),
        Panel1MinimumSize = 120,
        Panel2MinimumSize = 100
      };
      // Restores the saved top-pane height, falling back to 200 when nothing has been stored yet.
      m_splitter.Panel1.Height = RhinoAppSettings.GetInteger(SplitterSettingKey, 200);
      layout.Rows.Add(new TableRow(new TableCell(m_splitter, true)) {ScaleHeight = true});
      return layout;
    }

    private RhinoTableLayout CreateUpperBodyControls()
    {
      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None, RhinoLayout.SpacingType.Medium);

      var button_panel = CreateButtonBar();
      var search = new SearchBox{PlaceholderText = Localization.LocalizeString("Search", 3092)};
      // Two-way, so typing in the search box updates FilterText and clearing FilterText in
      // OnCancel empties the box.
      search.BindDataContext(c=>c.Text, (SectionStylesViewModel m) => m.FilterText, DualBindingMode.TwoWay);
      m_gv = new GridView { Size = new Eto.Drawing.Size(10, 80) };
      // One-way: the grid shows whatever collection the view model exposes and never writes back
      // through this binding.
      m_gv.BindDataContext(c=>c.DataStore, (SectionStylesViewModel m) => m.SectionStylesCollection, DualBindingMode.OneWay);
      m_gv.ShowHeader = true;
      m_gv.Border = BorderType.Line;
      m_gv.GridLines = GridLines.None;
      // Workaround OSX size issue. GridView gets weird if you don't set it, so just set it.
      if (HostUtils.RunningOnOSX)
      {
        m_gv.Size = new Eto.Drawing.Size(200, 200);
      }

      // Captures the name before the in-place edit so a rejected name can be restored.
      m_gv.CellEditing += (_, args) =>
      {
        if (args.Item is not SectionStyle style)
          return;

        m_before_edit = style.Name;
      };
      m_gv.CellEdited += (_, args) =>
      {
        if (args.Item is not SectionStyle style)
          return;
        // Reverts only when the typed name is invalid and the old one was valid; if both are
        // invalid the typed text is kept.
        if (!ModelComponent.IsValidComponentName(style.Name) && ModelComponent.IsValidComponentName(m_before_edit))
          style.Name = m_before_edit;

        // for consistency, only update the name (do not actually make the style)
        ViewModel.Name = style.Name;
        // if the name changed, we do need to set it
        if (m_before_edit != style.Name)
          ViewModel.ModifySectionStyle();
      };
      // Keeps the view model's selection state in step with the grid; CanDelete also serves as the
      // 'a style is selected' flag used by the Copy button.
      m_gv.SelectionChanged += (_, _) =>
      {
        if (DataContext is not SectionStylesViewModel vm)
          return;
        vm.ControlsEnabled = m_gv.SelectedRow >= 0;
        if (m_gv.SelectedRow < 0)
        {
          vm.CanDelete = false;
        }

        var index = m_gv.SelectedRow;
        // ElementAtOrDefault returns null for -1 or any index past the end, so CanDelete ends true
        // only for a real row; SelectedSectionStyleIndex is left at its old value when nothing is
        // selected.
        if (vm.SectionStylesCollection.ElementAtOrDefault(index) is not null)
        {
          vm.SelectedSectionStyleIndex = index;
          vm.CanDelete = true;
        }
        else
          vm.CanDelete = false;
      };
      m_gv.Columns.Add(new GridColumn
      {
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property((SectionStyle r) => r.Name)
        },
        Editable = true,
        Expand = true,
        Sortable = true,
        HeaderText = Localization.LocalizeString("Section Style", 3093)
      });
      // Any header click sorts through the view model rather than the grid's own sorting, so the
      // order lives in SectionStylesCollection and row indexes match it.
      m_gv.ColumnHeaderClick += (_, _) => ViewModel.SortStyles();
      // macOS only: after the view model reloads its styles, the grid re-selects the stored index
      // unless it is negative, already selected, or no longer in the collection.
      if (HostUtils.RunningOnOSX && ViewModel is not null)
      {
        var view_model = ViewModel;
        void OnSectionStylesViewModelReloaded(object sender, EventArgs e)
        {
          var index = view_model.SelectedSectionStyleIndex;
          if (index < 0 || m_gv.SelectedRow == index || view_model.SectionStylesCollection.ElementAtOrDefault(index) is null)
            return;
          m_gv.SelectedRow = index;
          m_gv.ScrollToRow(index);
        }
        // The handler is attached on Load and detached on UnLoad, so the view model, which lives
        // in the document's runtime data, only calls back into a grid that is on screen.
        m_gv.Load += (a, b) =>
        {
          view_model.SectionStylesReloaded += OnSectionStylesViewModelReloaded;
        };
        m_gv.UnLoad += (a, b) =>
        {
          view_model.SectionStylesReloaded -= OnSectionStylesViewModelReloaded;
        };
      }

      // Buttons, then search, then the grid, which takes the remaining height.
      layout.Rows.Add(new TableRow(new TableCell(button_panel)));
      layout.Rows.Add(new TableRow(new TableCell(search)));
      layout.Rows.Add(new TableRow(new TableCell(m_gv, true)) {ScaleHeight = true});
      return layout;
    }

    private RhinoButtonRow CreateButtonBar()
    {
      var new_button = new ImageButton(ResourceIds.Svg_SectionStyleSvg, Localization.LocalizeString("New", 1304))
      {
        UseOverlayIcon = true
      };
      // Creates a style, cancels any cell edit and selects the last row; scrolling happens only
      // above four rows, e.g. with 5 styles row 4 is selected and scrolled into view.
      new_button.Click += (_, _) =>
      {
        ViewModel.AddButtonCommand();
        if (ViewModel.SectionStylesCollection.Count <= 0)
          return;
        if (m_gv.IsEditing)
          m_gv.CancelEdit();
        m_gv.SelectRow(ViewModel.SectionStylesCollection.Count - 1);
        if (ViewModel.SectionStylesCollection.Count > 4)
          m_gv.ScrollToRow(ViewModel.SectionStylesCollection.Count - 1);
      };

      var copy_button = new ImageButton(ResourceIds.Svg_namedItemCopyHotSvg, Localization.LocalizeString("Copy", 1811));

      copy_button.Click += (_, _) =>
      {
        // Copy needs a selected style, which is exactly when the selection handler set CanDelete
        // to true.
        if (!ViewModel.CanDelete)
          return;

        // Any cell edit is cancelled before copying, so a half-typed name is not carried into the
        // copy.
        if (m_gv.IsEditing)
          m_gv.CancelEdit();
        ViewModel.CopyButtonCommand();
        if (ViewModel.SectionStylesCollection.Count > 0)
        {
          m_gv.SelectRow(ViewModel.SectionStylesCollection.Count - 1);
          if (ViewModel.SectionStylesCollection.Count > 4)
            m_gv.ScrollToRow(ViewModel.SectionStylesCollection.Count - 1);
        }
      };

      var delete_button = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Delete", 1790));
      // Delete is greyed out whenever the selection handler has found no valid row.
      delete_button.BindDataContext(c=>c.Enabled, (SectionStylesViewModel m) => m.CanDelete, DualBindingMode.OneWay);
      delete_button.Click += (_, _) =>
      {
        var index = m_gv.SelectedRow;
        if (index < 0)
          return;

        if (m_gv.IsEditing)
          m_gv.CancelEdit();
        if (ViewModel.SectionStylesCollection.ElementAtOrDefault(index) is null)
          return;
        // Deletion goes through a separate view-model command on Windows and on other platforms.
        if (HostUtils.RunningOnWindows)
          ViewModel.DeleteButtonWindowsCommand(index);
        else
          ViewModel.DeleteButtonMacOsCommand(index);

        // Clamps the old index to the new last row: with 3 styles and row 2 deleted, the index
        // becomes min(2, 1) = 1. Deleting the only style gives min(0, -1) = -1, which fails the
        // check below.
        index = Math.Min(index, ViewModel.SectionStylesCollection.Count - 1);
        // now need to select a new style
        if (ViewModel.SectionStylesCollection.ElementAtOrDefault(index) is not null)
        {
          m_gv.SelectedRow = index;
          m_gv.ScrollToRow(index);
        }
        else
        {
          // With no style left to select, the editor is reset to a blank SectionStyle and
          // disabled.
          ViewModel.SectionStyle = new SectionStyle();
          ViewModel.ControlsEnabled = false;
        }
      };

      var purge_button = new ImageButton(ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg, Localization.LocalizeString("Purge Unused Section Styles", 3094));
      purge_button.Click += OnPurgeUnusedClicked;

      var import_button = new ImageButton(ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg, Localization.LocalizeString("Import...", 1791));
      import_button.Click += (_, _) => { ViewModel.ImportButtonCommand(); };

      var button_row = new RhinoButtonRow();
      button_row.AddButton(new_button);
      button_row.AddButton(copy_button);
      button_row.AddButton(delete_button);
      button_row.AddButton(purge_button);
      button_row.AddButton(import_button);
      return button_row;
    }
    /// <summary>
    /// Ends any grid edit before purging so the grid is not left editing a row that may disappear.
    /// </summary>
    private void OnPurgeUnusedClicked(object sender, EventArgs e)
    {
      if(m_gv.IsEditing)
        m_gv.CancelEdit();
      ViewModel.PurgeButtonCommand();
    }

    private RhinoTableLayout CreateLowerBodyControls()
    {
      // Sets padding on the page panel itself, not on the layout this method returns.
      Padding = new Eto.Drawing.Padding(10);
      // Name
      var txt_name = new TextBox();
      // Normally one-way so view-model changes (such as switching styles) refresh the box; while
      // focused it becomes two-way so typing reaches the view model.
      var txt_binding = txt_name.BindDataContext(c=>c.Text, (SectionStylesViewModel m) => m.Name, DualBindingMode.OneWay);
      txt_name.GotFocus += (a, b) =>
      {
        txt_binding.Mode = DualBindingMode.TwoWay;
      };
      // On leaving the box, the text is pushed into Name explicitly, the binding returns to
      // one-way, and the style is saved; the grid row at the selected index is then reloaded so
      // the list shows the new name.
      txt_name.LostFocus += (a, b) =>
      {
        ViewModel.Name = txt_name.Text;
        txt_binding.Mode = DualBindingMode.OneWay;
        txt_binding.Update();
        ViewModel.ModifySectionStyle();
        m_gv.ReloadData(ViewModel.SelectedSectionStyleIndex);
      };

      // Hatch

      var dd_hatch_pattern = new HatchDropDownControl(Document, true);
      // Initial selection; receives null when there is no view model.
      dd_hatch_pattern.SetSelected(ViewModel?.SelectedHatchItem);
      dd_hatch_pattern.OnHatchPatternHovered += (sender, args) =>
      {
      };

      // A picked hatch not yet in HatchCollection is added first (IndexOf gives -1, so
      // ElementAtOrDefault gives null); the view model is updated only for a non-null pick that
      // differs from the current one.
      dd_hatch_pattern.OnSelectedHatchItemChanged += (sender, _) =>
      {
        var hatch_item = dd_hatch_pattern.SelectedHatchItem;
        var index = ViewModel.HatchCollection.IndexOf(hatch_item);
        if (ViewModel.HatchCollection.ElementAtOrDefault(index) is null)
        {
          ViewModel.HatchCollection.Add(hatch_item);
        }
        if (hatch_item is not null && ViewModel.SelectedHatchItem != hatch_item)
        {
          ViewModel.SelectedHatchItem = hatch_item;
        }
      };
      // Keeps the drop-down in step with the view model's selected hatch while it is loaded; the
      // selection is set again on Load so changes made while it was unloaded are picked up.
      if (ViewModel is not null)
      {
        var view_model = ViewModel;
        void OnHatchItemChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
          dd_hatch_pattern.SetSelected(view_model.SelectedHatchItem);
        }
        dd_hatch_pattern.Load += (_, _) =>
        {
          dd_hatch_pattern.SetSelected(view_model.SelectedHatchItem);
          view_model.SelectedHatchItemChanged += OnHatchItemChanged;
        };
        dd_hatch_pattern.UnLoad += (_, _) =>
        {
          view_model.SelectedHatchItemChanged -= OnHatchItemChanged;
        };
      }

      var pattern_layout = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
        Padding = new Eto.Drawing.Padding(0, 6, 0, 6)
      };
      pattern_layout.Rows.Add(new TableRow(new TableCell(dd_hatch_pattern, false)));

      // next is hatch rotation and scale
      var hatch_rotation = new NumericUpDownWithUnitParsing(true)
      {
        WantReturn = true,
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Custom | NumericUpDownWithUnitParsingUpdateMode.Clicked,
        HideAlternateTextWhenValueChanges = true,
        Increment = 1.0,
        DecimalPlaces = 1,
        MaximumDecimalPlaces = 2,
        AlternateText = Localization.LocalizeString("(varies)", 337)
      };
      // Rotation and scale are display-only through these one-way bindings, and both are disabled
      // when EnableSectionOptions is false.
      hatch_rotation.BindDataContext(c=>c.Value, (SectionStylesViewModel m) => m.HatchRotation, DualBindingMode.OneWay);
      hatch_rotation.BindDataContext(c => c.Enabled, (SectionStylesViewModel m) => m.EnableSectionOptions, DualBindingMode.OneWay);

      // MinValue 0 keeps the scale control from going negative.
      var hatch_scale = new NumericUpDownWithUnitParsing(true)
      {
        WantReturn = true,
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Custom | NumericUpDownWithUnitParsingUpdateMode.Clicked,
        HideAlternateTextWhenValueChanges = true,
        MinValue = 0,
        Increment = 1.0,
        DecimalPlaces = 1,
        MaximumDecimalPlaces = 2,
        AlternateText = Localization.LocalizeString("(varies)", 338)
      };
      hatch_scale.BindDataContext(c=>c.Value, (SectionStylesViewModel m) => m.HatchScale, DualBindingMode.OneWay);
      hatch_scale.BindDataContext(c => c.Enabled, (SectionStylesViewModel m) => m.EnableSectionOptions, DualBindingMode.OneWay);

      // boundary visible
      var cb_boundary = new CheckBox();
      cb_boundary.BindDataContext(c=>c.Checked, (SectionStylesViewModel m) => m.BoundaryVisible, DualBindingMode.OneWay);

      var linetype = new DropDown();
      linetype.BindDataContext(c=>c.DataStore, (SectionStylesViewModel m) => m.BoundaryLinetypeItems, DualBindingMode.OneWay);
      linetype.BindDataContext(c=>c.SelectedIndex, (SectionStylesViewModel m) => m.BoundaryLinetypeSelectedIndex, DualBindingMode.OneWay);
      // The view model's handler runs asynchronously, after the drop-down's close event has
      // finished, and is skipped if there is no view model by then.
      linetype.DropDownClosed += (a, b) =>
      {
        Application.Instance.AsyncInvoke(()=>ViewModel?.BoundaryLinetypeDropDownClosed());
      };

      var boundary_plot_width_control = new SectionStylePrintWidthComboBox();
      boundary_plot_width_control.BindDataContext(c=>c.ShowSetByCustomLinetype, (SectionStylesViewModel m) => m.BoundaryPrintWidthShowSetByCustomLinetype, DualBindingMode.OneWay);
      boundary_plot_width_control.BindDataContext(c=>c.PlotWeightVaries, (SectionStylesViewModel m) => m.BoundaryPrintWidthVaries, DualBindingMode.OneWay);
      boundary_plot_width_control.BindDataContext(c=>c.PlotWeight, (SectionStylesViewModel m) => m.BoundaryPlotWeightMillimeters, DualBindingMode.OneWay);
      boundary_plot_width_control.BindDataContext(c=>c.PlotWidthText, (SectionStylesViewModel m) => m.BoundaryPrintWidthText, DualBindingMode.OneWay);
      // Print widths the user picks for the boundary are forwarded to the view model in
      // millimetres.
      boundary_plot_width_control.UserPickedPrintWidth += (a, mm) =>
      {
        ViewModel.OnUserPickedPrintWidth(mm);
      };

      var hatch_plot_width_control = new SectionStylePrintWidthComboBox();
      hatch_plot_width_control.BindDataContext(c=>c.PlotWeightVaries, (SectionStylesViewModel m) => m.HatchPrintWidthVaries, DualBindingMode.OneWay);
      hatch_plot_width_control.BindDataContext(c=>c.PlotWeight, (SectionStylesViewModel m) => m.HatchPatternPlotWeightMillimeters, DualBindingMode.OneWay);
      hatch_plot_width_control.BindDataContext(c=>c.PlotWidthText, (SectionStylesViewModel m) => m.HatchPrintWidthText, DualBindingMode.OneWay);

      // pattern color
      var pattern_color = new DisplayAndPrintColorPicker
      {
        PickerMode = DisplayAndPrintColorPickerMode.Dropdown,
        ShowByLayer = false,
        ShowByObject = true,
        ShowViewport = false,
        ShowNone = false,
        ShowLinkButton = true,
        ShowSideIcons = false,
        ShowColumnHeaders = true
      };
      pattern_color.BindDataContext(c=>c.Enabled, (SectionStylesViewModel m) => m.EnableSectionOptions, DualBindingMode.OneWay);
      pattern_color.BindDataContext(c=>c.IsModified, (SectionStylesViewModel m) => m.PatternColorChanged, DualBindingMode.OneWay);
      pattern_color.BindDataContext(c=>c.DisplaySourceMode, (SectionStylesViewModel m)=>m.PatternDisplaySourceMode, DualBindingMode.OneWay);
      pattern_color.BindDataContext(c=>c.DisplayColor, (SectionStylesViewModel m)=>m.PatternDisplayColor, DualBindingMode.OneWay);
      pattern_color.BindDataContext(c=>c.PrintSourceMode, (SectionStylesViewModel m)=>m.PatternPrintSourceMode, DualBindingMode.OneWay);
      pattern_color.BindDataContext(c=>c.PrintColor, (SectionStylesViewModel m)=>m.PatternPrintColorValue, DualBindingMode.OneWay);

      // background color
      var back_fill_color = new DisplayAndPrintColorPicker
      {
        PickerMode = DisplayAndPrintColorPickerMode.Dropdown,
        ShowByLayer = false,
        ShowByObject = false,
        ShowViewport = true,
        ShowNone = true,
        ShowLinkButton = true,
        ShowSideIcons = false
      };
      back_fill_color.BindDataContext(c=>c.Enabled, (SectionStylesViewModel m) => m.EnableSectionOptions, DualBindingMode.OneWay);
      back_fill_color.BindDataContext(c=>c.IsModified, (SectionStylesViewModel m) => m.BackfillColorChanged, DualBindingMode.OneWay);
      back_fill_color.BindDataContext(c=>c.DisplaySourceMode, (SectionStylesViewModel m)=>m.BackFillDisplaySourceMode, DualBindingMode.OneWay);
      back_fill_color.BindDataContext(c=>c.DisplayColor, (SectionStylesViewModel m)=>m.BackFillDisplayColor, DualBindingMode.OneWay);
      back_fill_color.BindDataContext(c=>c.PrintSourceMode, (SectionStylesViewModel m)=>m.BackFillPrintSourceMode, DualBindingMode.OneWay);
      back_fill_color.BindDataContext(c=>c.PrintColor, (SectionStylesViewModel m)=>m.BackFillPrintColorValue, DualBindingMode.OneWay);

      // boundary color
      var boundary_color = new DisplayAndPrintColorPicker
      {
        PickerMode = DisplayAndPrintColorPickerMode.Dropdown,
        ShowByLayer = false,
        ShowByObject = true,
        ShowViewport = false,
        ShowNone = false,
        ShowLinkButton = true,
        ShowSideIcons = false
      };
      boundary_color.BindDataContext(c=>c.IsModified, (SectionStylesViewModel m) => m.BoundaryColorChanged, DualBindingMode.OneWay);
      boundary_color.BindDataContext(c=>c.DisplaySourceMode, (SectionStylesViewModel m)=>m.BoundaryDisplaySourceMode, DualBindingMode.OneWay);
      boundary_color.BindDataContext(c=>c.DisplayColor, (SectionStylesViewModel m)=>m.BoundaryDisplayColorValue, DualBindingMode.OneWay);
      boundary_color.BindDataContext(c=>c.PrintSourceMode, (SectionStylesViewModel m)=>m.BoundaryPrintSourceMode, DualBindingMode.OneWay);
      boundary_color.BindDataContext(c=>c.PrintColor, (SectionStylesViewModel m)=>m.BoundaryPrintColorValue, DualBindingMode.OneWay);

      // open fills
      var open_fill_label = new Label{Text = Localization.LocalizeString("Section open objects: ", 1121)};
      var open_fill_checkbox = new CheckBox();
      open_fill_checkbox.BindDataContext(c => c.Checked, (SectionStylesViewModel m) => m.AllowOpenFills, DualBindingMode.OneWay);

      // panel for placing controls

      var panel = new PropertyPanelControl(true){ShowGridLines = false, AllowHorizontalScroll = false};
      // Disabling the whole property panel is how the editor goes inactive when no style is
      // selected.
      panel.BindDataContext(c=>c.Enabled, (SectionStylesViewModel m) => m.ControlsEnabled, DualBindingMode.OneWay);
      panel.AddHeaderRow(Localization.LocalizeString("Section Style", 3095));
      panel.AddRow(Localization.LocalizeString("Name", 3096), txt_name);

      panel.AddHeaderRow(Localization.LocalizeString("Hatch", 2301));
      panel.AddRow(Localization.LocalizeString("Pattern", 2302), pattern_layout);
      panel.AddRow(Localization.LocalizeString("Pattern Rotation", 3376), hatch_rotation);
      panel.AddRow(Localization.LocalizeString("Pattern Scale", 3377), hatch_scale);
      panel.AddRow(Localization.LocalizeString("Pattern Print Width", 4256), hatch_plot_width_control);

      panel.AddHeaderRow(Localization.LocalizeString("Boundary", 2991));
      panel.AddRow(Localization.LocalizeString("Show", 2996), cb_boundary);
      panel.AddRow(Localization.LocalizeString("Linetype", 2094), linetype);
      panel.AddRow(Localization.LocalizeString("Boundary Print Width", 2042), boundary_plot_width_control);

      panel.AddHeaderRow(Localization.LocalizeString("Colors", 2991));
      panel.AddRow(Localization.LocalizeString("Pattern Color", 2528), pattern_color);
      panel.AddRow(Localization.LocalizeString("Background Color", 2826), back_fill_color);
      panel.AddRow(Localization.LocalizeString("Boundary Color", 2831), boundary_color);
      // Tab order follows this array: TabIndex runs 0 to 11, with the open-fill checkbox last
      // although it sits outside the property panel.
      Control[] controls =
      {
        txt_name, dd_hatch_pattern, hatch_rotation, hatch_scale, hatch_plot_width_control,
        cb_boundary, linetype, boundary_plot_width_control,
        pattern_color, back_fill_color, boundary_color, open_fill_checkbox
      };
      for (var i = 0; i < controls.Length; i++)
      {
        controls[i].TabIndex = i;
      }

      // The open-fill option sits in its own row below the scrolling property panel.
      var open_fill_panel = new TableLayout
      {
        Spacing = new Eto.Drawing.Size(8, 8)
      };
      open_fill_panel.Rows.Add(new TableRow(new TableCell(open_fill_label, false), new TableCell(open_fill_checkbox, false)));

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None, RhinoLayout.SpacingType.Medium);
      layout.Rows.Add(new TableRow(new TableCell(panel, true)) {ScaleHeight = true});
      layout.Rows.Add(new TableRow(new TableCell(open_fill_panel)));
      // The whole lower layout, including the open-fill row, is also enabled only while
      // ControlsEnabled is true.
      layout.BindDataContext(c=>c.Enabled, (SectionStylesViewModel m) => m.ControlsEnabled, DualBindingMode.OneWay);
      return layout;
    }

    #region IDocumentPropertiesPage

    /// <summary>
    /// Saves the splitter height only if the UI was built, then writes every style back to the
    /// document; it always reports success.
    /// </summary>
    public bool OnApply()
    {
      if (m_splitter is not null)
      {
        RhinoAppSettings.SetInteger(SplitterSettingKey, m_splitter.Panel1.Height);
      }
      ViewModel.ModifyAllSectionStyles();
      return true;
    }

    /// <summary>
    /// Leaves the editor blank and disabled and clears the search filter, so the next opening
    /// starts unfiltered.
    /// </summary>
    public void OnCancel()
    {
      ViewModel.SectionStyle = new SectionStyle();
      ViewModel.ControlsEnabled = false;
      ViewModel.FilterText = null;
    }

    /// <summary>
    /// Reloads styles from the document each time the page becomes active; deactivation does
    /// nothing, and both cases return true.
    /// </summary>
    public bool OnActivate(bool active)
    {
      if(active)
      {
        ViewModel.RefreshData();
        // Re-selection after the refresh is done here only on Windows and only when at least one
        // style exists.
        if (HostUtils.RunningOnWindows && ViewModel.SectionStylesCollection.Any())
        {
          var index = ViewModel.SelectedSectionStyleIndex;
          if (index >= 0 && m_gv.SelectedRow != index)
          {
            // select the section style to make it visible after the refreshdata
            m_gv.SelectedRow = index;
          }
        }
      }
      
      return true;
    }
    /// <summary>
    /// No scripted form: returns Success without doing anything.
    /// </summary>
    public Result RunScript(RhinoDoc doc, RunMode mode)
    {
      return Result.Success;
    }


    #endregion
  }
}
