/*
 * Shows every installed plug-in in a sortable, filterable grid beside an info panel, and lets the
 * user install plug-ins or .yak packages, toggle the enabled state, load plug-ins, change load
 * protection and open a plug-in's folder. GetPlugins queries the host for each plug-in type and
 * builds a master list, m_plugin_information_list. From that list it builds m_plugins, the sorted
 * view the grid is bound to. A filter chosen in the combo box or typed in the search box is
 * applied to m_plugins and kept in m_current_filter, so a column sort, which builds a new view,
 * can apply it again. Selection drives the info panel, the Properties button and the right-click
 * menu. m_selected_plugin holds the row index that the menu actions read.
 */
#nullable disable
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.PlugIns;
using Rhino.Runtime;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Input;

#pragma warning disable 1591

namespace Commands.UI
{
  /// <summary>
  /// Panel type tagged with a fixed GUID attribute. Every piece of state below belongs to one panel
  /// instance, except the search box and the first_boot flag, which are static.
  /// </summary>
  [Guid("2109225A-32DB-48A1-85EA-B5E60E69683F")]
  public class PluginManagerPanel : Panel
  {
    /// <summary>
    /// View bound to the grid. GetPlugins and the header sorts replace this object rather than
    /// change it, and each replacement is assigned to the grid's DataStore again. Grid row indices
    /// are used directly as indexes into it.
    /// </summary>
    private FilterCollection<PluginInformation> m_plugins = new FilterCollection<PluginInformation>();

    private readonly DropDown m_cbo_box = new DropDown();

    /// <summary>
    /// Static, but each constructor call assigns a new box and hooks its TextChanged handler to
    /// this instance.
    /// </summary>
    private static SearchBox g_search_txt = new SearchBox();
    private GridView m_grid = new GridView();
    /// <summary>
    /// Row index in m_plugins of the plug-in that menu actions work on: the first selected row, or
    /// the row that was double-clicked. The dialog code treats -1 as no plug-in.
    /// </summary>
    private int m_selected_plugin;
    private PluginInfoPanel m_pinfo_panel;

    private static readonly string g_close = Rhino.UI.Localization.LocalizeString("Close", 1315);
    /// <summary>
    /// Shared by every commands or file-types dialog as its default and abort button, so Enter and
    /// Escape both run Btn_cancel_Click and close that dialog.
    /// </summary>
    private readonly Button m_btn_cancel = new Button
    {
      Text = g_close
    };
    private readonly Button m_btn_install = new Button();
    private readonly Button m_btn_install_package = new Button();
    private readonly Button m_btn_properties = new Button();
    private readonly Button m_btn_properties_cancel = new Button
    {
      Text = g_close
    };
    private readonly Button m_btn_package_manager = new Button
    {
      Text = Rhino.UI.Localization.LocalizeString("Find more...", 3627)
    };

    /// <summary>
    /// Filled once by LoadIcons in the constructor. The plug-in type icons are handed out by
    /// PluginTypeIcon; the lock, checkmark, properties and import icons decorate context-menu
    /// items.
    /// </summary>
    private Icon m_img_digitizer;
    private Icon m_img_display_engine;
    private Icon m_img_display_pipeline;
    private Icon m_img_file_export;
    private Icon m_img_file_import;
    private Icon m_img_render;
    private Icon m_img_utility;
    private Icon m_img_lock;
    private Icon m_img_rhp;
    private Icon m_img_prop_detail;
    private Icon m_img_checkmark;
    private Icon m_filterico;
    private Icon m_img_commands;
    private Icon m_img_document;
    private Icon m_img_plugin;

    /// <summary>
    /// Last predicate put on m_plugins by the combo filter or the search box. Header sorts build a
    /// fresh collection, so they copy this back onto it to keep the same rows visible.
    /// </summary>
    private Func<PluginInformation, bool> m_current_filter;
    /// <summary>
    /// Unsorted master list from the last GetPlugins call; every sort starts from it.
    /// </summary>
    private List<PluginInformation> m_plugin_information_list = new List<PluginInformation>();

    /// <summary>
    /// Direction flags, one per column, each flipped on every click of its header: false means
    /// ascending, true means descending. GetPlugins sorts by name with the current flag, so the
    /// first click on Name gives descending order.
    /// </summary>
    private bool m_sort_name_direction;
    private bool m_sort_loaded_direction;
    private bool m_sort_enabled_direction;
    /// <summary>
    /// Static across panels in the process. The first panel always opens on "All Plug-ins"; later
    /// panels restore the index saved in settings.
    /// </summary>
    private static bool first_boot = true;

    public PluginManagerPanel()
    {
      m_btn_cancel.Click += Btn_cancel_Click;
      m_btn_properties_cancel.Click += Btn_properties_cancel_Click;
      m_btn_install.Click += M_btn_install_Click;
      m_btn_install_package.Click += M_btn_install_package_Click;
      g_search_txt = new SearchBox();
      g_search_txt.TextChanged += G_search_txt_TextChanged;
      g_search_txt.TextAlignment = TextAlignment.Left;
      g_search_txt.PlaceholderText = Rhino.UI.Localization.LocalizeString("Search", 1853);
      // Order matters. Icons must exist before GetPlugins, because GetPluginInfo calls
      // PluginTypeIcon. CreateGridView replaces m_grid, so it must run before
      // CreatePluginManagerUi places the grid in the layout and hooks SelectionChanged on it. Menu
      // commands must exist before SetPluginFilter builds context menus through
      // SetPluginInfoPanelData.
      LoadIcons();
      CreateComboItems();
      GetPlugins();
      CreateGridView();
      CreatePluginManagerUi();
      CreateContextMenuHandlers();
      // SetPluginFilter selects row 0 and fills the info panel. It is skipped when the host
      // reports no plug-ins, so the grid starts empty.
      if (m_plugins.Any())
        SetPluginFilter();
    }

    private void CreatePluginManagerUi()
    {
      m_btn_properties.Text = Rhino.UI.Localization.LocalizeString("Properties...", 1333);
      // Stays disabled until exactly one row is selected; CalculateSelectedRowsContextMenus keeps
      // it in step with the selection.
      m_btn_properties.Enabled = false;
      m_btn_properties.Click += M_btn_properties_Click;
      m_btn_install.Text = Rhino.UI.Localization.LocalizeString("Install...", 1334);
      m_btn_install_package.Text = Rhino.UI.Localization.LocalizeString("Install...", 3849);

      var chk_ask_to_load = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Ask to load disabled plug-ins", 1335) };

      m_btn_package_manager.Click += (sender, args) =>
      {
        // Runs the package manager command through the host's script runner, echoing it to the
        // command line.
        RhinoApp.RunScript("_PackageManager", true);
      };
      chk_ask_to_load.CheckedChanged += (Chk_ask_to_load_CheckedChanged);
      // The handler is attached before this assignment, so the initial value is written straight
      // back to the global AskOnLoadProtection setting.
      chk_ask_to_load.Checked = PlugIn.AskOnLoadProtection;
      m_pinfo_panel = new PluginInfoPanel();
      m_grid.SelectionChanged += (sender, args) =>
      {
        // A negative SelectedRow means nothing is selected; the panel then keeps its previous data
        // context.
        if (m_grid.SelectedRow < 0)
          return;

        m_pinfo_panel.DataContext = m_grid.SelectedItem as PluginInformation;
      };
      var layout = new TableLayout();

      // Windows layout: filter and search above the grid and info panel, then the button row, the
      // checkbox and an empty label as bottom spacing. It uses m_btn_install, which accepts .rhp,
      // .dll and .yak files. The macOS branch uses m_btn_install_package, which accepts packages
      // only. Any other platform gets an empty TableLayout.
      if (HostUtils.RunningOnWindows)
      {
        var table = new TableLayout { Spacing = new Size(4, 4) };
        table.Rows.Add(new TableRow(new TableCell(m_cbo_box, true), new TableCell(g_search_txt, true)));
        table.Rows.Add(new TableRow(new TableCell(m_grid, true), new TableCell(m_pinfo_panel, true)));

        var table_items = new TableLayout
        {
          Rows =
          {
            new TableRow(new TableCell(m_btn_install, false), new TableCell(m_btn_package_manager, false),new TableCell(null, true)),
          },
          Spacing = new Size(8, 0),
          Padding = new Padding(0, 6, 0, 4)
        };

        // Only this row scales vertically, so the grid and info panel take any extra height when
        // the panel grows.
        layout.Rows.Add(new TableRow(new TableCell(table, true)) { ScaleHeight = true });
        layout.Rows.Add(new TableRow(new TableCell(table_items, true)));
        layout.Rows.Add(new TableRow(new TableCell(chk_ask_to_load, false)) { ScaleHeight = false });
        layout.Rows.Add(new TableRow(new TableCell(new Label(), false)));
      }
      else if (HostUtils.RunningOnOSX)
      {
        // macOS layout nests tables so that the filter, grid and checkbox get a 6-pixel side inset
        // that the button row does not have. The outer layout adds 14 by 20 pixels of padding.
        layout = new TableLayout
        {
          Rows =
          {
            new TableLayout
            {
              Padding = new Padding(0, 4),
              Spacing = new Size(4, 4),
              Rows =
              {
                new TableLayout
                {
                  Padding = new Padding(6, 0),
                  Spacing = new Size(4, 4),
                  Rows =
                  {
                    new TableRow(new TableCell(m_cbo_box, true), new TableCell(g_search_txt, true)),
                    new TableRow(new TableCell(m_grid, false), new TableCell(m_pinfo_panel, false)) { ScaleHeight = true }
                  }
                },
                new TableRow(new TableCell(
                  new TableLayout(new TableRow(new TableCell(m_btn_install_package, false), new TableCell(m_btn_package_manager, false),new TableCell(null, true)))
                  {
                    Padding = 0,
                    Spacing = new Size(8, 0)
                  }
                  )),
                new TableRow(new TableCell(new TableLayout(new TableRow(new TableCell(chk_ask_to_load, false)) { ScaleHeight = false }) { Padding = new Padding(6, 0) }))
              }
            }
          }
        };

        layout.Padding = new Padding(14, 20);
      }

      Padding = new Padding(0, 0, 0, 0);
      Content = layout;
    }

    private void InstallPlugin()
    {
      // Returns null when the user cancels, picks nothing or picks a path that does not exist.
      string filename = BrowseForPlugin();

      if (filename == null)
        return;

      var ext = System.IO.Path.GetExtension(filename);

      // Extension test ignores case, so "Tools.YAK" goes to the package installer just as
      // "tools.yak" does.
      if (!string.IsNullOrWhiteSpace(ext) && ext.Equals(".yak", StringComparison.OrdinalIgnoreCase))
      {
        InstallYakPackage(filename);
      }
      else
      {
        // The load result is read only to decide selection. The list is rebuilt either way, so it
        // shows whatever state the host now reports.
        var result = PlugIn.LoadPlugIn(filename, out var _);
        GetPlugins();

        if (result != LoadPlugInResult.ErrorUnknown)
        {
          // The plug-in is selected unless the result is ErrorUnknown; any other result, including
          // other error codes, still attempts a selection.
          SelectPlugin(filename);
        }
      }
    }
    private void SelectPlugin(string filename)
    {
      try
      {
        if (SelectedFilter != 0 || SelectedFilter != 1)
        {
          // Resets the combo and the stored index to "All Plug-ins" and reapplies the filter, so a
          // plug-in hidden by the previous filter can be found in the view.
          SelectedFilter = 0;
          m_cbo_box.SelectedIndex = 0;
          SetPluginFilter();
        }

        // Compares the full stored file name with ==, so a path that differs only in case or
        // separators finds nothing. IndexOf(null) then gives -1 and the method returns without
        // changing the selection.
        var plugin = m_plugins.FirstOrDefault(x => x.Info.FileName == filename);
        var index = m_plugins.IndexOf(plugin);
        if (index < 0)
          return;
        // Clears the multi-selection first, so after SelectRow only the newly installed plug-in is
        // selected and the info panel shows it.
        m_grid.UnselectAll();
        m_grid.UpdateBindings();
        m_grid.ScrollToRow(index);
        m_grid.SelectRow(index);
      }
      catch (Exception ex)
      {
        // Any grid exception is written to the command line instead of propagating to the install
        // button handler.
        RhinoApp.WriteLine(ex.Message);
      }
    }

    private string BrowseForPlugin()
    {
      // Four filters are offered. CurrentFilterIndex 3 picks "Supported Files", the one that lists
      // .rhp, .dll and .yak together.
      var dlg = new Eto.Forms.OpenFileDialog
      {
        MultiSelect = false,
        Title = Rhino.UI.Localization.LocalizeString("Load Plug-in", 1375),
        Filters =
        {
          new FileFilter(Rhino.UI.Localization.LocalizeString("Rhino Plug-in Files (*.rhp)", 423), Rhino.UI.Localization.LocalizeString("*.rhp", 2191)),
          new FileFilter(Rhino.UI.Localization.LocalizeString("Rhino Plug-in Files (*.rhp,*.dll)", 2210), Rhino.UI.Localization.LocalizeString("*.rhp", 2211),Rhino.UI.Localization.LocalizeString("*.dll", 2212)),
          new FileFilter(Rhino.UI.Localization.LocalizeString("Package (*.yak)", 3905), ".yak"),
          new FileFilter(Rhino.UI.Localization.LocalizeString("Supported Files (*.*)", 1798), Rhino.UI.Localization.LocalizeString("*.rhp", 2213), Rhino.UI.Localization.LocalizeString("*.dll", 2214), ".yak"),
        },
        CurrentFilterIndex = 3
      };

      var result = dlg.ShowDialog(ParentWindow);

      if (result != DialogResult.Ok)
        return null;

      if (!dlg.Filenames.Any())
        return null;

      // Guards against a typed name that does not exist on disk.
      if (!File.Exists((dlg.FileName)))
        return null;

      return string.IsNullOrEmpty((dlg.FileName)) ? null : (dlg.FileName);
    }

    private void InstallPackage()
    {
      var filename = BrowseForPackage();
      if (string.IsNullOrEmpty(filename))
        return;
      InstallYakPackage(filename);
    }

    /// <summary>
    /// Installs a package through the package manager. On success the out values decide the
    /// outcome: installed true marks that Rhino needs a restart, and an empty packageName means no
    /// loadable Rhino plug-in was found in the package. A false return shows a warning. An
    /// exception is reported to the host and its message shown. Both failures return before the
    /// list is touched.
    /// </summary>
    private void InstallYakPackage(string path)
    {
      string packageName;
      bool installed;
      string yakPackageName;
      string yakPackageSuffix;
      try
      {
        if (!global::Commands.Commands.PackageManager.InstallPackageFromFile(path, out packageName, out installed, out yakPackageName, out yakPackageSuffix))
        {
          MessageBox.Show(this.ParentWindow, string.Format(Rhino.UI.Localization.LocalizeString("Unable to install package \"{0}\".", 4020), path), Rhino.UI.Localization.LocalizeString("Install Package", 4021), MessageBoxType.Warning);
          return;
        }
      }
      catch (Exception ex)
      {
        HostUtils.ExceptionReport("PluginManager.InstallPackage", ex);
        MessageBox.Show(this.ParentWindow, ex.Message, Rhino.UI.Localization.LocalizeString("Install Package", 4022), MessageBoxType.Error);
        return;
      }

      // Display name for the messages: the package's own name, falling back to the file name
      // without extension, followed by the suffix in parentheses when one exists. For example, a
      // name "Foo" and suffix "x" give "Foo (x)"; no name and no suffix for "C:\p\Bar.yak" gives
      // "Bar".
      var pkgNameSuffix = string.IsNullOrEmpty(yakPackageName) ? Path.GetFileNameWithoutExtension(path) : yakPackageName;
      if (!string.IsNullOrEmpty(yakPackageSuffix))
        pkgNameSuffix = $"{pkgNameSuffix} ({yakPackageSuffix})";

      // Rebuilt before any selection, so a newly installed entry exists in m_plugins when
      // SelectPlugin looks for it.
      GetPlugins();

      if (installed)
        CommandsPlugIn.PackageManagerApplicationRestartRequired = true;

      if (string.IsNullOrEmpty(packageName))
      {
        // Package has no loadable Rhino plug-in (e.g. Grasshopper plug-in, scripts, etc.)
        // Let the user know it installed and restart Rhino to load it.
        SetPluginFilter();
        MessageBox.Show(this.ParentWindow, string.Format(Rhino.UI.Localization.LocalizeString("{0} installed. The package contains items other than a Rhino plug-in, such as Grasshopper, scripts, or other content. Restart Rhino to load them.", 4023), pkgNameSuffix), Rhino.UI.Localization.LocalizeString("Install Package", 4024), MessageBoxType.Information);
        return;
      }

      // SelectPlugin matches this value against each entry's Info.FileName; if nothing matches,
      // the selection is left as it was.
      SelectPlugin(packageName);

      if (installed)
        MessageBox.Show(this.ParentWindow, string.Format(Rhino.UI.Localization.LocalizeString("{0} installed. Restart Rhino to finish loading it.", 4025), pkgNameSuffix), Rhino.UI.Localization.LocalizeString("Install Package", 4026), MessageBoxType.Information);
      else
        MessageBox.Show(this.ParentWindow, string.Format(Rhino.UI.Localization.LocalizeString("{0} installed and loaded successfully.", 4027), pkgNameSuffix), Rhino.UI.Localization.LocalizeString("Install Package", 4028), MessageBoxType.Information);
      
    }
    
    /// <summary>
    /// Package-only picker used by the macOS install button.
    /// </summary>
    private string BrowseForPackage()
    {
      var filter = new FileFilter(Rhino.UI.Localization.LocalizeString("Package (*.yak)", 4029), ".yak");
      var dlg = new Eto.Forms.OpenFileDialog
      {
        MultiSelect = false,
        Title = Rhino.UI.Localization.LocalizeString("Install Package", 4030),
        Filters = { filter },
        CurrentFilter = filter,
      };

      var result = dlg.ShowDialog(ParentWindow);
      
      if (result != DialogResult.Ok)
        return null;

      if (string.IsNullOrEmpty(dlg.FileName) || !File.Exists(dlg.FileName))
        return null;

      var ext = Path.GetExtension(dlg.FileName);

      // The extension is checked again because the user can type any file name in the dialog,
      // whatever filter is shown.
      if (string.IsNullOrWhiteSpace(ext) || !ext.Equals(".yak", StringComparison.OrdinalIgnoreCase))
        return null;

      return dlg.FileName;
    }

    private void CreateGridView()
    {
      // Replaces the grid created by the field initializer. Multiple selection is on, which the
      // enable toggle and the multi-selection menu depend on.
      m_grid = new GridView { DataStore = m_plugins, AllowColumnReordering = false, AllowMultipleSelection = true };
      m_grid.SelectedRowsChanged += M_grid_SelectedRowsChanged;
      m_grid.CellDoubleClick += M_grid_CellDoubleClick;

      m_grid.Columns.Add(new GridColumn
      {
        DataCell = new ImageTextCell
        {
          ImageBinding = Binding.Property<PluginInformation, Image>(i => i.IconImage),
          TextBinding = Binding.Property<PluginInformation, string>(r => r.Name),
        },
        HeaderText = Rhino.UI.Localization.LocalizeString("Name", 1330),
        Expand = true,
        Sortable = true,
        AutoSize = true
      });

      m_grid.Columns.Add(new GridColumn
      {
        DataCell = new TextBoxCell { Binding = Binding.Property<PluginInformation, string>(r => r.LoadedString) },
        HeaderText = Rhino.UI.Localization.LocalizeString("Loaded", 1331),
        Sortable = true,
        AutoSize = true
      });

      m_grid.Columns.Add(new GridColumn
      {
        DataCell = new ImageViewCell("CheckIcon"),
        AutoSize = true,
        Sortable = true,
        Editable = false,
        Resizable = false,
        HeaderText = Rhino.UI.Localization.LocalizeString("Enabled", 1332),
      });

      m_grid.Columns[0].Editable = false;
      m_grid.Columns[1].Editable = false;
      // Marked editable, but clicks in this column are handled by PerformMouseClickArgs on
      // MouseUp, not by cell editing.
      m_grid.Columns[2].Editable = true;
      m_grid.Height = 200;
      m_grid.ColumnHeaderClick += (object sender, GridColumnEventArgs args) =>
      {
        // Each click flips only the clicked column's direction and rebuilds m_plugins from the
        // master list. The saved filter is then applied again and the grid rebound. Row positions
        // change, so indexes held from before the sort point at different plug-ins.
        if (args.Column == m_grid.Columns[0])
        {
          m_sort_name_direction = !m_sort_name_direction;
          m_plugins = SortCollection(m_plugin_information_list);
        }
        else if (args.Column == m_grid.Columns[1])
        {
          m_sort_loaded_direction = !m_sort_loaded_direction;
          m_plugins = SortByLoaded(m_plugin_information_list);
        }
        else if (args.Column == m_grid.Columns[2])
        {
          m_sort_enabled_direction = !m_sort_enabled_direction;
          m_plugins = SortByEnabled(m_plugin_information_list);
        }
        m_plugins.Filter = m_current_filter;
        m_plugins.Refresh();
        m_grid.DataStore = m_plugins;
      };
      
      m_grid.MouseUp += (object _, MouseEventArgs args) =>
      {
        PerformMouseClickArgs(args);
      };
    }
    /// <summary>
    /// Toggles the Enabled value for every selected row at once. The new value is the opposite of
    /// the clicked row's value. For example, with rows 2 and 5 selected, one enabled and one
    /// disabled, a click on row 5's Enabled cell while row 5 is enabled sets both to disabled, so a
    /// mixed selection becomes uniform.
    /// </summary>
    private void PerformMouseClickArgs(MouseEventArgs args)
    {
      // check for left mouse up
      var left_click = args.Buttons==MouseButtons.Primary;
      // Only the primary button acts; a right-click is left for the context menu.
      if (!left_click) return;
      
      // The "is not 2" pattern also returns when no cell, or no column, is under the pointer.
      var cell_at = m_grid.GetCellAt(args.Location);
      // Only enabled column
      if (cell_at?.Column?.DisplayIndex is not 2) return;//2 gets the enabled column
      
      // did not click a row
      if (cell_at.RowIndex == -1) return;
      // Cell gets selected when clicked anywhere
      if (!m_grid.SelectedRows.Contains(cell_at.RowIndex)) 
        m_grid.SelectRow(cell_at.RowIndex);

      // Nothing selected. all rows are deselected && plugin enable was clicked for some reason
      if (!m_grid.SelectedRows.Any()) return;
      
      // spare selection for processing after state change
      var selected_rows = m_grid.SelectedRows.ToList();
      // get the clicked row
      var info = m_plugins.ElementAtOrDefault(cell_at.RowIndex);
      if (info == null) return;
      
      // enabled value to apply to all selected cells
      var performed_val = !info.Enabled;
      // apply mouse click
      foreach (var selected_index in selected_rows)
      {
        // Writes each selected row's value through the m_plugins indexer, which is why the
        // selected row indexes are copied before any change.
        m_plugins[selected_index].Enabled = performed_val;
      }
      // update gui/store to account for the changed values
      try
      {
        // Redraws only the changed rows; any exception from the reload is discarded, so the click
        // handler never throws.
        m_grid.ReloadData(selected_rows);
      }
      catch {}
    }

    /// <summary>
    /// Rebuilds the right-click menu from scratch on each selection change. Zero selected rows
    /// leaves no menu, one row gets the full menu, and more than one gets the reduced
    /// multi-selection menu.
    /// </summary>
    private void CalculateSelectedRowsContextMenus()
    {
      var selected_rows = m_grid.SelectedItems.ToList();
      // clear context menu
      m_grid.ContextMenu = null;
      // Properties only for a single selection.
      m_btn_properties.Enabled = selected_rows.Count == 1;
      // Single row selected
      if (selected_rows.Count==1)
        ShowContextMenu();
      // Check for more than one row selected
      if(selected_rows.Count>1)
        ShowMultiSelectionContextMenu();
    }

    private void M_grid_SelectedRowsChanged(object sender, EventArgs e)
    {
      // Ignores changes that leave nothing selected, so the info panel keeps its last content.
      if (m_grid.SelectedRow < 0)
        return;
      SetPluginInfoPanelData();
    }

    private void M_grid_CellDoubleClick(object sender, GridCellMouseEventArgs e)
    {
      // Only a double-click in the Name column, index 0, with at most one row selected opens the
      // properties dialog.
      if (e.Column != 0)
        return;
      if (m_grid.SelectedRows.Count() > 1)
        return;

      // Cleared first so the panel drops its previous plug-in before it receives the new one.
      m_pinfo_panel.PluginInfo = null;

      m_selected_plugin = e.Row;
      m_pinfo_panel.PluginInfo = m_selected_plugin != -1 ? m_plugins[m_selected_plugin] : null;
      m_pinfo_panel.ShowPluginPropertiesDialog();
    }

    private void G_search_txt_TextChanged(object sender, EventArgs e)
    {
      FilterPluginList();
    }

    /// <summary>
    /// Runs on every keystroke in the search box. Non-empty text switches the combo to "All
    /// Plug-ins", which runs SetPluginFilter. The search predicate is then installed in both
    /// branches, replacing whatever filter was there.
    /// </summary>
    private void FilterPluginList()
    {
      if (string.IsNullOrEmpty(g_search_txt.Text))
      {
        m_plugins.Filter = null;
        m_grid.UnselectAll();
        if (m_plugins.Any())
          m_grid.SelectRow(0);
      }
      else
      {
        m_cbo_box.SelectedIndex = 0;
      }

      // A plug-in matches when any of its commands contains the text, ignoring case, or when its
      // lower-cased name contains the lower-cased text. For example, "mesh" matches a plug-in
      // named "MeshTools", or one whose command list includes "RepairMesh".
      m_plugins.Filter = filter => filter.Commands.FindAll(x => x.IndexOf(g_search_txt.Text, StringComparison.OrdinalIgnoreCase) >= 0).Count > 0 || filter.Name.ToLowerInvariant().Contains(g_search_txt.Text.ToLowerInvariant());
      // Saved so that a later header sort keeps the search applied.
      m_current_filter = m_plugins.Filter;

      if (m_plugins.Any())
        if (!m_grid.SelectedRows.Contains(0))
          m_grid.SelectRow(0);
      // The search text is also passed to the info panel's SelectCommand, so the panel can act on
      // it.
      m_pinfo_panel.SelectCommand(g_search_txt.Text);
    }

    private void M_btn_install_Click(object sender, EventArgs e)
    {
      InstallPlugin();
    }

    private void M_btn_install_package_Click(object sender, EventArgs e)
    {
      InstallPackage();
    }

    private void M_btn_properties_Click(object sender, EventArgs e)
    {
      m_pinfo_panel.ShowPluginPropertiesDialog();
    }

    private void Chk_ask_to_load_CheckedChanged(object sender, EventArgs e)
    {
      if (!(sender is CheckBox chk))
        return;

      // A null check state counts as unchecked.
      PlugIn.AskOnLoadProtection = chk.Checked.GetValueOrDefault();
    }

    private void Btn_properties_cancel_Click(object sender, EventArgs e)
    {
      if (!(sender is Button button))
        return;

      // The close buttons only act when hosted inside a Dialog; anywhere else a click does
      // nothing.
      if (!(button.ParentWindow is Dialog dialog))
        return;

      dialog.Close();
    }

    private void Btn_cancel_Click(object sender, EventArgs e)
    {
      if (!(sender is Button button))
        return;

      if (!(button.ParentWindow is Dialog dialog))
        return;

      dialog.Close();
    }

    /// <summary>
    /// Shows a modal, read-only list for the plug-in at m_selected_plugin: its sorted commands when
    /// showCommands is true, otherwise its file type descriptions, one per line. The list appears
    /// under the plug-in's name in a 310 by 350 window owned by the main window.
    /// </summary>
    private void ShowPluginCommandsAndFileTypesDialog(bool showCommands)
    {
      if (m_selected_plugin == -1)
        return;

      var text_area = new TextArea
      {
        ReadOnly = true,
      };
      if (showCommands)
      {
        var sb = new StringBuilder();

        foreach (var command in m_plugins[m_selected_plugin].Commands)
          sb.AppendLine(command);

        text_area.Text = sb.ToString();
      }
      else
      {
        var sb = new StringBuilder();
        foreach (var filetype in m_plugins[m_selected_plugin].Info.FileTypeDescriptions)
          sb.AppendLine(filetype);

        text_area.Text = sb.ToString();
      }

      var dlg_type = Rhino.UI.Localization.LocalizeString(!showCommands ? "File Types" : "Command List", 1368);
      var dlg = new Dialog
      {
        DefaultButton = m_btn_cancel,
        AbortButton = m_btn_cancel,
        Title = dlg_type,
        ClientSize = new Size(310, 350),
        Content = new TableLayout()
        {
          Rows =
          {
            new TableLayout()
            {
              Padding = new Padding(10, 10),
              Spacing = new Size(10, 10),
              Rows =
              {
                new TableRow(new TableCell(new Label { Text = m_plugins[m_selected_plugin].Name })),
                new TableRow(new TableCell(text_area, true)) { ScaleHeight = true },
                new TableRow(new TableCell(new TableLayout{Rows = { new TableRow(null, new TableCell(m_btn_cancel, false)) }}))
              }
            }
          }
        },
      };

      dlg.ShowModal(RhinoEtoApp.MainWindow);
    }

    ///<summary>
    /// Index of the selected filter in the combo box
    ///</summary>
    private int SelectedFilter
    {
      get;
      set;
    }
    /// <summary>
    /// The item order must match the case numbers in SetPluginFilter: index 0 is "All Plug-ins" and
    /// index 12 is "Package Manager Plug-ins". The handler is attached before SelectedIndex is set,
    /// so restoring the saved index applies its filter immediately.
    /// </summary>
    private void CreateComboItems()
    {
      if (first_boot)
      {
        SelectedFilter = 0;
        first_boot = false;
      }
      else
      {
        // Reads the index saved by SetPluginFilter under "PluginManagerSelectedFilter", with 0
        // when no value is stored.
        SelectedFilter = CommandsPlugIn.Instance.Settings.GetInteger("PluginManagerSelectedFilter", 0);
      }
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("All Plug-ins", 1316));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Loaded Plug-ins", 1317));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Unloaded Plug-ins", 1318));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Plug-ins that do not ship with Rhino", 1319));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Enabled Plug-ins", 1320));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Disabled Plug-ins", 1321));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Digitizer Plug-ins", 1322));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Import Plug-ins", 1325));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Export Plug-ins", 1326));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Render Plug-ins", 1327));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Utility Plug-ins", 1328));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString(".Net Plug-ins", 1329));
      m_cbo_box.Items.Add(Rhino.UI.Localization.LocalizeString("Package Manager Plug-ins", 2199));
      m_cbo_box.Width = 200;
      m_cbo_box.SelectedIndexChanged += (CboBox_SelectedIndexChanged);
      m_cbo_box.SelectedIndex = SelectedFilter;
    }

    private void CboBox_SelectedIndexChanged(object sender, EventArgs e)
    {
      SetPluginFilter();
    }

    /// <summary>
    /// Maps the combo index to a predicate on m_plugins. For example, index 4 keeps only entries
    /// whose Enabled is true, and index 11 keeps only .NET plug-ins. Out-of-range indexes show
    /// everything. The index is saved for the next panel. The first visible row is then selected
    /// and the info panel refreshed.
    /// </summary>
    private void SetPluginFilter()
    {
      switch (m_cbo_box.SelectedIndex)
      {
        case 0:
          m_plugins.Filter = null;
          break;
        case 1:
          m_plugins.Filter = filter => filter.Info.IsLoaded;
          break;
        case 2:
          m_plugins.Filter = filter => !filter.Info.IsLoaded;
          break;
        case 3:
          m_plugins.Filter = filter => !filter.Info.ShipsWithRhino;
          break;
        case 4:
          m_plugins.Filter = filter => filter.Enabled;
          break;
        case 5:
          m_plugins.Filter = filter => !filter.Enabled;
          break;

        case 6:
          m_plugins.Filter = filter => filter.Type == PlugInType.Digitizer;
          break;

        case 7:
          m_plugins.Filter = filter => filter.Type == PlugInType.FileImport;
          break;
        case 8:
          m_plugins.Filter = filter => filter.Type == PlugInType.FileExport;
          break;
        case 9:
          m_plugins.Filter = filter => filter.Type == PlugInType.Render;
          break;
        case 10:
          m_plugins.Filter = filter => filter.Type == PlugInType.Utility;
          break;
        case 11:
          m_plugins.Filter = filter => filter.Info.IsDotNet;
          break;
        case 12:
          m_plugins.Filter = filter => filter.IsPackageManagerPlugin;
          break;
        default:
          m_plugins.Filter = null;
          break;
      }

      // Kept so header sorts can apply the same filter to their new collection.
      m_current_filter = m_plugins.Filter;
      m_plugins.Refresh();
      m_grid.DataStore = m_plugins;

      SelectedFilter = m_cbo_box.SelectedIndex;
      // Written on every filter change, including the reset done by SelectPlugin.
      CommandsPlugIn.Instance.Settings.SetInteger("PluginManagerSelectedFilter", SelectedFilter);

      if (!m_plugins.Any())
      {
        // When nothing is visible, the info panel is cleared and the method stops before selecting
        // a row. This early return needs the panel to exist.
        if (m_pinfo_panel != null)
        {
          m_pinfo_panel.PluginInfo = null;
          m_pinfo_panel.DataContext = null;
          m_pinfo_panel.Refresh();
          return;
        }
      }

      // Replaces any selection with the first visible row.
      m_grid.SelectedRows = new List<int> { 0 };
      SetPluginInfoPanelData();
    }

    /// <summary>
    /// Clears the info panel, then fills it from the current selection. The first selected row
    /// becomes m_selected_plugin. PluginInfo is set only when exactly one row is selected, so a
    /// multi-selection cannot open a second properties dialog.
    /// </summary>
    private void SetPluginInfoPanelData()
    {
      if (m_pinfo_panel != null)
      {
        m_pinfo_panel.PluginInfo = null;
        m_pinfo_panel.DataContext = null;
        m_pinfo_panel.Refresh();
      }

      // Check if displayed records exist
      if (!m_plugins.Any())
        return;

      // Check if a row is selected
      if (m_grid.SelectedRows.Any())
      {
        m_pinfo_panel.DataContext = m_grid.SelectedItem as PluginInformation;
        // Take first selected item as current
        m_selected_plugin = m_grid.SelectedRows.FirstOrDefault();
        // Check for single on multi selection to prevent double properties dialog
        if (m_grid.SelectedRows.ToList().Count == 1)
        {
          m_pinfo_panel.PluginInfo = m_selected_plugin != -1 ? m_plugins[m_selected_plugin] : null;
          m_pinfo_panel.Refresh();
        }
      }

      // CalculateSelectedRowsContextMenus runs next and sets the button again to
      // exactly-one-selected, so that rule decides its final state.
      m_btn_properties.Enabled = m_selected_plugin >= 0;
      CalculateSelectedRowsContextMenus();

    }

    public bool OnApply()
    {
      // Always succeeds; the panel has no pending changes to commit.
      return true;
    }

    #region Context menu commands

    /// <summary>
    /// Commands bound to the menu items, created once by CreateContextMenuHandlers. Each ignores
    /// its parameter and calls the matching _Click method, which reads the grid's current
    /// selection.
    /// </summary>
    private ICommand MenuCommands { get; set; }

    private ICommand MenuFileTypes { get; set; }

    private ICommand MenuProperties { get; set; }

    private ICommand MenuEnableLoadProtection { get; set; }
    private ICommand MenuDisableLoadProtection { get; set; }
    private ICommand MenuLoadPlugin { get; set; }
    private ICommand MenuOpenContaingFolder { get; set; }

    // Instantiate context menu handlers
    private void CreateContextMenuHandlers()
    {
      MenuCommands = new RelayCommand<object>(obj => { MenuCommands_Click(); });
      MenuFileTypes = new RelayCommand<object>(obj => { MenuFileTypes_Click(); });
      MenuProperties = new RelayCommand<object>(obj => { MenuProperties_Click(); });
      MenuLoadPlugin = new RelayCommand<object>(obj => { MenuLoadPlugin_Click(); });
      MenuEnableLoadProtection = new RelayCommand<object>(obj => { MenuEnableLoadProtection_Click(); });
      MenuDisableLoadProtection = new RelayCommand<object>(obj => { MenuDisableLoadProtection_Click(); });
      MenuOpenContaingFolder = new RelayCommand<object>(obj => { MenuOpenContainingFolder_Click(); });
    }
    /// <summary>
    /// Builds the menu for two or more selected rows. It counts unloaded and load-protected
    /// plug-ins from fresh host info looked up by Id, not from cached fields. An item appears only
    /// when at least one selected plug-in needs it. For example, three rows with one protected and
    /// two unprotected show both load-protection items.
    /// </summary>
    private void ShowMultiSelectionContextMenu()
    {
      var selected_plugins = m_grid.SelectedItems.ToList();
      if (selected_plugins.Count <= 1)
        return;
      var unloaded_count = 0;
      var load_protection_enabled_count = 0;
      var load_protection_disabled_count = 0;
      foreach (var item in selected_plugins)
      {
        if (item is not PluginInformation plugin) continue;
        var plug_info = PlugIn.GetPlugInInfo(plugin.Id);
        if (!plug_info.IsLoaded)
          unloaded_count++;

        plug_info.IsLoadProtected(out var load_protected);
        if (load_protected)
          load_protection_enabled_count++;
        else
          load_protection_disabled_count++;
      }

      var menu = new List<MenuItem>();
      if (unloaded_count > 0)
      {
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("Load plug-in", 1339),
          Image = m_img_checkmark,
          Command = MenuLoadPlugin,
        });
      }

      if (load_protection_enabled_count > 0)
      {
        menu.Add(new SeparatorMenuItem());
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("Enable Load Protection", 1340),
          ID = "Enable",
          Image = m_img_lock,
          Command = MenuEnableLoadProtection,
        });
      }

      if (load_protection_disabled_count > 0)
      {
        menu.Add(new SeparatorMenuItem());
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("Disable Load Protection", 1341),
          ID = "Disable",
          Image = m_img_lock,
          Command = MenuDisableLoadProtection,
        });
      }

      m_grid.ContextMenu = new ContextMenu(menu);
    }

    /// <summary>
    /// Builds the menu for one selected row. Commands and File Types appear only when the plug-in
    /// has them. Properties always appears. Load appears only when the plug-in is not loaded. The
    /// load-protection item depends on the cached Enabled value, and Open Containing Folder is
    /// added last.
    /// </summary>
    private void ShowContextMenu()
    {
      var selected_plugin = m_grid.SelectedItems.ToList();
      if (selected_plugin.Count != 1)
        return;

      if (selected_plugin.FirstOrDefault() is not PluginInformation plugin)
        return;

      var menu = new List<MenuItem>();
      // Only show shortcut to commands if any were found!
      if (plugin.Commands.Any())
      {
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("Commands...", 1336),
          ID = "Commands",
          Image = m_img_prop_detail,
          Command = MenuCommands,
        });
        menu.Add(new SeparatorMenuItem());
      }
      // Only show shortcut to file types when they exist.
      if (plugin.Info.FileTypeDescriptions.Any())
      {
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("File Types...", 1337),
          ID = "FileTypes",
          Image = m_img_file_import,
          Command = MenuFileTypes
        });
        menu.Add(new SeparatorMenuItem());
      }
      // Always show properties
      menu.Add(new ButtonMenuItem
      {
        Text = Rhino.UI.Localization.LocalizeString("Properties...", 1338),
        ID = "Properties",
        Image = m_img_rhp,
        Command = MenuProperties,
      });
      // Show load item only if plugin is unloaded
      if (!plugin.Loaded)
      {
        menu.Add(new SeparatorMenuItem());
        menu.Add(new ButtonMenuItem
        {
          Text = Rhino.UI.Localization.LocalizeString("Load plug-in", 1339),
          Image = m_img_checkmark,
          Command = MenuLoadPlugin,
        });
      }
      // Load protection item depends on the enabled state.
      menu.Add(new SeparatorMenuItem());
      // A disabled plug-in gets the item that calls SetLoadProtection with true; an enabled one
      // gets the item that passes false.
      menu.Add(
        !plugin.Enabled
          ? new ButtonMenuItem
          {
            Text = Rhino.UI.Localization.LocalizeString("Disable Load Protection", 1341),
            ID = "Disable",
            Image = m_img_lock,
            Command = MenuDisableLoadProtection
          }
          : new ButtonMenuItem
          {
            Text = Rhino.UI.Localization.LocalizeString("Enable Load Protection", 1340),
            ID = "Enable",
            Image = m_img_lock,
            Command = MenuEnableLoadProtection
          }
      );
      menu.Add(new SeparatorMenuItem());
      // Finally show the item that opens the plugin's file location
      menu.Add(new ButtonMenuItem
      {
        Text = Rhino.UI.Localization.LocalizeString("Open Containing Folder", 1342),
        Image = m_img_file_import,
        Command = MenuOpenContaingFolder,
      });
      menu.Add(new SeparatorMenuItem());
      m_grid.ContextMenu = new ContextMenu(menu);
    }
    private void MenuCommands_Click()
    {
      ShowPluginCommandsAndFileTypesDialog(true);
    }

    private void MenuFileTypes_Click()
    {
      ShowPluginCommandsAndFileTypesDialog(false);
    }

    private void MenuProperties_Click()
    {
      m_pinfo_panel.ShowPluginPropertiesDialog();
    }

    /// <summary>
    /// Loads each selected plug-in by Id and refreshes its entry in place. Menu entries that are
    /// not PluginInformation are skipped.
    /// </summary>
    private void MenuLoadPlugin_Click()
    {
      var selected_plugins = m_grid.SelectedItems.ToList();
      if (selected_plugins.Count == 0)
        return;

      foreach (var item in selected_plugins)
      {
        if (item is not PluginInformation plugin)
          continue;

        PlugIn.LoadPlugIn(plugin.Id, false, true);
        UpdatePluginData(plugin);
      }
    }

    /// <summary>
    /// Warns once, for the whole selection, when any selected plug-in is already loaded, because
    /// the change takes effect only after a restart.
    /// </summary>
    private void ShowLoadProtectionWarning(List<PluginInformation> selectedPlugins)
    {
      if (null == selectedPlugins)
        return;

      // check for running plugin
      var plugin_loaded = selectedPlugins.Any(c => c.Loaded);


      if (plugin_loaded)
        Eto.Forms.MessageBox.Show(RhinoEtoApp.MainWindow,
          Rhino.UI.Localization.LocalizeString(
            "Plug-in is already loaded. Restart Rhino for this change to take effect.", 1344),
          Rhino.UI.Localization.LocalizeString("Rhinoceros Plug-in Load Protection", 1346),
          MessageBoxButtons.OK);
    }
    /// <summary>
    /// Calls SetLoadProtection with false for each selected plug-in. With one plug-in it warns,
    /// changes it and refreshes the selected entry, then the count check returns. With several it
    /// warns once, then changes and refreshes each in turn.
    /// </summary>
    private void MenuEnableLoadProtection_Click()
    {
      var selected_plugins = m_grid.SelectedItems.OfType<PluginInformation>().ToList();
      if (selected_plugins.Count == 0)
        return;
      if (selected_plugins.Count == 1)
      {
        if (selected_plugins.FirstOrDefault() is { } plugin)
        {
          ShowLoadProtectionWarning(selected_plugins);
          PlugIn.SetLoadProtection(plugin.Id, false);
          UpdatePluginData();
        }
      }

      if (selected_plugins.Count <= 1)
        return;

      ShowLoadProtectionWarning(selected_plugins);

      foreach (var item in selected_plugins)
      {
        switch (item)
        {
          case PluginInformation plugin:
            PlugIn.SetLoadProtection(plugin.Id, false);
            UpdatePluginData(plugin);
            break;
        }
      }
      
    }
    /// <summary>
    /// Calls SetLoadProtection with true, without any warning. With one row selected it acts on
    /// m_plugins[m_selected_plugin], so it depends on that index following the selection. With
    /// several it changes each selected plug-in. With none, nothing happens.
    /// </summary>
    private void MenuDisableLoadProtection_Click()
    {
      var selected_plugins = m_grid.SelectedItems.ToList();
      if (selected_plugins.Count == 1)
      {
        PlugIn.SetLoadProtection(m_plugins[m_selected_plugin].Id, true);
        UpdatePluginData();
      }

      if (selected_plugins.Count <= 1)
        return;
      foreach (var item in selected_plugins)
      {
        switch (item)
        {
          case PluginInformation plugin:
            PlugIn.SetLoadProtection(plugin.Id, true);
            UpdatePluginData(plugin);
            break;
        }
      }
    }
    private void MenuOpenContainingFolder_Click()
    {
      // Acts on m_selected_plugin, not on the grid's current selection.
      var path = m_plugins[m_selected_plugin].Info.FileName;

      if (HostUtils.RunningOnWindows)
      {
        if (!File.Exists(path))
        {
          RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Plug-in path not found", 1347));
          return;
        }

        // On Windows the file must exist; the /select argument opens its folder with the file
        // highlighted.
        System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + path + "\"");
      }
      else if (HostUtils.RunningOnOSX)
        System.Diagnostics.Process.Start("open", "-R \"" + (path ?? string.Empty).Replace("\"", "\\\"") + "\"");
    }

    #endregion
    // Update single data item in local collection/view
    private void UpdatePluginData(PluginInformation plug)
    {
      // Refreshes one entry. The search runs by Id over the current view, so a plug-in hidden by
      // the filter is not updated. Fresh data comes from GetPluginInfo with the stored name and
      // type, is copied into the existing object, and the grid is rebound. Only the first match is
      // updated.
      if (plug == null)
        return;

      var id = plug.Id;
      var count = m_plugins.Count;

      for (var i = 0; i < count; i++)
      {
        if (id != m_plugins[i].Id)
          continue;

        var item = GetPluginInfo(plug.Name, plug.Type);
        m_plugins[i].Update(item);
        m_plugins.Refresh();
        m_grid.DataStore = m_plugins;
        break;
      }
    }
    // Update first item selected item in local collection
    private void UpdatePluginData()
    {
      // Refreshes the single selected entry in place. It does nothing for zero or several selected
      // rows, or for an entry whose Name is empty, which is how a failed lookup appears.
      var selected_plugins = m_grid.SelectedItems.ToList();
      if (selected_plugins.Count != 1)
        return;

      if (selected_plugins.FirstOrDefault() is not PluginInformation plugin)
        return;
      if (plugin.Name==string.Empty)
        return;

      var item = GetPluginInfo(plugin.Name, plugin.Type);
      plugin.Update(item);
      m_plugins.Refresh();
      m_grid.DataStore = m_plugins;
    }

    private void LoadIcons()
    {
      var assembly = GetType().Assembly;
      // The SVG icons are requested at 16 by 16; the PNG ones use their own size.
      var size = new Size(16, 16);

      m_img_digitizer = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginDigitizeSvg, size);
      m_img_display_engine = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginDisplayEnginePng);
      m_img_display_pipeline = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginDisplayPipelineSvg, size);
      m_img_file_export = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginExportSvg, size);
      m_img_file_import = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginImportSvg, size);
      m_img_render = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginRenderSvg, size);
      m_img_utility = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PluginUtilitySvg, size);

      m_img_lock = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_LockSmallClosedSvg, size);
      m_img_rhp = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PlugInPropertiesSvg, size);
      m_img_prop_detail = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.PropDetailPng);
      m_img_checkmark = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.CheckmarkPng, size);
      m_filterico = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.FilterPng);
      m_img_commands = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.CommandsPng);
      m_img_document = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.FolderopenPng);

      m_img_plugin = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.RhpFile75pxPng);
    }
    
    /// <summary>
    /// Rebuilds the master list and the view from the host. Types Any and None are skipped. An
    /// empty name, or an entry whose lookup failed and returned an empty Name, is dropped. The view
    /// is sorted by name in the current direction with no filter. m_current_filter is not changed,
    /// so callers such as SetPluginFilter must apply the filter again.
    /// </summary>
    private void GetPlugins()
    {
      // Paths used by Package Manager-installed plugins.
      var pkgManagerPath = HostUtils.AutoInstallPlugInFolder(true);
      var pkgManagerCachePath = HostUtils.AutoInstallPlugInFolder(false);
      
      m_plugins.Clear();
      m_plugins.Filter = null;
      var pl_info_list = new List<PluginInformation>();

      foreach (PlugInType pluginType in Enum.GetValues(typeof(PlugInType)))
      {
        if (pluginType == PlugInType.Any)
        {
          continue;
        }

        if (pluginType == PlugInType.None)
        {
          continue;
        }

        var names = PlugIn.GetInstalledPlugInNames(pluginType, true, true);
        foreach (var name in names)
        {
          if (string.IsNullOrEmpty(name))
          {
            continue;
          }

          var item = GetPluginInfo(name, pluginType);
          if (item.Name == string.Empty)
          {
            continue;
          }

          // Tag plugins whose install location matches a known Package
          // Manager-managed path.
          if (item.Info.FileName.Contains(pkgManagerPath))
            item.IsPackageManagerPlugin = true;
          if (item.Info.FileName.Contains(pkgManagerCachePath))
            item.IsPackageManagerPlugin = true;

          pl_info_list.Add(item);
        }
      }

      m_plugin_information_list = pl_info_list;
      m_plugins = SortCollection(pl_info_list);
      m_plugins.Refresh();
      m_plugins.Filter = null;
      m_plugins.Refresh();
      m_grid.DataStore = m_plugins;
    }
    
    private static string YesNoString(bool value)
    {
      // Unloaded plug-ins show an empty Loaded cell rather than a "No".
      return value ? Rhino.UI.Localization.LocalizeString("Yes", 1560) : string.Empty;
    }

    private Icon PluginTypeIcon(PlugInType pluginType)
    {
      switch (pluginType)
      {
        case PlugInType.Digitizer:
          return m_img_digitizer;

        case PlugInType.DisplayEngine:
          return m_img_display_engine;

        case PlugInType.DisplayPipeline:
          return m_img_display_pipeline;

        case PlugInType.FileExport:
          return m_img_file_export;

        case PlugInType.FileImport:
          return m_img_file_import;

        case PlugInType.Render:
          return m_img_render;

        case PlugInType.Utility:
          return m_img_utility;

        // Any type without its own icon, including those not listed here, shows the utility icon.
        default:
          return m_img_utility;
      }
    }
    
    /// <summary>
    /// Builds one entry from host queries keyed by the Id resolved from the name. Any exception is
    /// logged and reported, and a blank PluginInformation is returned. Callers treat an entry with
    /// an empty Name as a failed lookup and skip it.
    /// </summary>
    private PluginInformation GetPluginInfo(string pluginName, PlugInType pluginType)
    {
      try
      {
        if (string.IsNullOrEmpty(pluginName))
          return new PluginInformation();

        var pinfo = new PluginInformation();

        var id = PlugIn.IdFromName(pluginName);

        PlugIn.PlugInExists(id, out var loaded, out var disabled);

        PlugIn.GetLoadProtection(id, out var load_protected);

        pinfo.Info = PlugIn.GetPlugInInfo(id);
        pinfo.Commands = PlugIn.GetEnglishCommandNames(id).ToList();
        // Sorted once here, so both the search and the commands dialog see the same alphabetical
        // order.
        pinfo.Commands.Sort();

        pinfo.Id = id;
        pinfo.Name = pluginName;
        pinfo.Type = pluginType;


        YesNoString(!load_protected);
        // Loaded comes from PlugInExists, while the Loaded column text comes from Info.IsLoaded.
        pinfo.Loaded = loaded;

        pinfo.LoadedString = YesNoString(pinfo.Info.IsLoaded);
        // Starts with the type icon, which is replaced below when the plug-in supplies its own
        // icon.
        pinfo.IconImage = PluginTypeIcon(pinfo.Type);
        pinfo.IconTypeImage = PluginTypeIcon(pinfo.Type);
        // Use the host window's logical pixel size so we grab an icon at the
        // native DPI.
        var scale = RhinoEtoApp.MainWindow?.LogicalPixelSize ?? 1f;
        // Size in device pixels. A logical pixel size of 1.5 gives Round(24) = 24, 1.25 gives 20,
        // and with no main window the scale is 1, giving 16.
        var iconSize = (int)Math.Round(16 * scale);
        var icon_img = pinfo.Info.Icon(new System.Drawing.Size(iconSize, iconSize));
        var icon_diag = icon_img != null ? icon_img.ToEto(true) : null;
        if (icon_diag != null) 
          pinfo.IconImage = icon_diag;
        
        // Enabled is the inverse of the disabled flag from PlugInExists; the load-protection value
        // read above does not affect it.
        pinfo.Enabled = !disabled;
        
        return pinfo;
      }
      catch (Exception ex)
      {
        HostUtils.DebugString("Exception caught during PluginManagerPage.GetPluginInfo()");
        HostUtils.ExceptionReport(ex);

        return new PluginInformation();
      }
    }
    /// <summary>
    /// Returns a new, unfiltered collection ordered by Name, ascending when the flag is false and
    /// descending when it is true. The input list is not reordered.
    /// </summary>
    private FilterCollection<PluginInformation> SortCollection(List<PluginInformation> collection)
    {
      var enumerable = collection.OrderBy(x => x.Name).ToList();
      if (m_sort_name_direction)
        enumerable = collection.OrderByDescending(x => x.Name).ToList();
      var new_collection = new FilterCollection<PluginInformation>();
      foreach (var item in enumerable)
        new_collection.Add(item);
      return new_collection;
    }
    /// <summary>
    /// OrderBy on a bool puts false first, so an ascending sort lists unloaded plug-ins before
    /// loaded ones.
    /// </summary>
    private FilterCollection<PluginInformation> SortByLoaded(List<PluginInformation> collection)
    {
      var enumerable = collection.OrderBy(x => x.Loaded).ToList();
      if (m_sort_loaded_direction)
        enumerable = collection.OrderByDescending(x => x.Loaded).ToList();
      var new_collection = new FilterCollection<PluginInformation>();
      foreach (var item in enumerable) 
        new_collection.Add(item);
      return new_collection;
    }
    private FilterCollection<PluginInformation> SortByEnabled(List<PluginInformation> collection)
    {
      // Same rule as the Loaded sort: ascending lists disabled plug-ins first, descending lists
      // enabled ones first.
      var enumerable = collection.OrderBy(x => x.Enabled).ToList();
      if (m_sort_enabled_direction)
        enumerable = collection.OrderByDescending(x => x.Enabled).ToList();
      var new_collection = new FilterCollection<PluginInformation>();
      foreach (var item in enumerable) 
        new_collection.Add(item);
      return new_collection;
    }

  }
}
