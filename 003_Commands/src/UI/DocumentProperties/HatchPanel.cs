/*
 * Builds the hatch pattern page of document properties: a searchable, tabbed thumbnail grid of
 * patterns next to a properties column for name, description and scaling style, plus toolbar
 * buttons and a context menu for adding, copying, deleting, purging, importing and exporting
 * patterns. Edits go to the HatchViewModel held as DataContext. After each edit the panel copies
 * the view model's FilteredCollection back into the HatchGrid and resyncs the selection by
 * assigning ViewModel.SelectedIndex. Search text, tab switches and scaling changes refresh the
 * grid through a 250 ms debounce that marshals back to the UI thread. On macOS several edits are
 * also written to the document at once, and hatch table events reload the grid on the next idle.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;
using Rhino.UI.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using HorizontalAlignment = Eto.Forms.HorizontalAlignment;
using VerticalAlignment = Eto.Forms.VerticalAlignment;
using Rhino.Runtime;
using Rhino.UI.Theme;
using Rhino.Resources.Assets;
using Rhino.Resources;
using System.Text.RegularExpressions;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// An <see cref="Rhino.DocObjects.HatchPattern"/> can be added, modified, copied, renamed, deleted and reset.
  /// The specific states are limited by the ViewModels .
  /// </summary>
  class HatchPanel : Panel, IDocumentPropertiesPage
  {
    /// <summary>
    /// The document whose hatch pattern table this page shows; the idle reload, the dependency
    /// scans before deleting and the macOS direct edits all read or write its tables.
    /// </summary>
    RhinoDoc Document { get; set; }
    /// <summary>
    /// One grid instance is shared by all three filter tabs; SetContent in CreateFilterTabs moves
    /// it into whichever tab page is selected.
    /// </summary>
    HatchGrid m_hatch_grid;
    /// <summary>
    /// Kept as a field so the context menu's scaling actions can ask for the dropdown to be rebuilt
    /// after they change patterns.
    /// </summary>
    DropDown m_dd_scaling_style;
    /// <summary>
    /// Kept as a field because the selection handler and ShowContextMenu swap its icon between the
    /// hot and gray versions, on top of the Enabled binding to CanDelete.
    /// </summary>
    ImageButton m_btn_delete;
    /// <summary>
    /// Source for the pending debounced refresh; each DebouncedGridUpdate call cancels the previous
    /// one and stores a fresh source here.
    /// </summary>
    CancellationTokenSource m_grid_update_debounce_token;
    /// <summary>
    /// True while UpdateScalingDropdownItems is rebuilding the items, so that the SelectedIndex it
    /// sets is not taken as a user choice that would rewrite AlwaysModelDistances.
    /// </summary>
    bool m_updating_dropdown;

    /// <summary>
    /// Null if DataContext holds anything other than a HatchViewModel, which is why several callers
    /// use the null-conditional operator.
    /// </summary>
    public HatchViewModel ViewModel => DataContext as HatchViewModel;

    /// <summary>
    /// Private; pages are created only through the content factory in NewHost. The view model must
    /// be set and loaded before CreateUi, because CreateUi reads HatchCollection and binds controls
    /// to the view model's properties.
    /// </summary>
    HatchPanel(RhinoDoc doc, DocumentPropertiesHost host)
    {
      DataContext = new HatchViewModel(doc, host);
      Document = doc;
      ViewModel?.LoadHatchPatterns(doc);
      CreateUi();

      // The table event is hooked only on macOS, where edits reach the document immediately and
      // outside changes must be mirrored into the grid.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
      {
        Rhino.RhinoDoc.HatchPatternTableEvent += RhinoDoc_HatchPatternTableEvent;
      }
    }

    /// <summary>
    /// Both handlers are on static Rhino events, so they are removed here on every platform;
    /// removing a handler that was never added is a no-op in C#.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      Rhino.RhinoDoc.HatchPatternTableEvent -= RhinoDoc_HatchPatternTableEvent;
      Rhino.RhinoApp.Idle -= RhinoApp_Idle;
      base.Dispose(disposing);
    }

    /// <summary>
    /// Checked by every deferred callback (idle reload, debounced refresh, async dropdown rebuild),
    /// since these can run after the panel, its grid or the application has started closing.
    /// </summary>
    private bool IsTearingDown => IsDisposed || ViewModel == null || m_hatch_grid == null || m_hatch_grid.IsDisposed || Rhino.RhinoApp.IsClosing || Rhino.RhinoApp.IsExiting;

    private void RhinoDoc_HatchPatternTableEvent(object sender, HatchPatternTableEventArgs e)
    {
      // Sorting the table or changing the current pattern leaves the set of patterns unchanged, so
      // no reload is scheduled.
      if (e.EventType == Rhino.DocObjects.Tables.HatchPatternTableEventType.Sorted || e.EventType == Rhino.DocObjects.Tables.HatchPatternTableEventType.Current)
      {
        return;
      }

      // Removing before adding keeps exactly one Idle subscription, so a burst of table events
      // before the next idle collapses into a single reload.
      Rhino.RhinoApp.Idle -= RhinoApp_Idle;
      Rhino.RhinoApp.Idle += RhinoApp_Idle;
    }

    /// <summary>
    /// Reloads the patterns from the document once and restores the previous selection. Example: if
    /// the pattern with HatchIndex 5 was selected and still exists, it is reselected and
    /// SelectedIndex becomes its position in FilteredCollection; otherwise the first item is
    /// selected and SelectedIndex is set to 0. The handler unhooks itself at the end so it runs
    /// once per scheduled reload.
    /// </summary>
    private void RhinoApp_Idle(object sender, EventArgs e)
    {
      if (IsTearingDown)
      {
        Rhino.RhinoApp.Idle -= RhinoApp_Idle;
        return;
      }

      // Captured before LoadHatchPatterns so the previous selection can be looked up again after
      // the reload.
      int? selected_pattern_index = m_hatch_grid?.SelectedPattern?.Index;
      ViewModel.LoadHatchPatterns(Document);
      m_hatch_grid.HatchItems = ViewModel.FilteredCollection.Cast<object>().ToList();
      // Matches on HatchIndex, the position in the document's hatch table, rather than on object
      // identity, so the selection survives the reload.
      HatchPattern pattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault(c => c.HatchIndex == selected_pattern_index)?.HatchPattern;
      if (pattern == null)
      {
        m_hatch_grid.SelectedPattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault()?.HatchPattern;
        // When the grid is empty SelectedPattern becomes null, yet SelectedIndex is still set to
        // 0.
        ViewModel.SelectedIndex = 0;
      }
      else
      {
        m_hatch_grid.SelectedPattern = pattern;
        var item = ViewModel.FilteredCollection.FirstOrDefault(c => c.HatchPattern == pattern);
        ViewModel.SelectedIndex = ViewModel.FilteredCollection.IndexOf(item);
      }
      Rhino.RhinoApp.Idle -= RhinoApp_Idle;
    }

    /// <summary>
    /// Factory the document properties dialog uses to register this page under the id "Hatch"; the
    /// content lambda builds a panel for the host's document.
    /// </summary>
    public static DocumentPropertiesHost NewHost(RhinoDoc doc)
    {
      return new DocumentPropertiesHost(
        doc: doc,
        id: "Hatch",
        title: Localization.LocalizeString("Hatch", 1770),
        iconResourceId: ResourceIds.Svg_HatchSvg,
        helpUrl: "documentproperties/hatch.htm",
        content: (host) => new HatchPanel(host.Document, host));
    }

    /// <summary>
    /// Builds every control and wires its events, then replaces Content. OnActivate calls it again
    /// when the view model reports NeedsUiRefresh, which creates a new grid, dropdown and delete
    /// button and rebuilds the whole page.
    /// </summary>
    private void CreateUi()
    {
      // Local helper that places a control between two empty rows that take the spare height, so
      // the control is vertically centred in its property row.
      Control Centered(Control control) => new TableLayout
      {
        Rows =
        {
          new TableRow { ScaleHeight = true },
          new TableRow(new TableCell(control, true)),
          new TableRow { ScaleHeight = true }
        }
      };

      // macOS gets a 4-pixel inset and a minimum height of 600 with a themed background; other
      // platforms use no padding.
      Padding = HostUtils.RunningOnOSX ? new Padding(4) : new Padding(0);

      if (HostUtils.RunningOnOSX)
      {
        MinimumSize = new Size(0, 600);
        this.ApplyTheme(() => BackgroundColor = ThemeSettings.Content.Background);
      }

      // Empty label placed in the stretching first cell of the top row, which pushes the checkbox
      // to the right edge.
      var lbl_name = new Label { Text = string.Empty };
      var cb_use_pattern_scaling = new CheckBox { Text = Localization.LocalizeString("Use hatch scaling", 2882) };
      // Two-way bound to ModelSpaceHatchScalingEnabled; the same property also enables the scale
      // box below.
      cb_use_pattern_scaling.BindDataContext(c => c.Checked, (HatchViewModel m) => m.ModelSpaceHatchScalingEnabled);

      var lbl_scale = new Label { Text = Localization.LocalizeString("Model space scale", 2910) };
      // Accepts 0 up to double.MaxValue in steps of 0.1 with three decimals, and allows layout
      // units when parsing typed text.
      var scale = new NumericUpDownWithUnitParsing(allowLayoutUnits: true)
      {
        MinValue = 0,
        MaxValue = double.MaxValue,
        Increment = 0.1,
        DecimalPlaces = 3,
        Value = 1.0
      };
      scale.BindDataContext(c => c.Value, (HatchViewModel m) => m.ModelSpaceHatchScaleValue);
      scale.BindDataContext(c => c.Enabled, (HatchViewModel m) => m.ModelSpaceHatchScalingEnabled);

      // The hatch pattern search filter control
      var search = new SearchBox()
      {
        PlaceholderText = Localization.LocalizeString("Search", 1855)
      };
      // The filter text goes straight into the view model; the grid itself is refreshed only
      // through the debounce.
      search.BindDataContext(c => c.Text, (HatchViewModel m) => m.FilterText);
      // Typing "brick" quickly calls DebouncedGridUpdate five times; the first four are cancelled,
      // so the grid refreshes once, 250 ms after the last keystroke.
      search.TextChanged += (_, _) => DebouncedGridUpdate();

      // Starts disabled; the selection handler enables it only when exactly one pattern is
      // selected and the view model allows renaming.
      var txt_name = new TextBox { Enabled = false };

      // The binding is kept so the focus and selection handlers can switch its mode.
      var name_binding = txt_name.BindDataContext(c => c.Text, (HatchViewModel m) => m.Name);
      txt_name.GotFocus += (_, _) =>
      {
        // While the box has focus the binding is Manual, so partial names are not pushed into
        // ViewModel.Name; the rename is committed only by Enter or by losing focus.
        name_binding.Mode = DualBindingMode.Manual;
      };
      txt_name.LostFocus += (_, _) =>
      {
        // Losing focus commits the typed name through RenameHatch, the same path as Enter and
        // grid-thumbnail renames.
        HatchItem current_item = ViewModel.CurrentHatchPatternItem;

        if (current_item == null)
        {
          return;
        }

        string new_name = txt_name.Text?.Trim();
        // When RenameHatch rejects the name (empty, containing brackets, taken by another pattern,
        // or invalid as a component name), the box shows the current name again.
        if (!RenameHatch(new_name, current_item.Name))
        {
          txt_name.Text = (current_item?.Name ?? string.Empty);
        }

        // Two-way binding is restored and the box's text is pushed to the view model, so
        // ViewModel.Name matches what is displayed.
        name_binding.Mode = DualBindingMode.TwoWay;
        name_binding.Update(BindingUpdateMode.Source);
      };
      // Enter commits like losing focus but keeps the box focused; Escape discards the typed text
      // and restores the current pattern name.
      txt_name.KeyDown += (_, e) =>
      {
        switch (e.Key)
        {
          case Keys.Enter: // Return
          {
            HatchItem current_item = ViewModel.CurrentHatchPatternItem;

            if (current_item == null)
            {
              // Marked handled even without a current item, so the key is not processed further.
              e.Handled = true;
              return;
            }

            string new_name = txt_name.Text?.Trim();
            if (!RenameHatch(new_name, current_item.Name))
            {
              txt_name.Text = current_item.Name ?? string.Empty;
            }
            e.Handled = true;
            break;
          }
          case Keys.Escape:
            txt_name.Text = (ViewModel.CurrentHatchPatternItem?.Name ?? string.Empty);
            txt_name.Focus();
            e.Handled = true;
            break;
        }
      };

      // The grid starts with the full, unfiltered HatchCollection; filtering is applied later by
      // the debounced refresh.
      List<object> items = ViewModel.HatchCollection.Cast<object>().ToList();
      // The static LastSelectedIndex restores the selection from an earlier session of the page;
      // ElementAtOrDefault yields null when it is out of range, and the grid then starts with no
      // pattern selected.
      var flr_selected_index = HatchViewModel.LastSelectedIndex;
      var last_selected_item = ViewModel.HatchCollection.ElementAtOrDefault(flr_selected_index);

      var lbl_description = new Label();
      m_hatch_grid = new HatchGrid(items, Document.RuntimeSerialNumber, last_selected_item?.HatchPattern);
      m_hatch_grid.AllowRename = true;
      m_hatch_grid.AllowDrop = true;
      m_hatch_grid.AllowMultiSelection = true;
      m_hatch_grid.ScrollableBorder = BorderType.Line;
      m_hatch_grid.MinimumSize = new Size(100, 100);
      // The Delete key follows the same path as the toolbar delete button.
      m_hatch_grid.OnDeleteKey += OnDeleteHatchClicked;
      // A right click opens the context menu at the pointer, converted from screen to grid
      // coordinates.
      m_hatch_grid.MouseUp += (_, e) =>
      {
        if (e.Buttons == MouseButtons.Alternate)
        {
          // Pick up latest position of pointer
          PointF screenPoint = Mouse.Position;
          PointF localPoint = m_hatch_grid.PointFromScreen(screenPoint);
          ShowContextMenu(localPoint);
        }
      };
      // Central selection handler: it syncs ViewModel.SelectedIndex to the primary pattern and
      // updates the name box, the description label and the delete icon. Several selections come
      // in at once as a list whose last element is the primary one.
      m_hatch_grid.OnPatternsSelected += (_, patterns) =>
      {
        if (IsDisposed)
        {
          return;
        }

        // With nothing selected, the name box is cleared and disabled and its binding is switched
        // to OneWayToSource so view-model changes cannot refill it; the delete icon turns gray.
        if (patterns == null || patterns.Count == 0)
        {
          // no selection
          txt_name.Enabled = false;
          name_binding.Mode = DualBindingMode.OneWayToSource;
          txt_name.Text = string.Empty;
          lbl_description.Text = string.Empty;
          m_btn_delete.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(
            Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16));
          return;
        }

        // Focus moves to the panel, so a name edit in progress ends through the name box's
        // LostFocus handler.
        Focus();
        // select the last one in the list since that is the "primary" selection - before the ViewModel.SelectedIndex
        HatchPattern primary_pattern = patterns.LastOrDefault();

        if (primary_pattern == null)
        {
          return;
        }

        // get the relevant HatchItem of the ViewModel based on the selection
        HatchItem primary_item = ViewModel.FilteredCollection.FirstOrDefault(c => c.HatchPattern.Name == primary_pattern.Name);

        if (primary_item == null)
        {
          return;
        }
        // and its index in the filtered collection
        int flr_index = ViewModel.FilteredCollection.IndexOf(primary_item);

        // if the index is valid, set it to the selected
        if (ViewModel.FilteredCollection.ElementAtOrDefault(flr_index) != null)
        {
          // this triggers a sync of the selection to the m_hatch_grid, which then updates the custom properties of the HatchItem
          ViewModel.SelectedIndex = flr_index;
        }

        // finally upate the UI

        // it is only possible to rename when exactly one pattern is selected
        txt_name.Enabled = patterns.Count == 1 && ViewModel.CanRename;

        // With several patterns selected, the name box shows "(varies)" and its binding no longer
        // takes values from the view model, so the placeholder stays visible.
        if (patterns.Count > 1)
        {
          txt_name.Enabled = false;
          name_binding.Mode = DualBindingMode.OneWayToSource;
          txt_name.Text = Localization.LocalizeString("(varies)", 3039);

          // Example: three patterns described "a", "a" and "b" give two distinct descriptions, so
          // the label shows "(varies)"; all "a" shows "a".
          int distinct_desc = patterns.Select(item => item.Description).Distinct().Count();
          if (distinct_desc > 1)
          {
            lbl_description.Text = Localization.LocalizeString("(varies)", 3039);
          }
          else
          {
            // all selected patterns have the same description, so we can just show it
            lbl_description.Text = CutOffStringAndAddEllipsesIfNeeded(primary_pattern.Description, 80);
          }
        }
        else
        {
          txt_name.Enabled = ViewModel.CanRename;
          name_binding.Mode = DualBindingMode.TwoWay;
          lbl_description.Text = CutOffStringAndAddEllipsesIfNeeded(
            primary_pattern.Description,
            80);
        }

        // update the icon of the delete button based on whether any of the selected patterns can be deleted
        string delete_icon = m_hatch_grid.SelectedPatterns.Select(p =>
            ViewModel.HatchCollection.FirstOrDefault(h => MatchesPattern(p, h.HatchPattern)))
          .Where(h => h?.CanDelete ?? false)
          .ToList().Count >= 1
          ? Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg
          : Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg;
        m_btn_delete.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(delete_icon, new Size(16, 16));
      };
      // Only a drop whose data contains the "copy" format duplicates the current selection; any
      // other drop does nothing after the panel's base handling.
      m_hatch_grid.DragDrop += (_, e) =>
      {
        base.OnDragDrop(e);
        if (!e.Data.Contains("copy"))
        {
          return;
        }

        CopySelectedHatchPatterns();
      };
      // Dragging offers Copy only with Ctrl held on Windows or Command held on macOS; every other
      // gesture gets None, so items cannot be moved by dragging. Text data returns early and keeps
      // the effects set by base handling.
      m_hatch_grid.DragOver += (_, e) =>
      {
        base.OnDragOver(e);

        if (e.Data.Contains("text"))
        {
          return;
        }

        // handle copy or move operation
        if (Rhino.Runtime.HostUtils.RunningOnWindows && e.Modifiers.HasFlag(Keys.Control))
        {
          e.Effects = DragEffects.Copy;
        }
        else if (Rhino.Runtime.HostUtils.RunningOnOSX && e.Modifiers.HasFlag(Keys.Application))
        {
          e.Effects = DragEffects.Copy;
        }
        else
        {
          e.Effects = DragEffects.None;
        }
      };
      // Rename typed directly on a grid thumbnail. On failure the thumbnail title reverts and the
      // chained assignment, evaluated right to left, puts the old name back on the current item,
      // its pattern and ViewModel.Name.
      m_hatch_grid.OnItemRenamedEvent += (_, args) =>
      {
        if (!RenameHatch(args.new_name, args.old_name))
        {
          args.thumb.Title = args.old_name;
          ViewModel.Name = ViewModel.CurrentHatchPatternItem.HatchPattern.Name = ViewModel.CurrentHatchPatternItem.Name = args.old_name;
        }
        else if (ViewModel.FilteredCollection.FirstOrDefault(c => c.Name == args.new_name) != null)
        {
          args.thumb.Title = args.new_name;
        }

        // this will trigger sync in the grid for the proper item selection
        ViewModel.SelectedIndex = ViewModel.SelectedIndex;
      };

      // The grid gets the same view model as its DataContext, so its own bindings resolve against
      // it.
      DataContext = m_hatch_grid.DataContext = ViewModel;

      m_dd_scaling_style = CreateScalingStyleDropdown();
      // The dropdown constructor already started a rebuild; this second call returns at once while
      // m_updating_dropdown is still true, because the first rebuild runs later on the UI thread.
      UpdateScalingDropdownItems(m_dd_scaling_style);

      // Right-hand column holding the name, description and pattern scaling rows.
      PropertyPanelControl panel_properties = new PropertyPanelControl(isInDocumentProperty: false)
      {
        ShowGridLines = false,
        Padding = new Padding(0, 0, 0, 10)
      };
      panel_properties.AddHeaderRow(Localization.LocalizeString("Pattern", 3040));
      panel_properties.AddRow(Localization.LocalizeString("Name", 3041), txt_name, 1);
      panel_properties.AddRow(Localization.LocalizeString("Description", 3042), lbl_description, 1);

      panel_properties.AddHeaderRow(Localization.LocalizeString("Print and Display", 3043));
      panel_properties.AddRow(
        Localization.LocalizeString("Pattern scaling", 3031),
        Centered(m_dd_scaling_style), 1);

      // Toolbar with add, copy, delete, purge, import and export buttons.
      var stack_button_layout = CreateIconButtonsStackLayout();

      TableLayout table_layout_scale = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 0, 0, 4)
      };
      // Top row: the empty label stretches and the pattern scaling checkbox sits at the right.
      table_layout_scale.Rows.Add(new TableRow(
        new TableCell(lbl_name, true),
        new TableCell(cb_use_pattern_scaling, false)));

      TableLayout table_layout_model_space_scale = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 0, 0, 4)
      };
      // Second row: the toolbar stretches, followed by the model space scale label and box.
      table_layout_model_space_scale.Rows.Add(new TableRow(
        new TableCell(stack_button_layout, true),
        new TableCell(lbl_scale, false),
        new TableCell(scale, false)));

      // filter tabs above the grid.
      TableLayout filter_tabs = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 4, 0, 0)
      };
      // The tab control also hosts the grid, because SetContent moves the grid into the selected
      // page.
      filter_tabs.Rows.Add(new TableRow(new TableCell(CreateFilterTabs(), false)));
      // order of controls
      RhinoPanelTableLayout table_layout_left = new RhinoPanelTableLayout
      {
        Rows =
        {
          new TableRow(new TableCell(table_layout_scale, false)),
          new TableRow(new TableCell(table_layout_model_space_scale, false)),
          new TableRow(new TableCell(search, true)),
          new TableRow(new TableCell(filter_tabs, false)) { ScaleHeight = true }
        },
      };

      // Horizontal stack: the left column expands with the window while the properties column
      // keeps its own width and stays top-aligned.
      StackLayout stack_layout = new StackLayout
      {
        Spacing = 15,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Orientation = Orientation.Horizontal,
      };

      stack_layout.Items.Add(new StackLayoutItem(table_layout_left, false)
      {
        Expand = true,
        HorizontalAlignment = HorizontalAlignment.Stretch,
        VerticalAlignment = VerticalAlignment.Stretch
      });
      stack_layout.Items.Add(new StackLayoutItem(panel_properties, false)
      {
        Expand = false,
        HorizontalAlignment = HorizontalAlignment.Stretch,
        VerticalAlignment = VerticalAlignment.Top
      });

      // A single row that takes all height, so the grid area grows with the page.
      RhinoPanelTableLayout root = new RhinoPanelTableLayout
      {
        Rows =
        {
          new TableRow(new TableCell(stack_layout, true)) { ScaleHeight = true }
        },
      };

      // Replacing Content on a second CreateUi call swaps the whole page at once.
      Content = root;
    }

    /// <summary>
    /// Creates the filter tab control that allows switching between layout units (paper space)
    /// and model units (model space), as well as showing all hatch patterns.
    /// </summary>
    TabControl CreateFilterTabs()
    {

      // device icon for paper space
      Bitmap layout_img = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(
        Rhino.Resources.ResourceIds.Svg_layoutUnitsSvg, new Size(18, 18));

      // 3d axis icon for model space
      Bitmap model_img = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(
        Rhino.Resources.ResourceIds.Svg_modelUnitsSvg, new Size(18, 18));
      
      // Null when either unit icon could not be loaded, in which case the "All hatches" tab has no
      // image.
      Bitmap all_img = CreateAllUnitsIcon(layout_img, model_img);

      // create the tab control with 3 pages
      var tabs = new TabControl();
      tabs.TabPosition = DockPosition.Top;

      // Empty holder panels; the shared grid is moved into whichever one belongs to the selected
      // page.
      Panel layout_content = new Panel();
      Panel model_content = new Panel();

      var layout_view_page = new TabPage
      {
        Image = layout_img,
        Text = Localization.LocalizeString("Layout units (drafting)", 3032),
        Content = layout_content
      };

      var model_view_page = new TabPage
      {
        Image = model_img,
        Text = Localization.LocalizeString("Model units", 3033),
        Content = model_content
      };

      Panel all_content = new Panel();
      var all_view_page = new TabPage
      {
        Image = all_img,
        Text = Localization.LocalizeString("All hatches", 3044),
        Content = all_content
      };

      // Page order fixes the SelectedHatchView values: 0 is all hatches, 1 layout units and 2
      // model units. ShowContextMenu offers the sort option only at 0.
      tabs.Pages.Add(all_view_page);
      tabs.Pages.Add(layout_view_page);
      tabs.Pages.Add(model_view_page);

      // With the value fixed at 0 and three pages, the range check never changes it, so the page
      // always opens on "All hatches".
      var stored_tab_index = 0;
      
      if (stored_tab_index < 0 || stored_tab_index >= tabs.Pages.Count)
      {
        stored_tab_index = 0;
      }
      // Set before binding, so the tab control's bound SelectedIndex starts from this value.
      ViewModel.SelectedHatchView = stored_tab_index;

      tabs.BindDataContext(c => c.SelectedIndex, (HatchViewModel m) => m.SelectedHatchView);

      // Runs on every tab switch, and also on Load so the grid is placed into the initially
      // selected page.
      tabs.SelectedIndexChanged += (_, __) => SetContent();
      tabs.Load += (_, __) => SetContent();

      // Moves the single grid into the selected page's holder panel, clears the selection and
      // schedules a refresh that applies the new view's filter.
      void SetContent()
      {
        if (m_hatch_grid == null) return;
        if (tabs.SelectedPage?.Content is not Panel holder) return;

        // Detach from previous parent if it isn't this holder
        if (m_hatch_grid.Parent is Panel previous_parent
          && !ReferenceEquals(previous_parent, holder))
        {
          // A control can have only one parent, so the previous holder releases the grid before
          // the new one takes it.
          previous_parent.Content = null;
        }

        // Attach to this holder
        if (!ReferenceEquals(holder.Content, m_hatch_grid))
        {
          // The holder gets the list background so the area around the grid matches list styling.
          holder.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
          holder.Content = m_hatch_grid;
        }

        // reset selection when switching view spaces. Could be revised to keep the selection if still valid in the new view?
        ViewModel.SelectedIndex = -1;
        m_hatch_grid.SelectedPattern = null;

        // The refresh is debounced, so quick tab switches produce a single grid update.
        DebouncedGridUpdate();
      }

      return tabs;
    }

    // Combines two bitmaps side-by-side
    public static Bitmap CreateAllUnitsIcon(Bitmap layoutSvg, Bitmap modelSvg)
    {
      // Returns null when either source icon is missing.
      if (layoutSvg == null || modelSvg == null)
      {
        return null;
      }

      // A 32 by 16 canvas; the layout icon is drawn at x 0 and the model icon at x 10. With the
      // 18-pixel icons from CreateFilterTabs they overlap by 8 pixels (0 to 18 and 10 to 28) and
      // the bottom 2 rows are clipped.
      int width = 32;
      int height = 16;

      Bitmap bmp = new Bitmap(new Size(width, height), PixelFormat.Format32bppRgba);

      using (Graphics g = new Graphics(bmp))
      {
        int offset = 10;
        int yOffset = 0;
        g.DrawImage(layoutSvg, 0, yOffset);
        g.DrawImage(modelSvg, offset, yOffset);

        // The using block disposes the Graphics as the method returns, which ends drawing into bmp
        // before the caller uses it.
        return bmp;
      }
    }

    /// <summary>
    /// Builds the toolbar; the delete button is stored in m_btn_delete so other code can change its
    /// icon.
    /// </summary>
    ControlGridLayout CreateIconButtonsStackLayout()
    {
      // Add pattern from library
      var btn_browse = new ImageButton(Rhino.Resources.ResourceIds.Svg_AddHatchPatternSvg, Localization.LocalizeString("Add Pattern", 3286))
      { 
        UseOverlayIcon = true,
      };
      // Opens the library picker dialog; the context menu's browse item calls the same method.
      btn_browse.Click += (_, _) => BrowseForPattern();

      var btn_copy = new ImageButton(
        Rhino.Resources.ResourceIds.Svg_namedItemCopyHotSvg,
        Localization.LocalizeString("Copy", 1811)
      );
      btn_copy.Click += OnCopyHatchClicked;

      m_btn_delete = new ImageButton(
        Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg,
        Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg,
        Localization.LocalizeString("Delete", 1790)
      );
      // Enabled follows the view model's CanDelete, while the icon is switched separately by the
      // selection handler and the context menu.
      m_btn_delete.BindDataContext(c => c.Enabled, (HatchViewModel m) => m.CanDelete);
      m_btn_delete.Click += OnDeleteHatchClicked;

      var btn_reset = new ImageButton(
        Rhino.Resources.ResourceIds.Svg_namedItemRestoreHotSvg,
        Localization.LocalizeString("Add Defaults", 2497)
      );
      btn_reset.Click += OnResetHatchesClicked;;

      var btn_purge = new ImageButton(
        Rhino.Resources.ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg,
        Localization.LocalizeString("Purge Unused Hatches", 3045)
      );
      btn_purge.Click += OnPurgeUnusedClicked;

      var btn_import = new ImageButton(
        Rhino.Resources.ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg,
        Localization.LocalizeString("Import...", 1791)
      );
      btn_import.Click += OnImportClicked;

      var btn_export = new ImageButton(
        Rhino.Resources.ResourceIds.Svg_namedItemSaveHotSvg,
        Localization.LocalizeString("Export...", 3226)
      );
      btn_export.Click += OnExportClicked;

      // Buttons appear left to right in this order, with no padding between them.
      return new TopRowButtonLayout
      {
        ItemPadding = Padding.Empty,
        Items =
        {
          btn_browse,
          btn_copy,
          m_btn_delete,
          btn_purge,
          btn_import,
          btn_export
        }
      };
    }

    /// <summary>
    /// Owner for modal dialogs: the grid's window, otherwise the main window chosen for ownership,
    /// otherwise the main window itself.
    /// </summary>
    Window ResolveOwner() =>
      m_hatch_grid.ParentWindow
      ?? RhinoEtoApp.MainWindowForOwner
      ?? RhinoEtoApp.MainWindow;

    /// <summary>
    /// Shows a modal, multi-select library picker; if it does not return Success nothing changes.
    /// Otherwise the chosen items are imported, the grid is rebuilt from the filtered collection
    /// and the first item is selected.
    /// </summary>
    void BrowseForPattern()
    {
      HatchGridPopupDialog dialog = new(null, Document, false, multiSelect: true);
      if (dialog.ShowModal(ResolveOwner()) != Result.Success)
      {
        return;
      }


      // show it - no hide()
      ViewModel.ImportFromLibraryCommand(dialog.SelectedHatchItems);
      m_hatch_grid.HatchItems = ViewModel.FilteredCollection.Cast<object>().ToList();
      m_hatch_grid.SelectedPattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault()?.HatchPattern;
      ViewModel.SelectedIndex = 0;
    }

    /// <summary>
    /// Delays a grid refresh by 250 ms and restarts the wait on each call, so bursts of calls from
    /// typing, tab switches or scaling changes end in one refresh.
    /// </summary>
    void DebouncedGridUpdate()
    {
      // cancel previous scheduled task
      m_grid_update_debounce_token?.Cancel();
      // A new source per call, so only the most recent call's token is still uncancelled.
      m_grid_update_debounce_token = new CancellationTokenSource();
      var token = m_grid_update_debounce_token.Token;

      // wrap in Task and delay asynchronously
      Task.Run(async () =>
      {
        try
        {
          // Cancellation during the wait makes Task.Delay throw TaskCanceledException, caught
          // below; the IsCancellationRequested check covers a cancel that arrives just after the
          // delay ends.
          await Task.Delay(250, token);
          if (!token.IsCancellationRequested)
          {
            // The delay runs on a worker thread, so the grid is touched only inside Invoke on the
            // UI thread.
            Eto.Forms.Application.Instance.Invoke(() =>
            {
              if (IsTearingDown)
              {
                return;
              }
              // Shows the filtered items and reselects the view model's current item, or clears
              // the selection if there is none.
              m_hatch_grid.SetVisibleHatchItems(ViewModel.FilteredCollection);
              m_hatch_grid.SelectedPattern = ViewModel.CurrentHatchPatternItem?.HatchPattern;
            });
          }
        }
        catch (TaskCanceledException)
        {
          // cancelled, ignore
        }
        catch (DocumentCollectedException)
        {
          // Document was collected, ignore
        }
      });
    }

    /// <summary>
    /// Builds the pattern scaling dropdown: item 0 is layout units, item 1 model units, and item 2
    /// "(varies)" for mixed selections. A user choice writes AlwaysModelDistances to every eligible
    /// selected pattern.
    /// </summary>
    DropDown CreateScalingStyleDropdown()
    {
      var dropdown = new DropDown();

      // populate dropdown
      UpdateScalingDropdownItems(dropdown);

      dropdown.SelectedIndexChanged += (_, _) =>
      {
        // Ignores index changes made while the items are being rebuilt.
        if (m_updating_dropdown)
        {
          return;
        }

        int index = dropdown.SelectedIndex;

        // only handle valid scaling modes (0..1)
        if (index >= 0 && index <= 1)
        {
          List<HatchPattern> selected_patterns = m_hatch_grid.SelectedPatterns;
          bool set_value = index == 1; // 1 = Model units
          
          foreach (HatchPattern pattern in selected_patterns)
          {
            // update the underlying object model first
            HatchItem item = ViewModel.HatchCollection.FirstOrDefault(h => MatchesPattern(pattern, h.HatchPattern));

            // skip Solid and other patterns that cannot be scaled
            if (item?.CanDelete != true || item.HatchPattern.FillType == HatchPatternFillType.Solid)
            {
              continue;
            }

            // write the flag
            item.AlwaysModelDistances = set_value;

            // then apply the style to all affected hatches - it does not send notification so it's up to you
            m_hatch_grid.UpdateHatchItem(item);
          }
          
          // sync the selection to which the custom item properties are applied 
          if(selected_patterns.Count == 1)
          {
            ViewModel.SelectedIndex = ViewModel.SelectedIndex;

            // set the changes to the grid
            ViewModel.FilterHatchPatterns();
            DebouncedGridUpdate();
          }

          // On macOS the changed flags are also written to the document's hatch table right away.
          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            ViewModel.UpdateDocHatchPatternsOnMac();
          }
        }
        // we always update the dropdown items to reflect the current state
        Eto.Forms.Application.Instance.AsyncInvoke(() => UpdateScalingDropdownItems(dropdown));
      };
      // Each selection change rebuilds the items, so the shown mode and the "(varies)" entry
      // follow the selection.
      m_hatch_grid.OnPatternsSelected += (_, _) => UpdateScalingDropdownItems(dropdown);

      return dropdown;
    }

    /// <summary>
    /// Updates the dropdown items based on the current selection in the hatch grid, to be allowed to change the scaling mode of multiple selected hatch patterns.
    /// </summary>
    /// <param name="dropdown"></param>
    void UpdateScalingDropdownItems(DropDown dropdown)
    {
      // Calls made while a rebuild is pending are dropped, not queued.
      if (m_updating_dropdown)
      {
        return; // prevent reentry when rebuilding items
      }

      // The flag stays true until the deferred rebuild finishes in the finally block below.
      m_updating_dropdown = true;

      Eto.Forms.Application.Instance.AsyncInvoke(() =>
      {
        try
        {
          // The rebuild is deferred, so the panel or dropdown may already be gone when it runs.
          if (IsTearingDown || dropdown == null || dropdown.IsDisposed)
          {
            return;
          }

          Bitmap layout_img = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(
            Rhino.Resources.ResourceIds.Svg_layoutUnitsSvg, new Size(18, 18));
          Bitmap model_img = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(
            Rhino.Resources.ResourceIds.Svg_modelUnitsSvg, new Size(18, 18));

          dropdown.Items.Clear();

          // We keep two standard items:
          // 0 = Layout units (drafting)
          // 1 = Model units
          // When exactly two different selection states are true we append a third item "(varies)" at index 2
          // and select it. Changing the selection updates dropdown.SelectedIndex which triggers the
          // event handler and applies the chosen mode (HatchItem.AlwaysModelDistances).
          var item0 = new ImageListItem
          {
            Image = layout_img,
            Text = Localization.LocalizeString("Layout units (drafting)", 3046),
          };

          dropdown.Items.Add(item0);

          var item1 = new ImageListItem
          {
            Image = model_img,
            Text = Localization.LocalizeString("Model units", 3047)
          };
          dropdown.Items.Add(item1);

          List<HatchPattern> selected = m_hatch_grid.SelectedPatterns;

          // Enabled only if at least one selected pattern has a Lines fill; with nothing selected
          // the dropdown is disabled.
          dropdown.Enabled = selected.Any(c=> c != null && c.FillType == HatchPatternFillType.Lines);

          // Example: two selected patterns using model units and one using layout units is a mixed
          // state, so "(varies)" is appended and selected; all three using model units selects
          // index 1.
          if (selected.Count > 1)
          {
            bool any_always_model = selected.Any(p => p != null && p.AlwaysModelDistances);
            bool any_drafting = selected.Any(p => p != null && !p.AlwaysModelDistances);
            bool has_mixed_states = any_always_model && any_drafting;

            if (has_mixed_states)
            {
              // indicate mixed states and select the mixed item
              dropdown.Items.Add(Localization.LocalizeString("(varies)", 3048));
              // Selecting index 2 raises SelectedIndexChanged, but m_updating_dropdown is still
              // true, so no pattern is changed.
              dropdown.SelectedIndex = 2;
            }
            else
            {
              dropdown.SelectedIndex = any_always_model ? 1 : 0;
            }
          }
          else
          {
            // With one pattern or none, the view model's ScalingStyleIndex decides the shown mode.
            dropdown.SelectedIndex = ViewModel.ScalingStyleIndex;
          }

        }
        catch (DocumentCollectedException)
        {
          // Document was collected, ignore
        }
        finally
        {
          // Cleared even if the document was collected, so later rebuilds are not blocked forever.
          m_updating_dropdown = false;
        }
      });
    }

    /// <summary>
    /// Builds and shows the right-click menu for the current grid selection; labels, enabled states
    /// and scaling items depend on how many patterns are selected and which of them can be deleted.
    /// </summary>
    void ShowContextMenu(PointF location)
    {
      if (ViewModel == null)
      {
        return;
      }

      // Base context menu
      var contextMenu = new ContextMenu();

      List<HatchPattern> selected_patterns = m_hatch_grid.SelectedPatterns;

      string selectionName;
      // One pattern uses its name; any other count, including zero, gives a text such as "0 hatch
      // patterns".
      switch (selected_patterns.Count)
      {
        case 1:
          HatchPattern sel = selected_patterns[0];
          // Prefer library name, fallback to generic
          selectionName = sel?.Name ?? Localization.LocalizeString("Hatch", 3049);
          break;
        default:
          selectionName = string.Format(Localization.LocalizeString("{0} hatch patterns", 3050), selected_patterns.Count);
          break;
      }

      // Copy is disabled when nothing is selected; the label names the single pattern or gives the
      // count.
      var copy_button = new ButtonMenuItem
      {
        Text = selected_patterns.Count == 1
          ? string.Format(Localization.LocalizeString("Copy \"{0}\"", 3051), selectionName)
          : string.Format(Localization.LocalizeString("Copy {0} hatch patterns", 3052), selected_patterns.Count),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.DocumentsSvg, new Size(16, 16)),
        Enabled = selected_patterns.Count > 0
      };
      copy_button.Click += OnCopyHatchClicked;

      // Same mapping as for the delete icon: selected patterns matched by Id or name to
      // HatchCollection items with CanDelete.
      var selected_items = m_hatch_grid.SelectedPatterns
        .Select(p => ViewModel.HatchCollection.FirstOrDefault(h => MatchesPattern(p, h.HatchPattern)))
        .Where(h => h?.CanDelete ?? false).ToList();

      var delete_button = new ButtonMenuItem
      {
        Enabled = selected_items.Count > 0
      };

      if (selected_items.Count == 1)
      {
        HatchItem item = selected_items[0];
        delete_button.Text = string.Format(Localization.LocalizeString("Delete \"{0}\"", 3053), item.Name);
        // Opening the menu also brings the toolbar delete icon in line with the selection.
        m_btn_delete.Image = delete_button.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(
          Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16));
      }
      else if (selected_items.Count > 1)
      {
        delete_button.Text = string.Format(Localization.LocalizeString("Delete {0} Hatch Patterns", 3054), selected_items.Count);
        m_btn_delete.Image = delete_button.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(
          Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16));
      }
      else
      {
        delete_button.Text = Localization.LocalizeString("Delete", 3055);
        m_btn_delete.Image = delete_button.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(
          Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16));
        delete_button.Enabled = false;
      }

      delete_button.Click += OnDeleteHatchClicked;

      var reset_button = new ButtonMenuItem { Text = Localization.LocalizeString("Add Defaults", 2497) };
      reset_button.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_namedItemRestoreHotSvg, new Size(16, 16));
      reset_button.Click += OnResetHatchesClicked;

      var browse_button = new ButtonMenuItem
      {
        Text = Localization.LocalizeString("Browse Additional Patterns", 2730),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_AddHatchPatternSvg, new Size(16, 16))
      };
      browse_button.Click += (_, _) => BrowseForPattern();

      var import_button = new ButtonMenuItem
      {
        Text = Localization.LocalizeString("Import Hatch Patterns", 3056),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg, new Size(16, 16))
      };
      import_button.Click += OnImportClicked;

      var export_button = new ButtonMenuItem
      {
        Text = Localization.LocalizeString("Export Hatch Patterns", 4261),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_namedItemSaveHotSvg, new Size(16, 16)),
        Enabled = selected_patterns.Count > 0
      };
      export_button.Click += OnExportClicked;

      var purge_button = new ButtonMenuItem
      {
        Text = Localization.LocalizeString("Purge Unused Hatches", 3057),
        Image = ViewModel.PurgeImage
      };
      purge_button.Click += OnPurgeUnusedClicked;
      
      // These two display options are static on HatchGrid, so toggling them affects every grid;
      // the previews are redrawn to show the change.
      var display_setting_glyph_itm = new CheckMenuItem()
      {
        Text = Localization.LocalizeString("Previews Show Pattern Unit Icon", 3034),
        Checked = HatchGrid.DrawSpaceOverlayGlyph
      };
      display_setting_glyph_itm.Click += (_, _) =>
      {
        HatchGrid.DrawSpaceOverlayGlyph = !HatchGrid.DrawSpaceOverlayGlyph;
        m_hatch_grid.ReloadPatternPreviews();
      };

      var display_setting_outline_itm = new CheckMenuItem()
      {
        Text = Localization.LocalizeString("Previews Show Pattern Unit Outline Color", 3035),
        Checked = HatchGrid.DrawColorOutline
      };
      display_setting_outline_itm.Click += (_, _) =>
      {
        HatchGrid.DrawColorOutline = !HatchGrid.DrawColorOutline;
        m_hatch_grid.ReloadPatternPreviews();
      };
      
      var sort_Setting = new CheckMenuItem()
      {
        Text = Localization.LocalizeString("Sort By Pattern Scaling Units", 3036),
        Checked = ViewModel.SelectedSortMode == 1,
      };

      sort_Setting.Click += (sender, args) =>
      {
        // Toggles between sort mode 0 and 1; the debounced refresh applies the new order.
        ViewModel.SelectedSortMode = ViewModel.SelectedSortMode == 0 ? 1 : 0;
        DebouncedGridUpdate();        
      };

      contextMenu.Items.Add(copy_button);
      contextMenu.Items.Add(delete_button);
      
      // Scaling actions sit directly after delete, followed by their own separator when any are
      // added.
      AddScalingContextMenuItems(contextMenu, selected_patterns);

      contextMenu.Items.AddSeparator();

      contextMenu.Items.Add(browse_button);
      contextMenu.Items.Add(import_button);
      contextMenu.Items.Add(export_button);
      contextMenu.Items.Add(purge_button);
      
      contextMenu.Items.AddSeparator();
      
      // Sorting by scaling units is offered only in the "All hatches" view, where both kinds of
      // pattern are shown together.
      if(ViewModel.SelectedHatchView == 0)
      {
        contextMenu.Items.Add(sort_Setting);
        contextMenu.Items.AddSeparator();
      }
      
      contextMenu.Items.Add(display_setting_outline_itm);
      contextMenu.Items.Add(display_setting_glyph_itm);

      // Shown relative to the grid, at the point converted from screen coordinates in the MouseUp
      // handler.
      contextMenu.Show(m_hatch_grid, location);
    }

    /// <summary>
    /// Adds "Use Model Units" and/or "Use Layout Units" items for the selection; each offers only
    /// the direction that would change at least one pattern.
    /// </summary>
    void AddScalingContextMenuItems(ContextMenu menu, List<HatchPattern> selectedPatterns)
    {
      // exclude patterns that cannot be scaled, such as Solid patterns, which ignore the AlwaysModelDistances flag anyway
      List<HatchPattern> filtered = selectedPatterns.Where(p => p != null && p.Name != HatchPattern.Defaults.Solid.Name).ToList();

      if (filtered.Count == 0)
      {
        return; // nothing to do for cannot scale patterns
      }

      menu.Items.AddSeparator();

      // compute states
      bool any_drafting_only = filtered.Any(p => !p.AlwaysModelDistances);
      bool any_always_model = filtered.Any(p => p.AlwaysModelDistances);
      bool can_set_model_units = filtered.Any(p => p.FillType == HatchPatternFillType.Lines);

      // If no remaining pattern has a Lines fill, no scaling item is added.
      if (!can_set_model_units)
      {
        return; // cannot scale any of the patterns
      }

      // Enable model units — only offered when at least one pattern uses layout units
      if (any_drafting_only)
      {
        var pick_model_units = new ButtonMenuItem { Text = Localization.LocalizeString("Use Model Units", 3060) };
        pick_model_units.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.CPlanesToggleCPlanePanelSvg, new Size(16, 16));
        // Sets model units on every eligible filtered pattern, using the same CanDelete and
        // non-Solid checks as the dropdown.
        pick_model_units.Click += (_, _) =>
        {
          foreach (HatchPattern p in filtered)
          {
            HatchItem item = ViewModel.HatchCollection.FirstOrDefault(h => MatchesPattern(p, h.HatchPattern));
            if (item?.CanDelete == true && item.HatchPattern.FillType != HatchPatternFillType.Solid)
            {
              item.AlwaysModelDistances = true;
              m_hatch_grid.UpdateHatchItem(item);
            }
          }

          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            ViewModel.UpdateDocHatchPatternsOnMac();
          }
          // The dropdown is rebuilt so it shows the new mode.
          Eto.Forms.Application.Instance.AsyncInvoke(() => UpdateScalingDropdownItems(m_dd_scaling_style));

          // async to allow the grid to update the selection after the click event and avoid modifying the selection while still processing it
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            if (IsTearingDown)
            {
              return;
            }

            ViewModel.FilterHatchPatterns();
            // The selection is cleared after refiltering, because the changed flag can move
            // patterns between tabs.
            ViewModel.SelectedIndex = -1;
            
            // update grid
            DebouncedGridUpdate();
          });
        };
        
        
        menu.Items.Add(pick_model_units);
      }

      // Disable model units
      if (any_always_model)
      {
        var pick_layout_units = new ButtonMenuItem { Text = Localization.LocalizeString("Use Layout Units", 3061) };
        pick_layout_units.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_layoutUnitsSvg, new Size(16, 16));
        // Mirror of the model-units action: clears AlwaysModelDistances on each eligible pattern.
        pick_layout_units.Click += (_, _) =>
        {
          foreach (HatchPattern p in filtered)
          {
            HatchItem item = ViewModel.HatchCollection.FirstOrDefault(h => MatchesPattern(p, h.HatchPattern));
            if (item?.CanDelete == true && item.HatchPattern.FillType != HatchPatternFillType.Solid)
            {
              item.AlwaysModelDistances = false;
              m_hatch_grid.UpdateHatchItem(item);
            }
          }

          if (Rhino.Runtime.HostUtils.RunningOnOSX)
          {
            ViewModel.UpdateDocHatchPatternsOnMac();
          }
          
          Eto.Forms.Application.Instance.AsyncInvoke(() => UpdateScalingDropdownItems(m_dd_scaling_style));

          // async to allow the grid to update the selection after the click event and avoid modifying the selection while still processing it
          Eto.Forms.Application.Instance.AsyncInvoke(() =>
          {
            if (IsTearingDown)
            {
              return;
            }

            ViewModel.FilterHatchPatterns();
            ViewModel.SelectedIndex = -1;
            
            // update grid
            DebouncedGridUpdate();
          });
        };
        menu.Items.Add(pick_layout_units);
      }
    }

    /// <summary>
    /// Toolbar and context-menu handler; drag-and-drop calls CopySelectedHatchPatterns directly.
    /// </summary>
    void OnCopyHatchClicked(object sender, EventArgs e)
    {
      CopySelectedHatchPatterns();
    }

    /// <summary>
    /// Duplicates each selected pattern under a new unique name, inserts each copy after its
    /// original in the grid, then selects the copies. On macOS each copy is also added to the
    /// document's hatch table in its own undo record.
    /// </summary>
    void CopySelectedHatchPatterns()
    { 
      List<HatchPattern> patterns = m_hatch_grid.SelectedPatterns;
      if (patterns == null || patterns.Count == 0)
      {
        return;
      }

      List<HatchItem> created_items = new List<HatchItem>();
      foreach (HatchPattern pattern in patterns)
      {
        string new_name;
        // Selected patterns that map to no HatchCollection item are skipped.
        HatchItem original_item = ViewModel.HatchCollection
          .FirstOrDefault(h => MatchesPattern(pattern, h.HatchPattern));

        if (original_item == null)
        {
          continue;
        }

        // Replace any existing numeric suffix and do not append an extra digit if the base name already ends with digits
        Regex trailing_digits_re = new Regex(" \\d+$");
        string base_name = trailing_digits_re.Replace(original_item.Name, string.Empty);

        // Try candidate "base_name NN" until not found in existing collection or document patterns
        int n = 1;
        while (true)
        {
          // Two-digit suffix: "Grid 01", then "Grid 02" and so on; from 100 on the number simply
          // grows, as in "Grid 100".
          new_name = string.Format("{0} {1:D2}", base_name, n);

          // Do not use _ on purpose here to prevent underscore being cut off in cases where hte hatch name ends with a letter immediately followed by the number.
          bool exists_in_ui = ViewModel.HatchCollection.Any(h =>
            h != null && h.Name.ToLowerInvariant() == new_name.ToLowerInvariant());

          // The document table is checked as well, so names of patterns absent from the list, such
          // as deleted ones, are not reused; entries with empty names are ignored.
          bool exists_in_doc = Document?.HatchPatterns != null &&
                               Document.HatchPatterns.Any(h => h != null &&
                                                               !string.IsNullOrEmpty(h.Name) &&
                                                               h.Name.Equals(
                                                                 new_name,
                                                                 StringComparison.InvariantCultureIgnoreCase));

          if (!exists_in_ui && !exists_in_doc)
          {
            break;
          }

          n++;
        }

        // Prepare new pattern as a copy and assign the unique name
        // there is no need for creating one unique enough to be appended to the index, since we check for the name to be unique
        // apparently only shuffling of the Index can cause Ids to be not unique - that is already a bug in the document
        HatchPattern copy = new HatchPattern(original_item.HatchPattern)
        {
          Name = new_name,
          Id = Guid.Empty
        };

        // Create a new HatchItem - no need to try and add it to the document immediately
        HatchItem new_item = ViewModel.CreateHatchItem(copy, import: true);
        new_item.NewHatchPattern = true;

        // on Mac only, we add the new item to the document right away to avoid the need to re-add it when the new name is set on the Mac
        if (Rhino.Runtime.HostUtils.RunningOnOSX && Document != null)
        {
          Document.UndoRecordingEnabled = true;
          if (Document.HatchPatterns != null)
          {
            using var record = new Rhino.RhinoDocUndoRecord(document: Document, description: Localization.LocalizeString("Copy Hatch Pattern", 3062));
            int new_index = Document.HatchPatterns.Add(copy);
            new_item.HatchIndex = new_index;
            new_item.HatchPattern = Document.HatchPatterns[new_index];
          }
          new_item.Import = false;
          new_item.NewHatchPattern = false;
        }

        // Add the new item to the model view data immediately
        ViewModel.HatchCollection.Add(new_item);

        // find insert index in the filtered UI collection so the copy appears below the original
        int original_index = ViewModel.FilteredCollection.IndexOf(original_item);
        // A copy of an original hidden by the filter goes to the end: Count - 1 + 1 equals Count.
        // Example: an original at position 4 puts its copy at 5.
        if (original_index < 0)
        {
          original_index = ViewModel.FilteredCollection.Count - 1;
        }

        // insert into grid UI only (so it is visible immediately)
        m_hatch_grid.InsertHatchItem(new_item, original_index + 1);
        created_items.Add(new_item);
      }

      // refresh ViewModel filtered collection once so sorting/filter rules apply
      ViewModel.FilterHatchPatterns();

      if (created_items.Count > 0)
      {
        // select the last created item so the user sees the new copy highlighted
#pragma warning disable RCS1145 // Parameter name should match base declaration
        var filtered = ViewModel.FilteredCollection;
#pragma warning restore RCS1145
        // Find the maximum index among the newly created items so we select/focus the last inserted copy
        var indices = created_items
          .Select(item => filtered.IndexOf(item))
          .Where(i => i >= 0)
          .ToList();

        if (indices.Count > 0)
        {
          // SelectedIndex goes to the filtered position of the last copy made; copies hidden by
          // the filter are left out of the candidates.
          ViewModel.SelectedIndex = indices.Last();
        }

        // set selected patterns of the grid to the newly created patterns
        var newly_created_patterns = created_items.Select(ci => ci.HatchPattern).ToList();
        // The grid then highlights every new copy, not only that one.
        m_hatch_grid.SetSelectedPatterns(newly_created_patterns);
      }

      // Ensure filtered view reflects any sort/filter settings
      ViewModel.FilterHatchPatterns();
    }

    void OnDeleteHatchClicked(object sender, EventArgs e)
    {
      DeleteSelectedHatchItems();
    }

    /// <summary>
    /// Clears pending deletions, both collections, the filter text, the sort mode and the tab, then
    /// reloads through the view model; the grid is rebuilt and the first item selected.
    /// </summary>
    void OnResetHatchesClicked(object sender, EventArgs e)
    {
      ViewModel.DeletedItems.Clear();
      ViewModel.HatchCollection.Clear();
      m_hatch_grid.HatchItems.Clear();
      ViewModel.FilterText = string.Empty;
      ViewModel.SelectedSortMode = 0;
      ViewModel.SelectedHatchView = 0;
      ViewModel.ReloadButtonCommand();

      // Preview images are regenerated because the grid's whole item list was replaced.
      m_hatch_grid.HatchItems = ViewModel.FilteredCollection.Cast<object>().ToList();
      m_hatch_grid.RefreshPreviewImages();

      m_hatch_grid.SelectedPattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault()?.HatchPattern;
      ViewModel.SelectedIndex = 0;
    }

    /// <summary>
    /// Purges through the view model, rebuilds the grid from the filtered collection and selects
    /// the first item.
    /// </summary>
    void OnPurgeUnusedClicked(object sender, EventArgs e)
    {
      ViewModel.PurgeUnusedHatches();
      m_hatch_grid.HatchItems = ViewModel.FilteredCollection.Cast<object>().ToList();

      // set fallback to first item
      m_hatch_grid.SelectedPattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault()?.HatchPattern;
      ViewModel.SelectedIndex = 0;
    }

    /// <summary>
    /// Imports through the view model, then rebuilds the grid and selects the first item, like the
    /// purge handler.
    /// </summary>
    void OnImportClicked(object sender, EventArgs e)
    {
      ViewModel.ImportButtonCommand();
      m_hatch_grid.HatchItems = ViewModel.FilteredCollection.Cast<object>().ToList();

      // set fallback to first item
      m_hatch_grid.SelectedPattern = m_hatch_grid.HatchItems.OfType<HatchItem>().FirstOrDefault()?.HatchPattern;
      ViewModel.SelectedIndex = 0;
    }

    void OnExportClicked(object sender, EventArgs e)
    {
      // Exports only the selected patterns; with nothing selected the handler returns without
      // opening a dialog.
      List<HatchPattern> patterns = m_hatch_grid?.SelectedPatterns;
      if (patterns == null || patterns.Count == 0)
      {
        return;
      }

      // A single pattern suggests its own name as the file name; several suggest "HatchPatterns".
      var save_dialog = new SaveFileDialog
      {
        Title = Localization.LocalizeString("Export Hatch Pattern", 4258),
        FileName = patterns.Count == 1 ? patterns[0]?.Name : "HatchPatterns"
      };
      save_dialog.Filters.Add(new FileFilter(
        name: Localization.LocalizeString("Hatch Pattern Files (*.pat)", 1826), 
        extensions: new[] { Localization.LocalizeString("*.pat", 1827) }
      ));

      if (save_dialog.ShowDialog(ResolveOwner()) != DialogResult.Ok)
      {
        return;
      }

      // WriteToFile writes all selected patterns to one .pat file; success is reported on the
      // command line and failure in an error dialog.
      if (HatchPattern.WriteToFile(save_dialog.FileName, patterns))
      {
        Rhino.RhinoApp.WriteLine(
          patterns.Count == 1
            ? string.Format(Localization.LocalizeString("Exported hatch pattern to {0}", 4262), save_dialog.FileName)
            : string.Format(Localization.LocalizeString("Exported {0} hatch patterns to {1}", 4263), patterns.Count, save_dialog.FileName));
      }
      else
      {
        Rhino.UI.Dialogs.ShowMessage(
          string.Format(Localization.LocalizeString("Unable to write the hatch pattern file \"{0}\".", 4264), save_dialog.FileName), 
          Localization.LocalizeString("Export Hatch Pattern", 4258), 
          ShowMessageButton.OK, 
          ShowMessageIcon.Error);
      }
    }

    /// <summary>
    /// Deletes the selected deletable patterns after confirmation. A single pattern is confirmed by
    /// the view model; several get a message listing what uses them, and the objects, block
    /// definitions, layers and section styles that use them are queued on the view model for reset.
    /// On macOS each deletion also reaches the document at once.
    /// </summary>
    void DeleteSelectedHatchItems()
    {
      List<HatchPattern> selected_patterns = m_hatch_grid.SelectedPatterns;
      // Selected patterns are mapped by Id or name to collection items, and system hatches are
      // excluded from deletion.
      List<HatchItem> deletable = ViewModel.HatchCollection
        .Where(h => selected_patterns.Any(p => MatchesPattern(p, h.HatchPattern)))
        .Where(h => !ViewModel.IsSystemHatch(h.HatchPattern.Name))
        .ToList();
      
      if (deletable.Count == 0)
      {
        return;
      }

      // a single pattern is confirmed by the view model
      if (deletable.Count == 1)
      {
        HatchItem single_item = deletable[0];
        // If the view model declines, the list is only refiltered and nothing is removed.
        if (!ViewModel.ConfirmDeleteHatchItem(single_item))
        {
          ViewModel.FilterHatchPatterns();
          return;
        }

        // Deleted items are remembered on the view model, then removed from the collection and the
        // grid.
        ViewModel.DeletedItems.Add(single_item);
        ViewModel.HatchCollection.Remove(single_item);
        m_hatch_grid.RemoveHatchItem(single_item);

        // On macOS, references to the pattern's index in block definitions, objects, layers and
        // section styles are reset inside one undo record while the pattern is still in the table;
        // then it is deleted and the views redrawn.
        if (Rhino.Runtime.HostUtils.RunningOnOSX)
        {
          Document.UndoRecordingEnabled = true; // enable undo recording for hatch related changes on Mac

          using var recordSingleHatch = new Rhino.RhinoDocUndoRecord(Document, Localization.LocalizeString("Delete Hatch Pattern", 3063));
          ViewModel.ResetBlockDefinitionHatchPattern(single_item.HatchPattern.Index);
          ViewModel.ResetObjectHatchPattern(single_item.HatchPattern.Index);
          ViewModel.ResetLayerHatchPattern(single_item.HatchPattern.Index);
          ViewModel.ResetDocumentSectionStyleHatchPattern(single_item.HatchPattern.Index);

          Document.HatchPatterns.Delete(single_item.HatchPattern, true);
          Document.Views.Redraw();
        }
        ViewModel.FilterHatchPatterns();
        return;
      }

      // collect dependencies for each candidate and determine which are actually in use
      Dictionary<HatchItem, (List<RhinoObject>, List<InstanceDefinition>, List<Layer>, List<SectionStyle>)> 
        dependencies = new Dictionary<HatchItem, (List<RhinoObject>, List<InstanceDefinition>, List<Layer>, List<SectionStyle>)>();
      
      // Dependencies are gathered for every candidate before asking, so the message and the reset
      // lists use the same results.
      foreach (HatchItem h in deletable)
      {
        dependencies[h] = AllDependencies(h);
      }

      // An item counts as in use when any of its four dependency lists is not empty.
      List<HatchItem> inUseItems = dependencies
        .Where(kv => kv.Value.Item1.Count > 0 || kv.Value.Item2.Count > 0 || kv.Value.Item3.Count > 0 || kv.Value.Item4.Count > 0)
        .Select(kv => kv.Key)
        .ToList();

      if (inUseItems.Count > 0)
      {
        int total_selected = deletable.Count;
        int in_use_count = inUseItems.Count;

        // When every candidate is in use the message opens with one line; otherwise it states both
        // the selected count and the in-use count.
        bool all_selected_in_use = in_use_count == total_selected;

        // build message lines
        List<string> lines = new List<string>();
        if (all_selected_in_use)
        {
          lines.Add(string.Format(
            Localization.LocalizeString("{0} hatch patterns are currently in use:", 3037),
            in_use_count));
          lines.Add(string.Empty);
        }
        else
        {
          // different message layout for multi-selection so the user understands whichof the selected patterns are in use
          lines.Add(string.Format(
            Localization.LocalizeString("{0} hatch patterns selected.", 3038),
            total_selected));
          lines.Add(string.Format(
            Localization.LocalizeString("{0} of the selected hatch patterns are currently in use:", 3058),
            in_use_count));
          lines.Add(string.Empty);
        }

        // if there are not too many in-use patterns, list them individually with dependency counts
        if (inUseItems
              .Select(item => item.HatchPattern.Name)
              .Distinct().ToList().Count <= 10)
        {
          foreach (HatchItem item in inUseItems)
          {
            (List<RhinoObject> objs, List<InstanceDefinition> bdefs, List<Layer> layers, List<SectionStyle> sections) = dependencies[item];
            List<string> parts = new List<string>();
            if (objs.Count > 0)
            {
              parts.Add(objs.Count == 1
                ? Localization.LocalizeString("1 object", 1463)
                : string.Format(Localization.LocalizeString("{0} objects", 1464), objs.Count));
            }
            if (bdefs.Count > 0)
            {
              parts.Add(bdefs.Count == 1
                ? Localization.LocalizeString("1 block definition", 1465)
                : string.Format(Localization.LocalizeString("{0} block definitions", 1466), bdefs.Count));
            }
            if (layers.Count > 0)
            {
              parts.Add(layers.Count == 1
                ? Localization.LocalizeString("1 layer", 1467)
                : string.Format(Localization.LocalizeString("{0} layers", 1468), layers.Count));
            }
            if (sections.Count > 0)
            {
              parts.Add(sections.Count == 1
                ? Localization.LocalizeString("1 section style", 1469)
                : string.Format(Localization.LocalizeString("{0} section styles", 1471), sections.Count));
            }

            lines.Add("  " + item.HatchPattern.Name + "  " + string.Join(", ", parts));
          }
        }
        else // many items - summarize instead by counting references across the document
        {
          // critical path for aggregated check: just count items in use, no further dependency analysis per item
          HashSet<int> sel_idx = new HashSet<int>(in_use_count == deletable.Count ? deletable.Select(h => h.HatchPattern.Index) : inUseItems.Select(h => h.HatchPattern.Index));

          Rhino.DocObjects.ObjectEnumeratorSettings settings = new Rhino.DocObjects.ObjectEnumeratorSettings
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

          // Count referenced objects
          int referencedObjectsCount = Document.Objects.GetObjectList(settings).Count(o =>
          {
            // An object is counted once if its custom section style or, for a hatch object, its
            // pattern index refers to any pattern in the set.
            if (o.IsDeleted)
            {
              return false;
            }
            SectionStyle section_style = o.Attributes.GetCustomSectionStyle();
            if (section_style != null && sel_idx.Contains(section_style.HatchIndex))
            {
              return true;
            }
            return o is HatchObject h && sel_idx.Contains(h.HatchGeometry.PatternIndex);
          });

          // Count referenced block definitions
          int referencedBlockDefsCount = Document.InstanceDefinitions.Count(def =>
            !def.IsDeleted && !def.IsReference && def.GetObjects().OfType<HatchObject>().Any(x => sel_idx.Contains(x.HatchGeometry.PatternIndex)));

          // Count referenced layers
          int referencedLayersCount = Document.Layers.Count(l =>
            !l.IsDeleted && !l.IsReference && sel_idx.Contains(l.GetCustomSectionStyle()?.HatchIndex ?? -1));

          int referencedSectionsCount = Document.SectionStyles.Count(s =>
            !s.IsDeleted && !s.IsReference && sel_idx.Contains(s.HatchIndex));

          lines.Add(string.Format(
            Localization.LocalizeString("{0} of the selected hatch patterns are currently in use.", 3246),
            in_use_count));
          
          // Add messages only when a count is positive
          if (referencedObjectsCount > 0)
            lines.Add(referencedObjectsCount == 1
              ? Localization.LocalizeString("Referenced by 1 object.", 1473)
              : string.Format(Localization.LocalizeString("Referenced by {0} objects.", 1474), referencedObjectsCount));

          if (referencedBlockDefsCount > 0)
            lines.Add(referencedBlockDefsCount == 1
              ? Localization.LocalizeString("Referenced by 1 block definition.", 1475)
              : string.Format(Localization.LocalizeString("Referenced by {0} block definitions.", 1476), referencedBlockDefsCount));

          if (referencedLayersCount > 0)
            lines.Add(referencedLayersCount == 1
              ? Localization.LocalizeString("Referenced by 1 layer.", 1477)
              : string.Format(Localization.LocalizeString("Referenced by {0} layers.", 1478), referencedLayersCount));

          if (referencedSectionsCount > 0)
            lines.Add(referencedSectionsCount == 1
              ? Localization.LocalizeString("Referenced by 1 section style.", 1493)
              : string.Format(Localization.LocalizeString("Referenced by {0} section styles.", 1560), referencedSectionsCount));
        }

        lines.Add(string.Empty);
        lines.Add(Localization.LocalizeString("Do you want to delete all selected hatch patterns?", 3259));

        // Lines are joined with CRLF for the message dialog.
        string message = string.Join("\r\n", lines);
        Rhino.UI.ShowMessageResult result = Rhino.UI.Dialogs.ShowMessage(message, Localization.LocalizeString("Confirm Delete", 3260), Rhino.UI.ShowMessageButton.YesNoCancel, Rhino.UI.ShowMessageIcon.Exclamation);
        // Any answer other than Yes, including No, Cancel or closing the dialog, leaves everything
        // in place and only refilters.
        if (result != Rhino.UI.ShowMessageResult.Yes)
        {
          ViewModel.FilterHatchPatterns();
          return;
        }

        // user confirmed: proceed to delete all deletable ones, not only the in-use ones. 
        foreach (HatchItem h in inUseItems)
        {
          (List<RhinoObject> objs, List<InstanceDefinition> bdefs, List<Layer> layers, List<SectionStyle> sections) = dependencies[h];
          // Dependencies of in-use items are appended to lists on the view model, each created on
          // first use, so they can be reset later; only in-use items add entries.
          if (objs.Any())
          {
            ViewModel.ObjectsToResetHatchPattern ??= new List<RhinoObject>();
            ViewModel.ObjectsToResetHatchPattern.AddRange(objs);
          }
          if (bdefs.Any())
          {
            ViewModel.BlockDefinitionsToResetHatchPattern ??= new List<InstanceDefinition>();
            ViewModel.BlockDefinitionsToResetHatchPattern.AddRange(bdefs);
          }
          if (layers.Any())
          {
            ViewModel.LayersToResetHatchPattern ??= new List<Layer>();
            ViewModel.LayersToResetHatchPattern.AddRange(layers);
          }
          if (sections.Any())
          {
            // The list holds each dependent section style's Index.
            ViewModel.SectionStylesToResetHatchPattern ??= new List<int>();
            // sections store the index of the hatch pattern
            ViewModel.SectionStylesToResetHatchPattern.AddRange(sections.Select(s => s.Index));
          }

        }
      }
      else
      {
        // When none of the several candidates is in use, a plain confirmation with the count is
        // shown instead.
        if (Rhino.UI.Dialogs.ShowMessage(string.Format(Localization.LocalizeString("{0} hatch patterns selected.\n\nDo you want to delete all selected hatch patterns?", 3261), deletable.Count), Localization.LocalizeString("Confirm Delete", 3262), Rhino.UI.ShowMessageButton.YesNoCancel, Rhino.UI.ShowMessageIcon.Exclamation) != Rhino.UI.ShowMessageResult.Yes)
        {
          ViewModel.FilterHatchPatterns();
          return;
        }
      }

      // perform deletion of all deletable items (user confirmed)
      foreach (HatchItem h in deletable.ToList())
      {
        // All deletable items are removed, not only the in-use ones.
        ViewModel.DeletedItems.Add(h);
        ViewModel.HatchCollection.Remove(h);
        m_hatch_grid.RemoveHatchItem(h);

        // ensure no references to this hatch pattern exist anywhere after removal
        if (Rhino.Runtime.HostUtils.RunningOnOSX)
        {
          // On macOS each pattern gets its own undo record, with references reset before the table
          // entry is deleted.
          Document.UndoRecordingEnabled = true; // enable undo recording for hatch related changes on Mac

          using var recordHatchTable = new Rhino.RhinoDocUndoRecord(Document, Localization.LocalizeString("Delete Hatch Pattern", 3063));
          ViewModel.ResetBlockDefinitionHatchPattern(h.HatchPattern.Index);
          ViewModel.ResetObjectHatchPattern((h.HatchPattern.Index));
          ViewModel.ResetLayerHatchPattern(h.HatchPattern.Index);
          ViewModel.ResetDocumentSectionStyleHatchPattern(h.HatchPattern.Index);

          Document.HatchPatterns.Delete(h.HatchPattern, true);
          Document.Views.Redraw();
        }
      }
      // A final refilter brings the filtered collection in line with the removals.
      ViewModel.FilterHatchPatterns();

      // objects, block definitions, layers and section styles that reference the pattern of the given item
      (List<RhinoObject>, List<InstanceDefinition>, List<Layer>, List<SectionStyle>) AllDependencies(HatchItem hatch_item)
      {
        // Dependents are found through the pattern's table index, not its Id or name.
        int idx = hatch_item.HatchPattern.Index;

        Rhino.DocObjects.ObjectEnumeratorSettings object_settings = new Rhino.DocObjects.ObjectEnumeratorSettings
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

        // Objects are included when their custom section style uses idx or when they are hatch
        // objects using idx.
        List<RhinoObject> dependent_objects = Document.Objects.GetObjectList(object_settings)
          .Where(o => (!o.IsDeleted && o.Attributes.GetCustomSectionStyle()?.HatchIndex == idx) ||
                      (o is HatchObject hatch_object && hatch_object.HatchGeometry.PatternIndex == idx))
          .ToList();

        // Block definitions count when any hatch object inside them uses idx; deleted and
        // reference definitions are skipped.
        List<InstanceDefinition> dependent_block_definitions = Document.InstanceDefinitions
          .Where(def => !def.IsDeleted && !def.IsReference && def.GetObjects().OfType<HatchObject>().Any(x => x.HatchGeometry.PatternIndex == idx))
          .ToList();

        List<Layer> dependent_layers = Document.Layers
          .Where(l => !l.IsDeleted && !l.IsReference && l.GetCustomSectionStyle()?.HatchIndex == idx)
          .ToList();

        List<SectionStyle> dependent_section_styles = Document.SectionStyles
          .Where(s => !s.IsDeleted && !s.IsReference && s.HatchIndex == idx)
          .ToList();

        return (dependent_objects, dependent_block_definitions, dependent_layers, dependent_section_styles);
      }
    }

    /// <summary>
    /// Validates and applies a rename, returning false when the caller should show the old name
    /// again. Example: renaming "Grid" to " grid " trims to "grid", finds the existing "Grid"
    /// ignoring case, and returns true without changing anything because it equals the old name.
    /// </summary>
    bool RenameHatch(string newName, string oldName)
    {
      // Validate inputs first
      if (string.IsNullOrEmpty(oldName))
      {
        return false;
      }

      // Trims again, because the grid's rename event passes the name untrimmed.
      newName = newName?.Trim();
      if (string.IsNullOrEmpty(newName))
      {
        return false;
      }

      // Any parenthesis, square bracket or curly brace rejects the name.
      char[] invalidChars = { '(', ')', '[', ']', '{', '}' };
      if (newName.IndexOfAny(invalidChars) >= 0)
      {
        return false;
      }

      // check UI collection for duplicates
      if (ViewModel.HatchCollection.Any(c => c.Name.ToLowerInvariant().Equals(newName.ToLowerInvariant())))
      {
        // A name already taken by another pattern fails; matching the old name in a different case
        // counts as success with no change.
        return newName.ToLowerInvariant().Equals(oldName.ToLowerInvariant()); // success if rename to same name since no change
      }

      // check whether the name is unique in the document pattern table.
      if (!Rhino.DocObjects.ModelComponent.IsValidComponentName(newName))
      {
        return false;
      }

      // The item is found by its old name ignoring case; if none matches, the rename fails.
      HatchItem item = ViewModel.HatchCollection.FirstOrDefault(c => c.Name.ToLowerInvariant().Equals(oldName.ToLowerInvariant()));
      
      if (item == null)
      {
        return false;
      }

      // Item, pattern and view model names are set together, then the grid thumbnail is refreshed.
      item.Name = newName;
      item.HatchPattern.Name = newName;
      ViewModel.Name = newName;
      // update the grid
      m_hatch_grid.UpdateHatchItem(item);

      // On macOS the renamed pattern is written to the document immediately.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
      {
        ViewModel.ModifyDocumentHatchOnMac(item);
      }
      return true;
    }

    /// <summary>
    /// &amp;&amp; binds tighter than ||, so the test is: both Ids set and equal, or names equal
    /// ignoring case. Copies made with Guid.Empty Ids therefore match by name only.
    /// </summary>
    bool MatchesPattern(HatchPattern a, HatchPattern b)
    {
      return a.Id != Guid.Empty && b.Id != Guid.Empty && a.Id == b.Id || // Compare by Id if both valid
        string.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase); // or by name
    }

    /// <summary>
    /// On activation the view model refreshes, and the whole UI is rebuilt if it reports a need;
    /// the method always returns true.
    /// </summary>
    public bool OnActivate(bool active)
    {
      if (active)
      {
        ViewModel?.OnActivate();
        if (ViewModel?.NeedsUiRefresh() == true)
        {
          CreateUi();
        }
      }

      return true;
    }
    /// <summary>
    /// Result comes from the view model; without one the page reports success.
    /// </summary>
    public bool OnApply()
    {
      // apply changes in the viewModel
      return ViewModel?.OnApply() ?? true;
    }

    /// <summary>
    /// Collections and grid items are cleared before the view model's OnCancel, which fills in-use
    /// dependencies again during its cancel.
    /// </summary>
    public void OnCancel()
    {
      // do not sync back when cancel is invoked, but clear because our in-use dependencies are filled during view model cancel 
      ViewModel.HatchCollection.Clear();
      ViewModel.FilteredCollection.Clear();
      m_hatch_grid.HatchItems = new List<object> { };

      ViewModel.OnCancel();
    }

    /// <summary>
    /// Script mode hands off to a native routine identified by the document's serial number and
    /// casts its integer result to Result.
    /// </summary>
    public Result RunScript(RhinoDoc doc, RunMode mode)
    {
      return (Result)UnsafeNativeMethods.RHC_RhDocPropsHatchPatternRunScript(doc.RuntimeSerialNumber);
    }

    /// <summary>
    /// Example: an 85-character string with maxChars 80 returns its first 80 characters plus "...",
    /// 83 characters in all; null or empty input returns an empty string.
    /// </summary>
    internal static string CutOffStringAndAddEllipsesIfNeeded(string value, int maxChars)
    {
      if (string.IsNullOrEmpty(value))
      {
        return string.Empty;
      }

      return value.Length > maxChars ? value.Substring(0, maxChars) + "..." : value;
    }
  }
}
