/*
 * Builds the Linetypes page of the document properties dialog: a searchable, sortable grid of
 * linetypes above a property panel for the selected one. Both are bound to a LinetypesViewModel
 * that is cached per document in RuntimeData. NewHost registers the page with a factory that
 * constructs the panel, and the constructor loads the linetypes before CreateUi builds the
 * controls. Grid events push selection and inline renames into the view model. Editor changes, and
 * the view model's LinetypeChanged event while the panel is loaded, repaint the selected row's
 * pattern preview. OnApply stores the splitter height and defers to the view model, and OnActivate
 * and OnCancel also forward to it.
 */
#pragma warning disable CA1416 // Validate platform compatibility
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.Theme;
using Rhino.DocObjects;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Forms;
using Eto.Drawing;
using Rhino.Runtime;

namespace Commands.UI.DocumentProperties
{
  class LinetypesPanel : Panel, IDocumentPropertiesPage
  {
    /// <summary>
    /// Grid of LineTypeItem rows, assigned in CreateUi; ReloadSelectedRowPreview and the deferred
    /// new-row edit check it for null before use.
    /// </summary>
    GridView m_gv;
    /// <summary>
    /// Replaced by a new Splitter in CreateUi; OnApply reads its first panel's height and stores it
    /// as a setting.
    /// </summary>
    private Splitter m_splitter = new Splitter();
    /// <summary>
    /// The view model whose LinetypeChanged was hooked in OnLoad, kept so OnUnLoad detaches from
    /// that same instance even if DataContext has changed since.
    /// </summary>
    LinetypesViewModel m_subscribed_view_model;

    LinetypesPanel(RhinoDoc doc, DocumentPropertiesHost host)
    {
      // GetValue returns the view model already stored for this document, or creates and stores
      // one on first use, so reopening the page reuses it. A null doc leaves viewmodel null, and
      // the later ?. calls then do nothing.
      var viewmodel = doc?.RuntimeData.GetValue(typeof(LinetypesViewModel), rhinoDoc => new LinetypesViewModel(doc, host)) as LinetypesViewModel;

      // Passes the current host to the view model, including when the instance came from the cache
      // rather than from this call.
      viewmodel?.SetPage(host);

      DataContext = viewmodel;
      Document = doc;

      // The linetypes are loaded before CreateUi binds the grid's DataStore to LineTypeCollection.
      ViewModel?.LoadLinetypes(doc);
      CreateUi();
    }

    /// <summary>
    /// Null when no document was supplied, because DataContext is then null.
    /// </summary>
    public LinetypesViewModel ViewModel => DataContext as LinetypesViewModel;
    RhinoDoc Document { get; set; }

    /// <summary>
    /// The host receives a factory; the panel is constructed only when the host invokes that
    /// callback, using the host's own document.
    /// </summary>
    public static DocumentPropertiesHost NewHost(RhinoDoc doc) =>
      new DocumentPropertiesHost(doc, "Linetypes", Localization.LocalizeString("Linetypes", 1782), ResourceIds.Svg_LinetypeDisplaySvg, "documentproperties/linetypes.htm", host => new LinetypesPanel(host.Document, host));

    void CreateUi()
    {
      // On macOS the page gets a 4-pixel inset, a minimum height of 710 and the themed content
      // background; on other platforms it has no padding.
      Padding = HostUtils.RunningOnOSX ? new Padding(4) : new Padding(0);

      if (HostUtils.RunningOnOSX)
      {
        MinimumSize = new Size(0, 710);
        this.ApplyTheme(() => BackgroundColor = ThemeSettings.Content.Background);
      }

      var scaleLabel = new Label { Text = Localization.LocalizeString("Model space segment scale", 3626) };

      // The initial Value of 1 is replaced by LinetypeScaleValue once the data context binding
      // applies.
      var scaleStepper = new NumericStepper
      {
        MinValue = 0,
        MaxValue = double.MaxValue,
        Increment = .1,
        DecimalPlaces = 3,
        Value = 1,
      };
      scaleStepper.BindDataContext(c => c.Value, (LinetypesViewModel m) => m.LinetypeScaleValue);
      var searchBox = new SearchBox { PlaceholderText = Localization.LocalizeString("Search", 1855) };
      searchBox.BindDataContext(c => c.Text, (LinetypesViewModel m) => m.FilterText);

      m_gv = new GridView { ShowHeader = true, Border = BorderType.Line, GridLines = GridLines.Both };

      m_gv.BindDataContext(c => c.DataStore, (LinetypesViewModel m) => m.LineTypeCollection);

      // Rows whose linetype reports IsReference are drawn in the disabled text color; a row with
      // no LineType counts as not a reference. DocumentCollectedException is swallowed, so
      // formatting such a row leaves its default color.
      m_gv.CellFormatting += (sender, args) =>
      {
        if (!(args.Item is LineTypeItem typeItem))
          return;

        try
        {
          args.ForegroundColor = TextColor(!(typeItem.LineType?.IsReference ?? false));
        }
        catch (DocumentCollectedException) { }
      };

      // Records the selected index in the view model. The Name column is editable only when the
      // view model reports CanDelete, so rows that cannot be deleted cannot be renamed inline
      // either.
      m_gv.SelectionChanged += (sender, args) =>
      {
        if (!(DataContext is LinetypesViewModel viewModel))
          return;

        viewModel.SelectedGridViewIndex = m_gv.SelectedRow;
        if (viewModel.SelectedGridViewIndex < 0)
          return;

        if (viewModel.CurrentLineTypeItem != null)
          m_gv.Columns[0].Editable = viewModel.CanDelete;
      };
      // SelectedRow is kept separately from SelectedGridViewIndex; the copy button, the name box
      // and the pattern box read it.
      m_gv.SelectedRowsChanged += (sender, args) =>
      {
        if (!(DataContext is LinetypesViewModel viewModel))
          return;
        viewModel.SelectedRow = m_gv.SelectedRow;
      };

      // On display, restores the row stored in the static LastSelectedIndex, which is shared by
      // every panel instance. ElementAtOrDefault returns null for a negative or out-of-range
      // index, so a stale value is ignored.
      m_gv.Shown += (sender, args) =>
      {
        if (ViewModel.LineTypeCollection.ElementAtOrDefault(LinetypesViewModel.LastSelectedIndex) != null)
        {
          m_gv.SelectedRow = LinetypesViewModel.LastSelectedIndex;
          m_gv.ScrollToRow(LinetypesViewModel.LastSelectedIndex);
        }
      };

      // Validates an inline rename. The new name is compared case-insensitively with every row
      // name and with the names of the document's linetypes.
      m_gv.CellEdited += (sender, args) =>
      {
        if (Document == null)
          return;

        if (!(DataContext is LinetypesViewModel vm) || args.Row >= vm.LineTypeCollection.Count)
          return;

        var value = vm.LineTypeCollection[args.Row].Name?.ToLowerInvariant();

        // An empty name is not rejected; the document's linetype table supplies an unused name,
        // and validation then continues with that name.
        if (string.IsNullOrEmpty(value))
        {
          vm.LineTypeCollection[args.Row].Name = Document.Linetypes.GetUnusedLinetypeName();
          value = vm.LineTypeCollection[args.Row].Name?.ToLowerInvariant();
        }

        // Valid means at most one row, the edited one, holds the name and no document linetype has
        // it. For example, renaming a row to "hidden2" fails when the document already contains
        // "Hidden2". Because the document table is included, a row whose name equals its own
        // stored linetype name also fails and is reset to that same name.
        var valid = vm.LineTypeCollection.Count(c => c.Name?.ToLowerInvariant() == value) <= 1;
        if (valid)
          valid = Document?.Linetypes.Count(c => c.Name?.ToLowerInvariant() == value) == 0;

        if (!valid)
        {
          // On a clash the row returns to its linetype's stored name and the edit is cancelled.
          // The first row using the rejected name is then selected and scrolled into view.
          vm.LineTypeCollection[args.Row].Name = vm.LineTypeCollection[args.Row].LineType?.Name;
          m_gv.CancelEdit();
          for (int i = 0; i < vm.LineTypeCollection.Count; i++)
          {
            if (vm.LineTypeCollection[i].Name?.ToLowerInvariant() != value)
              continue;
            m_gv.SelectRow(i);
            m_gv.ScrollToRow(i);
            break;
          }
        }
        else
        {
          // On success the row is marked deletable, and the new name is copied to the view model's
          // Name, which the detail panel's name box shows.
          vm.LineTypeCollection[args.Row].CanDelete = true;
          vm.Name = vm.LineTypeCollection[args.Row].Name;

          // The row index is captured for the deferred call. That call runs after the grid
          // finishes the edit and checks that the row still exists before reselecting it and
          // refreshing CanDelete.
          var renamed_row = args.Row;

          Application.Instance.AsyncInvoke(() =>
          {
            if (!(DataContext is LinetypesViewModel viewmodel))
              return;

            if (renamed_row < 0 || renamed_row >= viewmodel.LineTypeCollection.Count)
              return;

            m_gv.SelectRow(renamed_row);
            viewmodel.SelectedGridViewIndex = renamed_row;
            viewmodel.RefreshCanDelete();
          });

          // On macOS the rename is written to the document immediately, inside an undo record and
          // the view model's SuppressDocumentSync scope, and the views are then redrawn.
          if (HostUtils.RunningOnOSX)
          {
            if (Document == null)
              return;

            Document.UndoRecordingEnabled = true;
            // The lookup uses the name still held by the row's LineType object, which is the name
            // before this edit. If no document linetype matches, nothing is written.
            var renamed_linetype_name = vm.LineTypeCollection[args.Row].LineType.Name;
            var renamed_linetype = Document.Linetypes.FindName(renamed_linetype_name);

            if (renamed_linetype == null)
              return;

            using (vm.SuppressDocumentSync())
            using (var undo = new RhinoDocUndoRecord(Document, Localization.LocalizeString("Rename Linetype", 2626)))
            {
              renamed_linetype.Name = vm.LineTypeCollection[args.Row].Name;
              renamed_linetype.CommitChanges();
              Document.Views.Redraw();
            }
          }
        }
      };

      // Pattern cells carry no bound value; Dc_Paint2 draws each one.
      var pattern = new DrawableCell();
      pattern.Paint += Dc_Paint2;

      m_gv.Columns.Add(new GridColumn
      {
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property<LineTypeItem, string>(r => r.Name),
        },
        Width = 100,
        Editable = true,
        HeaderText = Localization.LocalizeString("Name", 1783),
        AutoSize = true,
        Sortable = true
      });

      m_gv.Columns.Add(new GridColumn
      {
        DataCell = pattern,
        Width = 100,
        Editable = false,
        HeaderText = Localization.LocalizeString("Pattern", 1784),
        Expand = true,
        Sortable = true
      });
      m_gv.DisableHorizontalScrollbar();
      // Sorting reorders the collection, so the selected item is captured before SortLinetypes and
      // reselected at its new index afterwards. Nothing is reselected when no valid row was
      // selected.
      m_gv.ColumnHeaderClick += (sender, e) =>
      {
        if (!(DataContext is LinetypesViewModel viewmodel))
          return;
        var lt = viewmodel.SelectedGridViewIndex >= 0 && viewmodel.SelectedGridViewIndex < viewmodel.LineTypeCollection.Count ? viewmodel.LineTypeCollection[viewmodel.SelectedGridViewIndex] : null;
        viewmodel.SortLinetypes(e.Column.DisplayIndex);

        if (lt == null)
          return;

        var index = viewmodel.LineTypeCollection.IndexOf(lt);
        if (index < 0)
          return;

        m_gv.SelectRow(index);
        m_gv.ScrollToRow(index);
      };
      // Row height is the sample text height rounded up plus 4, but never below 28. For example, a
      // measured 31.2 gives 32 + 4 = 36, while a measured 18.3 gives 23 and so becomes 28.
      m_gv.RowHeight = Math.Max(28, (int)Math.Ceiling(EtoFonts.NormalFont.MeasureString("Awjqt").Height) + 4);

      var txt_name = new TextBox();

      //if someone actively selected and is editing the name, we don't want do continously update the view model
      var txt_binding = txt_name.BindDataContext(c => c.Text, (LinetypesViewModel m) => m.Name);
      // Manual mode stops view-model updates from overwriting text while it is being typed. On
      // LostFocus the text is written to Name, two-way binding is restored and the box is
      // refreshed from the model. The grid row is then reloaded so it shows the name.
      txt_name.GotFocus += (sender, args) =>
      {
        txt_binding.Mode = DualBindingMode.Manual;
      };
      txt_name.LostFocus += (sender, args) =>
      {
        ViewModel.Name = txt_name.Text;
        txt_binding.Mode = DualBindingMode.TwoWay;
        txt_binding.Update(BindingUpdateMode.Destination);
        m_gv.ReloadData(ViewModel.SelectedRow);
      };

      var txt_pattern = new TextBox();
      txt_pattern.BindDataContext(c => c.Text, (LinetypesViewModel m) => m.Pattern);
      txt_pattern.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);
      // Only user edits with non-empty text are checked; programmatic changes pass. For example,
      // typing "-" or "a" is cancelled, while "5, 2.5" is allowed.
      txt_pattern.TextChanging += (sender, args) =>
      {
        if (args.FromUser && !string.IsNullOrEmpty(args.Text))
        {
          if (System.Text.RegularExpressions.Regex.IsMatch(args.Text, "[^0-9., ]")) //only allow number, dot, comma, or blanks in text.
          {
            args.Cancel = true;
          }
        }
      };
      // Every key release reloads the selected grid row so its preview follows the typing. On
      // macOS the view model's current linetype is also updated directly.
      txt_pattern.KeyUp += (sender, e) =>
      {
        if (!(DataContext is LinetypesViewModel viewmodel))
          return;
        m_gv.ReloadData(viewmodel.SelectedRow);

        if (HostUtils.RunningOnOSX)
        {
          viewmodel.UpdateCurrentLinetypeOnMac();
        }
      };

      // The item order defines the index exchanged with PatternUnitsSelectedIndex: 0 is
      // millimeters and 1 is inches. The same applies to the order of the cap, join and scaling
      // style lists.
      var cb_PatternUnits = new DropDown();
      cb_PatternUnits.Items.Add(Localization.LocalizeString("Millimeters", 2955));
      cb_PatternUnits.Items.Add(Localization.LocalizeString("Inches", 2956));
      cb_PatternUnits.BindDataContext(c => c.SelectedIndex, (LinetypesViewModel m) => m.PatternUnitsSelectedIndex);

      var cb_CapStyle = new DropDown();
      cb_CapStyle.Items.Add(Localization.LocalizeString("Round", 2353));
      cb_CapStyle.Items.Add(Localization.LocalizeString("Flat", 2354));
      cb_CapStyle.Items.Add(Localization.LocalizeString("Square", 2355));

      cb_CapStyle.BindDataContext(c => c.SelectedIndex, (LinetypesViewModel m) => m.SelectedCapStyleIndex);
      cb_CapStyle.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);

      var cb_JoinStyle = new DropDown();
      cb_JoinStyle.Items.Add(Localization.LocalizeString("Round", 2357));
      cb_JoinStyle.Items.Add(Localization.LocalizeString("Miter", 2358));
      cb_JoinStyle.Items.Add(Localization.LocalizeString("Bevel", 2359));

      cb_JoinStyle.BindDataContext(c => c.SelectedIndex, (LinetypesViewModel m) => m.SelectedJoinStyleIndex);
      cb_JoinStyle.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);


      // Width accepts values of 0 or more; up to 6 decimals are kept although 2 are shown.
      var valWidth = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = 0,
        DecimalPlaces = 2,
        MaximumDecimalPlaces = 6
      };
      valWidth.BindDataContext(c => c.Value, (LinetypesViewModel m) => m.Width);
      valWidth.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);
      var cb_WidthUnits = new DropDown();
      cb_WidthUnits.BindDataContext(c => c.DataStore, (LinetypesViewModel m) => m.UnitList);
      cb_WidthUnits.BindDataContext(c => c.SelectedIndex, (LinetypesViewModel m) => m.SelectedWidthUnitIndex);
      cb_WidthUnits.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);


      var ck_Taper = new CheckBox();
      ck_Taper.BindDataContext(c => c.Checked, (LinetypesViewModel m) => m.TaperEnabled);
      ck_Taper.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);
      // Taper position is limited to the range 0 to 1 and steps by 0.1. It, and both taper widths,
      // are enabled only while tapering is on.
      var valTaperPosition = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = 0,
        MaxValue = 1,
        DecimalPlaces = 2,
        MaximumDecimalPlaces = 6,
        Increment = 0.1
      };
      valTaperPosition.BindDataContext(c => c.Value, (LinetypesViewModel m) => m.TaperPosition);
      valTaperPosition.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.TaperEnabled);
      var valTaperWidth = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = 0,
        DecimalPlaces = 2,
        MaximumDecimalPlaces = 6
      };
      valTaperWidth.BindDataContext(c => c.Value, (LinetypesViewModel m) => m.TaperWidth);
      valTaperWidth.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.TaperEnabled);
      var valEndTaperWidth = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = 0,
        DecimalPlaces = 2,
        MaximumDecimalPlaces = 6
      };
      valEndTaperWidth.BindDataContext(c => c.Value, (LinetypesViewModel m) => m.TaperEndWidth);
      valEndTaperWidth.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.TaperEnabled);

      var cb_ScalingStyle = new DropDown();
      cb_ScalingStyle.Items.Add(Localization.LocalizeString("Layout Units (Drafting)", 3081));
      cb_ScalingStyle.Items.Add(Localization.LocalizeString("Model Units", 3082));

      cb_ScalingStyle.BindDataContext(c => c.SelectedIndex, (LinetypesViewModel m) => m.ScalingStyle);

      // Every styling editor repaints the selected row's preview. ReloadSelectedRowPreview does
      // nothing while a grid cell is being edited.
      valWidth.ValueChanged += (_, _) => ReloadSelectedRowPreview();
      cb_CapStyle.SelectedIndexChanged += (_, _) => ReloadSelectedRowPreview();
      cb_JoinStyle.SelectedIndexChanged += (_, _) => ReloadSelectedRowPreview();
      cb_WidthUnits.SelectedIndexChanged += (_, _) => ReloadSelectedRowPreview();
      ck_Taper.CheckedChanged += (_, _) => ReloadSelectedRowPreview();
      valTaperPosition.ValueChanged += (_, _) => ReloadSelectedRowPreview();
      valTaperWidth.ValueChanged += (_, _) => ReloadSelectedRowPreview();
      valEndTaperWidth.ValueChanged += (_, _) => ReloadSelectedRowPreview();
      cb_ScalingStyle.SelectedIndexChanged += (_, _) => ReloadSelectedRowPreview();
      cb_PatternUnits.SelectedIndexChanged += (_, _) => ReloadSelectedRowPreview();

      var panel = new PropertyPanelControl(true)
      {
        ShowGridLines = false,
        AllowHorizontalScroll = false,
      };

      panel.AddHeaderRow(Localization.LocalizeString("Pattern", 1785));
      panel.AddRow(Localization.LocalizeString("Name", 2619), txt_name);
      panel.AddRow(Localization.LocalizeString("Segments", 2620), txt_pattern);
      panel.AddRow(Localization.LocalizeString("Segment Units", 2621), cb_PatternUnits);
      panel.AddHeaderRow(Localization.LocalizeString("Styling", 2622));
      panel.AddRow(Localization.LocalizeString("Cap style", 2352), cb_CapStyle);
      panel.AddRow(Localization.LocalizeString("Join style", 2356), cb_JoinStyle);
      panel.AddHeaderRow(Localization.LocalizeString("Width", 2468));
      panel.AddRow(Localization.LocalizeString("Width", 2468), valWidth);
      panel.AddRow(Localization.LocalizeString("Width Units", 2469), cb_WidthUnits);
      panel.AddHeaderRow(Localization.LocalizeString("Taper", 2470));
      panel.AddRow(Localization.LocalizeString("Tapered", 2623), ck_Taper);
      panel.AddRow(Localization.LocalizeString("Taper Position", 2471), valTaperPosition);
      panel.AddRow(Localization.LocalizeString("Taper Width", 2472), valTaperWidth);
      panel.AddRow(Localization.LocalizeString("End Width", 2473), valEndTaperWidth);
      panel.AddHeaderRow(Localization.LocalizeString("Print and Display", 3083));
      panel.AddRow(Localization.LocalizeString("Scaling Style", 3084), cb_ScalingStyle);

      // The whole detail panel is disabled when the current linetype cannot be deleted. This also
      // covers the name, segment units and scaling style editors, which have no CanDelete binding
      // of their own.
      panel.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);

      var layout = new RhinoPanelTableLayout();

      var tableLayout = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 0, 0, 4)
      };

      tableLayout.Rows.Add(new TableRow(
        new TableCell(CreateIconButtonsStackLayout(), true),
        new TableCell(scaleLabel, false),
        new TableCell(scaleStepper, false)
        ));

      var m_gridViewLayout = new TableLayout
      {
        Padding = new Padding(0, 10, 0, 10),
        Rows =
        {
          new TableRow(
            new TableCell(m_gv, true)
          )
          {
            ScaleHeight = true
          }
        }
      };

      var table = new RhinoPanelTableLayout();

      table.Rows.Add(new TableRow(
          new TableCell(tableLayout, false)
      ));
      table.Rows.Add(new TableRow(
          new TableCell(searchBox, true)
      ));
      // Only the grid row scales vertically; the toolbar and search rows keep their natural
      // height.
      table.Rows.Add(new TableRow(
          new TableCell(m_gv, false)
      )
      {
        ScaleHeight = true
      });

      var tablePanel = new Panel { Content = table };
      // Panel1 holds the toolbar, search box and grid. Its height comes from the
      // "OptionsLinetypeSplitter" setting, or 170 when that setting is unset, and OnApply saves it
      // again.
      m_splitter = new Splitter();
      m_splitter.Orientation = Orientation.Vertical;
      m_splitter.Panel1 = tablePanel;
      m_splitter.Panel1.Height = RhinoAppSettings.GetInteger("OptionsLinetypeSplitter", 170);
      m_splitter.Panel2 = panel;
      m_splitter.Panel1MinimumSize = 120;
      m_splitter.Panel2MinimumSize = 100;

      layout.Rows.Add(new TableRow(new TableCell(m_splitter, true)) { ScaleHeight = true });

      Content = layout;
      m_gv.DataContext = DataContext;
    }

    /// <summary>
    /// Builds the toolbar. Each button calls a view-model command, and the new and copy buttons
    /// then move the grid selection to the row that was added.
    /// </summary>
    RhinoButtonRow CreateIconButtonsStackLayout()
    {
      var new_button = new ImageButton(ResourceIds.Svg_PanelLinetypesSvg, Localization.LocalizeString("New", 1304))
      {
        UseOverlayIcon = true
      };
      new_button.Click += (s, e) =>
      {
        ViewModel.AddButtonCommand();
        // The new linetype is taken to be the last row. The deferred call finds the item again by
        // reference, stops if it has left the collection, and opens its Name cell for editing.
        var index = ViewModel.LineTypeCollection.Count - 1;
        if (index < 0)
          return;
        var newItem = ViewModel.LineTypeCollection[index];
        m_gv.SelectRow(index);
        m_gv.ScrollToRow(index);

        Application.Instance.AsyncInvoke(() =>
        {
          if (m_gv == null)
            return;

          var rowIndex = ViewModel.LineTypeCollection.IndexOf(newItem);
          if (rowIndex < 0)
            return;

          m_gv.SelectRow(rowIndex);
          m_gv.Focus();
          m_gv.BeginEdit(rowIndex, 0);
        });
      };

      var copy_button = new ImageButton(ResourceIds.Svg_namedItemCopyHotSvg, Localization.LocalizeString("Copy", 1811));
      copy_button.Click += (s, e) =>
      {
        ViewModel.CopyButtonCommand();
        // The grid is moved only when SelectedRow lies between 1 and the last index; it selects
        // SelectedGridViewIndex and scrolls to SelectedRow.
        if (ViewModel.SelectedRow > 0 && ViewModel.SelectedRow < ViewModel.LineTypeCollection.Count)
        {
          m_gv.SelectRow(ViewModel.SelectedGridViewIndex);
          m_gv.ScrollToRow(ViewModel.SelectedRow);
        }
      };

      var delete_button = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg,
        Localization.LocalizeString("Delete", 1790 /*Delete*/));
      // Delete is enabled only while the view model reports CanDelete.
      delete_button.BindDataContext(c => c.Enabled, (LinetypesViewModel m) => m.CanDelete);

      delete_button.Click += (s, e) =>
      {
        ViewModel.DeleteButtonCommand();
      };

      var purge_button = new ImageButton(ResourceIds.UtilitiesPurgeUnusedBlockDefinitionsAndLayersSvg, Localization.LocalizeString("Purge Unused Linetypes", 3085));

      purge_button.Click += (sender, args) =>
      {
        // After purging, the collection is rebuilt from the view model's document so the grid
        // reflects what remains.
        ViewModel.PurgeUnusedLinetypes();
        ViewModel.LoadLinetypes(ViewModel.Document);
      };

      var import_button = new ImageButton(ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg, Localization.LocalizeString("Import...", 1791));
      // The panel's parent window is passed to the view model's import command.
      import_button.Click += (sender, args) => ViewModel.ImportButtonCommand(ParentWindow);

      var reload_button = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, Localization.LocalizeString("Add Defaults", 2497));
      reload_button.Click += (sender, args) => ViewModel.ReloadButtonCommand();

      var help_button = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3086));
      help_button.Click += (_, _) => RhinoHelp.Show("documentproperties/linetypes.htm");

      var buttonRow = new RhinoButtonRow();

      buttonRow.AddButton(new_button);
      buttonRow.AddButton(copy_button);
      buttonRow.AddButton(delete_button);
      buttonRow.AddButton(purge_button);
      buttonRow.AddButton(import_button);
      buttonRow.AddButton(reload_button);
      buttonRow.AddButton(help_button);
      return buttonRow;
    }

    /// <summary>
    /// Subscribes to the view model that is current at load time and repaints the preview once,
    /// because a row may already be selected.
    /// </summary>
    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      m_subscribed_view_model = ViewModel;
      if (m_subscribed_view_model != null)
      {
        m_subscribed_view_model.LinetypeChanged += OnLinetypeChanged;
      }
      ReloadSelectedRowPreview();
    }

    /// <summary>
    /// Unhooks the handler from the instance stored in OnLoad and clears it, so a later load
    /// subscribes afresh.
    /// </summary>
    protected override void OnUnLoad(EventArgs e)
    {
      base.OnUnLoad(e);
      if (m_subscribed_view_model != null)
      {
        m_subscribed_view_model.LinetypeChanged -= OnLinetypeChanged;
      }
      m_subscribed_view_model = null;
    }

    void OnLinetypeChanged(object sender, EventArgs e)
    {
      ReloadSelectedRowPreview();
    }

    /// <summary>
    /// Repaints the selected row's pattern. Nothing happens during a cell edit, with no data
    /// context, or when the selection is out of range. macOS reloads just that row; other platforms
    /// invalidate the whole grid.
    /// </summary>
    void ReloadSelectedRowPreview()
    {
      if (m_gv == null || m_gv.IsEditing)
        return;

      if (!(DataContext is LinetypesViewModel viewModel))
        return;

      var rowIndex = m_gv.SelectedRow;
      if (rowIndex < 0 || rowIndex >= viewModel.LineTypeCollection.Count)
        return;

      if (HostUtils.RunningOnOSX)
      {
        m_gv.ReloadData(rowIndex);
        return;
      }

      m_gv.Invalidate();
    }

    /// <summary>
    /// Draws the row's linetype preview at the cell's clip size, truncated to whole pixels, in the
    /// same text color as the row. DocumentCollectedException is swallowed, so the cell is left
    /// blank.
    /// </summary>
    void Dc_Paint2(object sender, CellPaintEventArgs e)
    {
      var item = e.Item as LineTypeItem;

      if (item == null)
        return;
      try
      {
        var c = TextColor(!(item.LineType?.IsReference ?? false));

        LinetypeDialogCustom.DrawLinetypePreview(Document, item.LineType, (int)e.ClipRectangle.Width, (int)e.ClipRectangle.Height, e.Graphics, c, 0.0);
      }
      catch (DocumentCollectedException)
      {
      }
    }

    /// <summary>
    /// macOS uses the system control text colors; other platforms use Rhino's configured enabled
    /// and disabled text paint colors, converted to Eto colors.
    /// </summary>
    static Eto.Drawing.Color TextColor(bool enabled)
    {
      if (HostUtils.RunningOnOSX)
      {
        if (!enabled)
          return SystemColors.DisabledText;
        return SystemColors.ControlText;
      }
      return AppearanceSettings.GetPaintColor(enabled ? PaintColor.TextEnabled : PaintColor.TextDisabled).ToEto();
    }

    /// <summary>
    /// Forwards activation to the view model and returns true in every case.
    /// </summary>
    public bool OnActivate(bool active)
    {
      ViewModel?.OnActivate(active);
      return true;
    }

    public bool OnApply()
    {
      // The splitter height is saved before the view model applies its changes. Without a view
      // model the page reports success.
      RhinoAppSettings.SetInteger("OptionsLinetypeSplitter", m_splitter.Panel1.Height);
      return ViewModel?.OnApply() ?? true;
    }

    public void OnCancel()
    {
      ViewModel.OnCancel();
    }

    /// <summary>
    /// Scripted runs go to a native routine, called with the document's runtime serial number; its
    /// integer result is cast to Result.
    /// </summary>
    public Result RunScript(RhinoDoc doc, RunMode mode)
    {
      return (Result)(int)UnsafeNativeMethods.RHC_RhDocPropsLinetypeRunScript(doc.RuntimeSerialNumber);
    }
  }
}
#pragma warning restore CA1416 // Validate platform compatibility
