/*
 * Shows a modal, resizable dialog for choosing layouts to export, with a search box, a two-column
 * grid of layouts with check boxes and a separate-files option. The dialog and the grid share one
 * LayoutExportViewModel. The constructor builds the UI and asks the view model for the layout
 * list, and skips the dialog entirely when that fails. Once the modal closes, it asks the view
 * model to export and records the outcome in ExportResult. In the grid, clicks in the first column
 * change the check state of every selected row, and header clicks either toggle all checks or
 * toggle the name sort.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Forms;
using static Rhino.UI.Localization;

namespace Commands.Commands.Layouts
{
  class LayoutExportDialog : CommandDialog
  {
    LayoutExportViewModel m_view_model;

    public LayoutExportDialog(RhinoDoc doc)
    {
      m_view_model = new LayoutExportViewModel(doc);
      CreateUi();

      // When no layout list is obtained, the dialog is never shown and ExportResult becomes
      // Nothing rather than the Cancel default.
      if (!m_view_model.GetLayoutsList())
      {
        this.ExportResult = Result.Nothing;
        return;
      }

      // ShowModal blocks until the dialog closes, so the export call below runs only afterwards,
      // however the dialog was closed.
      ShowModal(RhinoEtoApp.MainWindow);

      this.ExportResult = m_view_model.OnExportLayouts() ? Result.Success : Result.Cancel;
    }

    /// <summary>
    /// Starts as Cancel, but the constructor overwrites it on both of its paths.
    /// </summary>
    public Result ExportResult { get; private set; } = Result.Cancel;

    public void CreateUi()
    {
      MinimumSize = new Size(300, 300);
      Resizable = true;
      Size = new Size(300, 500);
      Title = LocalizeString("Select layouts to export", 2842);

      var search_box = new SearchBox { PlaceholderText = LocalizeString("Search", 4377) };
      search_box.BindDataContext(c => c.Text, (LayoutExportViewModel m) => m.SearchString);

      var grid_view = new ExportLayoutGridView(m_view_model);

      var check_box = new CheckBox { Text = LocalizeString("Save each layout to a separate file", 4032) };
      check_box.BindDataContext(c => c.Checked, (LayoutExportViewModel m) => m.SeparateFiles);

      var layout = new TableLayout { Spacing = new Size(8, 8) };
      layout.Rows.Add(new TableRow(new TableCell(search_box)));
      layout.Rows.Add(new TableRow(new TableCell(grid_view, true)) { ScaleHeight = true });
      layout.Rows.Add(new TableRow(new TableCell(check_box)));

      // The bindings above have no source until this DataContext is set, so the search box and
      // check box read and write these view model properties.
      DataContext = m_view_model;

      DefaultButton.Click += (_, _) => m_view_model.OnOkButtonClicked();
      Content = layout;
    }
  }


  sealed class ExportLayoutGridView : GridView
  {
    readonly LayoutExportViewModel m_view_model;

    public ExportLayoutGridView(LayoutExportViewModel vm)
    {
      m_view_model = vm;

      DataContext = m_view_model;
      AllowMultipleSelection = true;
      GridLines = GridLines.Both;
      // Row height is the measured height of a sample string in the normal font, rounded up, plus
      // 4 pixels, and never below 20; for example, a height of 15.2 gives 16 + 4 = 20, and 18.5
      // gives 19 + 4 = 23.
      RowHeight = Math.Max(20, (int)Math.Ceiling(EtoFonts.NormalFont.MeasureString("Awjqt").Height) + 4);

      ShowHeader = true;
      Size = new Size(100, 100);
      DataStore = m_view_model.LayoutCollection;

      // Shows the item's CheckIcon image; check states change through mouse clicks and the header,
      // not by editing the cell.
      Columns.Add(
        new GridColumn
        {
          HeaderText = "+/-",
          HeaderToolTip = LocalizeString("Select or Deselect all", 4378),
          DataCell = new ImageViewCell("CheckIcon"),
          Editable = true,
          Sortable = true,
          Expand = false,
          AutoSize = true
        }
      );

      Columns.Add(
        new GridColumn
        {
          HeaderText = LocalizeString("Layout Name", 4379),
          HeaderToolTip = LocalizeString("Sort by layout name", 4380),
          DataCell = new TextBoxCell("LayoutName"),
          Editable = false,
          Sortable = true,
          Expand = true
        }
      );

      // notify ourselves when receiving the events
      MouseUp += (_, args) => PerformMouseClickArgs(args);
      ColumnHeaderClick += (_, args) => 
      {
        // toggle checked state for all
        if (args.Column.DisplayIndex == 0)
          ToggleAllCheckedFromHeader();
        // sort by layout name
        else if (args.Column.DisplayIndex == 1)
          ToggleSortByName();
      };
    }

    void ToggleAllCheckedFromHeader()
    {
      var collection = m_view_model.LayoutCollection;
      if (collection is null || collection.Count == 0)
        return;

      // if any are unchecked, all check - else, all uncheck
      var check_all = false;
      // Scans for the first unchecked item: for [checked, unchecked, checked], check_all becomes
      // true and every item ends up checked, while if all are already checked, all become
      // unchecked.
      for (var i = 0; i < collection.Count; i++)
      {
        if (collection[i].Checked)
          continue;

        check_all = true;
        break;
      }

      for (var i = 0; i < collection.Count; i++)
      {
        collection[i].Checked = check_all;
      }

      // Refresh makes the grid redraw the new check states.
      collection.Refresh();
    }

    void ToggleSortByName()
    {
      m_view_model.ToggleSortByName();
    }

    void PerformMouseClickArgs(MouseEventArgs args)
    {
      // only the primary mouse button toggles check states
      if ((args.Buttons & MouseButtons.Primary) == 0)
        return;

      var hitTest = GetCellAt(args.Location);

      // must be clicking within the check column
      if (hitTest?.Column?.DisplayIndex is not 0)
        return;


      // A row index of -1 is a hit on the header, whose clicks the ColumnHeaderClick handler
      // already handles.
      if (hitTest.RowIndex == -1) // header
        return;

      ModifyCheckStates(hitTest.RowIndex);
    }

    void ModifyCheckStates(int selectedRow)
    {
      // Exceptions are reported here rather than escaping the mouse event handler.
      try
      {
        // make sure the clicked row is part of the selection
        if (!SelectedRows.Contains(selectedRow))
          SelectRow(selectedRow);
        // If the selection is still empty after selecting the clicked row, there is nothing to
        // change.
        if (!SelectedRows.Any())
          return;

        // the clicked item decides the new check state for all selected rows
        var item = m_view_model.LayoutCollection.ElementAtOrDefault(selectedRow);

        if (item is null)
          return;

        // Every selected row gets the inverse of the clicked row's state; for example, clicking an
        // unchecked row with three rows selected checks all three, including any that were already
        // checked.
        var toggleValue = !item.Checked;

        this.SelectedRows.ToList().ForEach(idx => m_view_model.LayoutCollection[idx].Checked = toggleValue);

        m_view_model.LayoutCollection.Refresh();
      }
      catch (Exception e)
      {
        HostUtils.ExceptionReport(e);
      }
    }
  }
}
