using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.Resources;

namespace Commands.Commands.Layouts
{
  class LayoutTreeGridView : TreeGridView
  {
    // Hook into the set active view call in order to set this view active when we are in the middle of a set
    // active view call from context menu
    bool InSetActiveView { get; set; } = false;

    // Keep track of sort direction
    bool SortAscending { get; set; } = false;
    LayoutsPanelViewModel ViewModel { get; }

    bool IsMenuing { get; set; } = false;

    // In order to keep track of valid drag over operations we need to keep track of mouse down
    // and movements in the drag view
    bool IsDragging { get; set; } = false;
    TreeGridCell MouseDownCell { get; set; } = null;
    PointF? MouseDownPoint { get; set; } = null;
    PointF LastDragOverLocation = PointF.Empty;
    DragInfoHelper LastDragInfo = new DragInfoHelper();
    DragEffects LastDragEffects = DragEffects.Move;

    // Because there is no easy way to store the object identifier as a drag packet during
    // drag into the view we just add the identifier here
    static readonly string DragObjectType = typeof(LayoutTreeGridView).FullName;

    // We sometimes get spurious drag/drop move events. This helps us keep track of them
    // so that we don't get artifacts put into undo because of them.
    static readonly int DragThreshold = 3;

    public enum ColumnType
    {
      Name,
      PageNumber,
      PageSize,
      Description
    };

    public LayoutTreeGridView(LayoutsPanelViewModel viewModel)
    {
      ViewModel = viewModel;

      Create();
      LoadSettings();
    }

    void Create()
    {
      AllowColumnReordering = false;
      AllowDrop = true;
      AllowEmptySelection = true;
      AllowMultipleSelection = true;
      Border = BorderType.None;
      GridLines = GridLines.Horizontal;
      ShowHeader = true;
      Style = "forward-keypress-events"; // allows keydown events to pass to parent control

      this.BindDataContext(c => c.DataStore, (LayoutsPanelViewModel m) => m.LayoutItemCollection);
      this.BindDataContext(c => c.SelectedRows, (LayoutsPanelViewModel m) => m.SelectedPageView, DualBindingMode.TwoWay, Enumerable.Empty<int>());
      this.BindDataContext(c => c.SelectedItems, (LayoutsPanelViewModel m) => m.SelectedItems);

      ContextMenu = CreateContextMenu();

      AddColumns();
    }

    public void SetHooks(bool subscribe)
    {
      // Handlers are always removed first, so calling this repeatedly with true never subscribes
      // twice, and calling it with false fully detaches.
      RhinoView.SetActive -= OnSetActiveView;
      ViewModel.ReloadDataRequired -= OnReloadDataRequired;
      ViewModel.ReloadItemRequired -= OnReloadItemRequired;

      if (subscribe)
      {
        RhinoView.SetActive += OnSetActiveView;
        ViewModel.ReloadDataRequired += OnReloadDataRequired;
        ViewModel.ReloadItemRequired += OnReloadItemRequired;
      }
    }

    /// <summary>
    /// "D" formats the enum as its underlying number, so column IDs are "0" to "3" in declaration
    /// order; reordering ColumnType changes which column IsColumn matches.
    /// </summary>
    string ColumnId(ColumnType column) => column.ToString("D");

    bool IsColumn(GridColumn gridColumn, ColumnType column) => gridColumn != null && gridColumn.ID.Equals(ColumnId(column));

    void AddColumns()
    {
      if (ViewModel == null) return;

      // Name
      var column = new GridColumn
      {
        AutoSize = false,
        Editable = true,
        HeaderText = LayoutsPanelViewModel.NameColumnHeaderText,
        ID = ColumnId(ColumnType.Name),
        Sortable = false,
        Width = 80,
        DataCell = new ImageTextCell()
        {
          ImageBinding = Binding.Property<LayoutTreeGridItem, Image>(s => s.Icon),
          TextBinding = Binding.Property<LayoutTreeGridItem, string>(s => s.DisplayName)
        }
      };

      Columns.Add(column);

      // Page number
      column = new GridColumn
      {
        AutoSize = false,
        Editable = false,
        HeaderText = Localization.LocalizeString("No.", 2384),
        ID = ColumnId(ColumnType.PageNumber),
        Resizable = true,
        Sortable = false,
        Width = 30,
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property<LayoutTreeGridItem, string>(s => s.DisplayNumber)
        }
      };

      Columns.Add(column);

      // Size
      column = new GridColumn
      {
        AutoSize = false,
        Editable = false,
        HeaderText = LayoutsPanelViewModel.SizeColumnHeaderText,
        ID = ColumnId(ColumnType.PageSize),
        Resizable = true,
        Sortable = false,
        Width = 100,
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property<LayoutTreeGridItem, string>(s => s.DisplaySize)
        }
      };

      Columns.Add(column);

      // Description
      column = new GridColumn
      {
        AutoSize = false,
        Editable = true,
        HeaderText = LayoutsPanelViewModel.DescriptionColumnHeaderText,
        ID = ColumnId(ColumnType.Description),
        Resizable = true,
        Sortable = false,
        Width = 80,
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property<LayoutTreeGridItem, string>(s => s.DisplayDescription)
        }
      };

      Columns.Add(column);
    }

    enum SettingsKeys
    {
      Order,
      Width,
      Visible
    };

    void LoadSettings()
    {
      try
      {
        var settings = PersistentSettings.RhinoAppSettings.AddChild("LayoutsPanel");

        if (settings == null) return;

        settings.HiddenFromUserInterface = true;

        if (settings.TryGetStringList(SettingsKeys.Width.ToString(), out var s1))
        {
          // A non-numeric stored entry makes int.Parse throw; the catch below then leaves every
          // column at its coded width.
          var w = s1.Select(int.Parse).ToArray();

          // Check if colum settings actually corresponds to number of columns we have. If it
          // doesn't then there is an incompatibilty between versions so just default to
          // layout defined in code.
          if (w != null && w.Length == Columns.Count)
          {
            // Widths are applied by position, so the stored list must follow the order in which
            // AddColumns adds columns.
            for (int i = 0; i < w.Length; i++)
              Columns[i].Width = w[i];
          }
        }
      }
      catch { }
    }

    // Save column settings.
    public void SaveSettings()
    {
      try
      {
        var settings = PersistentSettings.RhinoAppSettings.AddChild("LayoutsPanel");

        if (settings == null) return;

        settings.HiddenFromUserInterface = true;

        // Widths are saved in column order, for example "80", "30", "100", "80" for the defaults,
        // which is the order LoadSettings reads back.
        var w1 = Columns.Select(x => x.Width.ToString()).ToArray();

        settings.SetStringList(SettingsKeys.Width.ToString(), w1);
      }
      catch { }
    }

    void SetActiveView()
    {
      // The flag stays set only for the duration of SetActivePageView, so OnSetActiveView takes
      // focus back only for activations started here.
      InSetActiveView = true;

      ViewModel?.SetActivePageView();

      InSetActiveView = false;
    }

    // By the time this call arrives the view has resolved to another so we need to set focus back
    // to this view again. Only do this if we started the call from the context menu from here.
    void OnSetActiveView(object sender, ViewEventArgs args)
    {
      if (InSetActiveView) Focus();
    }

    void OnReloadDataRequired(LayoutsPanelViewModel.ReloadDataEventArgs args) => ReloadData();

    void OnReloadItemRequired(LayoutsPanelViewModel.ReloadItemEventArgs args)
    {
      if (args.Item != null)
        ReloadItem(args.Item, args.ReloadChildren);
    }

    ContextMenu CreateContextMenu()
    {
      // Commit any edits in-progress so that we can show the correct context menu options
      CommitEdit();
      // The menu is built once in Create, so the handlers below capture this view model; a later
      // ViewModel would not be seen, but ViewModel is get-only.
      var vm = ViewModel;
      // With no view model no menu is created and ContextMenu stays null.
      if (vm is null)
        return null;

      var contextMenu = new ContextMenu();

      var setActiveLayoutButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.SetCurrentMenu };
      setActiveLayoutButton.Click += (sender, e) =>
      {
        if (IsEditing)
          CommitEdit();

        SetActiveView();
      };

      var createLayoutButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.CreateMenu };
      createLayoutButton.Click += (sender, e) =>
      {
        // Model actions are deferred with AsyncInvoke so they run after the menu has closed and
        // the click has finished.
        Application.Instance.AsyncInvoke(() => vm.CreateNewPageView());
      };

      var copyLayoutButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.CopyMenu };
      copyLayoutButton.Click += (sender, e) =>
      {
        Application.Instance.AsyncInvoke(() => vm.CopyPageLayout());
      };

      var deleteButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.DeleteMenu };
      deleteButton.Click += (sender, e) =>
      {
        Application.Instance.AsyncInvoke(() => vm.DeleteLayoutItems());
      };

      var renameButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.RenameMenu };
      renameButton.Click += (sender, e) =>
      {
        Focus();
        // With no selected row FirstOrDefault gives 0, so the first row is edited; column 0 is the
        // Name column.
        BeginEdit(SelectedRows.FirstOrDefault(), 0);
      };

      var newDetailButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.NewDetailMenu };
      newDetailButton.Click += (sender, e) =>
      {
        Application.Instance.AsyncInvoke(() => vm.CreateNewDetail());
      };

      var printButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.PrintMenu };
      printButton.Click += (sender, args) =>
      {
        Application.Instance.AsyncInvoke(() => vm.PrintPageViews());
      };

      var propertiesButton = new ButtonMenuItem { Text = LayoutsPanelViewModel.PropertiesMenu };
      propertiesButton.Click += (sender, e) =>
      {
        Application.Instance.AsyncInvoke(() => vm.ChangePageViewProperties());
      };

      contextMenu.Items.Add(setActiveLayoutButton);
      contextMenu.Items.AddSeparator();
      contextMenu.Items.Add(createLayoutButton);
      contextMenu.Items.Add(copyLayoutButton);
      contextMenu.Items.Add(deleteButton);
      contextMenu.Items.Add(renameButton);
      contextMenu.Items.AddSeparator();
      contextMenu.Items.Add(newDetailButton);
      contextMenu.Items.AddSeparator();
      contextMenu.Items.Add(printButton);
      contextMenu.Items.Add(propertiesButton);

      // Enabled states are read from the view model each time the menu opens, so they reflect the
      // selection at that moment.
      contextMenu.Opening += (sender, e) =>
      {
        // Enable items according to the current selection
        setActiveLayoutButton.Enabled = vm.OnePageItemSelected;
        copyLayoutButton.Enabled = vm.OnePageItemSelected;
        deleteButton.Enabled = vm.DeletedEnabled;
        renameButton.Enabled = vm.RenameEnabled;
        newDetailButton.Enabled = vm.PageViewIsActiveView;
        propertiesButton.Enabled = vm.OnePageItemSelected;

        // While the menu is open, OnCellEditing cancels any edit that starts.
        IsMenuing = true;
      };

      contextMenu.Closing += (sender, e) => { IsMenuing = false; };
      
      return contextMenu;
    }

    protected override void OnCellFormatting(GridCellFormatEventArgs args)
    {
      base.OnCellFormatting(args);

      // Attempt to highlight current active page layout
      if (args.Item is PageItem item)
      {
        // Only page rows are restyled; group rows keep the default font. macOS uses the small font
        // sizes.
        if (HostUtils.RunningOnOSX)
          args.Font = item.IsActiveLayout ? EtoFonts.SmallBoldFont : EtoFonts.SmallFont;
        else
          args.Font = item.IsActiveLayout ? EtoFonts.NormalBoldFont : EtoFonts.NormalFont;
      }
    }

    protected override void OnExpanded(TreeGridViewItemEventArgs args)
    {
      // Commit before the tree changes so the edited row does not move under the editor.
      if (IsEditing) CommitEdit();

      base.OnExpanded(args);

      // Hack: call to expand all groups if user uses shift to expand. 
      // WPF don't have method to expand all if we used shift :(
      if (Keyboard.Modifiers.HasFlag(Keys.Shift))
      {
        // With Shift held every group is expanded, not only the clicked one.
        ViewModel?.ChangePageGroupExpanded(true, true);
      }
      else if (args.Item is GroupItem pageGroup)
      {
        ViewModel?.ChangePageGroupExpanded(pageGroup, true);
      }
    }

    protected override void OnCollapsed(TreeGridViewItemEventArgs args)
    {
      if (IsEditing) CommitEdit();

      base.OnCollapsed(args);

      // Hack: call to collapse all groups if user uses shift to collapse. 
      // WPF don't have method to collapse all if we used shift :(
      if (Keyboard.Modifiers.HasFlag(Keys.Shift))
      {
        // With Shift held every group is collapsed, not only the clicked one.
        ViewModel?.ChangePageGroupExpanded(false, true);
      }

      else if (args.Item is GroupItem pageGroup)
      {
        ViewModel?.ChangePageGroupExpanded(pageGroup, false);
      }
    }

    protected override void OnCellEditing(GridViewCellEventArgs args)
    {
      base.OnCellEditing(args);

      // Cancel editing if we were just holding down the modifiers waiting to select 
      // or if we are editing file system group because that cannot be changed
      if (IsMenuing || args.Item is SystemGroupItem)
        CancelEdit();
    }

    // Change cell value if it has been modified
    protected override void OnCellEdited(GridViewCellEventArgs args)
    {
      base.OnCellEdited(args);

      var vm = ViewModel;

      // vm is a local copy of ViewModel, which is get-only, so both references name the same
      // object.
      if (ViewModel != null)
      {
        if (args.Item is PageItem page)
        {
          // Only Name and Description are editable columns, so edits to any other column are
          // ignored.
          if (IsColumn(args.GridColumn, ColumnType.Name))
            vm.ChangePageViewName(page);

          else if (IsColumn(args.GridColumn, ColumnType.Description))
            vm.ChangePageViewDescription(page);
        }

        else if (args.Item is GroupItem group)
        {
          if (IsColumn(args.GridColumn, ColumnType.Name))
            vm.ChangePageGroupName(group);

          else if (IsColumn(args.GridColumn, ColumnType.Description))
            vm.ChangePageGroupDescription(group);
        }
      }
    }

    // We don't let the drag & drop take place on currently editing cells
    bool IsMouseOnEditingCell(TreeGridCell cell)
    {
      bool result = false;

      if (IsEditing && cell != null)
      {
        var column = cell.Column;

        // Don't drag when any textbox cell is being edited
        if (column != null && cell.Type == GridCellType.Data &&
          (IsColumn(column, ColumnType.Name) ||
          IsColumn(column, ColumnType.Description)) &&
          cell.Item == SelectedItem)
        {
          result = true;
        }
      }

      return result;
    }

    bool IsMouseOverNameColumn(MouseEventArgs args)
    {
      bool result = false;

      if (args != null)
      {
        // Can't drag from header column
        var cell = GetCellAt(args.Location);

        if (cell != null)
        {
          var column = cell.Column;

          // Drags may start only from a data cell in the Name column; header cells and other
          // columns are excluded.
          if (column != null && cell.Type == GridCellType.Data && IsColumn(column, ColumnType.Name))
          {
            result = true;
          }
        }
      }

      return result;
    }

    protected override void OnMouseDoubleClick(MouseEventArgs args)
    {
      base.OnMouseDoubleClick(args);
      var cell = GetCellAt(args.Location);

      // Only if double click cells with a page in it don't allow editing
      if (!(cell != null && cell.Type == GridCellType.Data && cell.Item is PageItem page && args.Buttons == MouseButtons.Primary))
        return;

      // If a cell is already being edited, we need to forgo the double click because we could
      // be in an editing operation.
      if (IsEditing)
      {
        // But if the user double clicks right over the editing cell we don't want an infinite recursion
        // of mouse double clicks caused by the events firing in the commit of the editing.
        if (IsMouseOnEditingCell(cell))
        {
          return;
        }

        CommitEdit();
        // Because we can address change our selection due to double click. A better solution would be to
        // do this update 100ms in the future.
        SelectedItem = page;
      }

      // We want to tell tree we have already handled so nothing else is handled, otherwise double click will expand item
      args.Handled = true;

      ViewModel?.SetActivePageView(page);
    }

    // Track which cell was mouse down for later
    protected override void OnMouseDown(MouseEventArgs args)
    {
      // Cleared before the base call so a click outside any cell leaves no stale cell to start a
      // drag from.
      MouseDownCell = null;

      base.OnMouseDown(args);

      var cell = GetCellAt(args.Location);

      if (cell == null) return;

      MouseDownCell = cell;

      var column = cell.Column;
      if (column == null) return;

      // If we are editing
      if (IsEditing)
      {
        // But if the user double clicks right over the editing cell we don't want an infinite recursion
        // of mouse double clicks caused by the events firing in the commit of the editing.
        if (IsMouseOnEditingCell(cell))
        {
          return;
        }

        CommitEdit();
        // Because we can address change our selection due to double click. A better solution would be to
        // do this update 100ms in the future.
        if (cell.Item is LayoutTreeGridItem gridItem)
          SelectedItem = gridItem;
      }

      // Select the item under the mouse before bringing up the context menu so the currently
      // selected item can change
      if (args.Buttons == MouseButtons.Alternate)
      {
        var targetCell = GetCellAt(args.Location);
        // targetCell is looked up at the same point as cell, which was already checked as non-null
        // above.
        if (targetCell.Type == GridCellType.Data && targetCell.Item is PageItem page)
        {
          var currentlySelected = false;

          // Don't change the selction if already selected
          foreach (var item in SelectedItems)
          {
            if (item == page)
            {
              currentlySelected = true;
              break;
            }
          }

          // Only if not currently selected and opening a context menu do we need to select the
          // page right under the cursor.
          if (!currentlySelected)
          {
            var vm = ViewModel;
            if (vm != null)
            {
              // If ctrl add functionality
              if ((args.Modifiers & Keys.Control) != 0)
              {
                // selItems is built but never assigned; the selection applied is the view model's
                // SelectedPageView.
                var selItems = SelectedItems.ToList();
                selItems.Add(page);

                SelectedRows = vm.SelectedPageView;
              }

              // If shift add range functionality
              else if ((args.Modifiers & Keys.Shift) != 0)
              {
                var selItems = SelectedItems.ToList();
                selItems.Add(page);

                var rows = vm.SelectedPageView.ToList();
                SelectedItem = page;
                rows.Add(SelectedRow);
                var sel = new List<int>();
                // Selects every row from the lowest to the highest selected index, for example
                // rows 2 to 5 when 2 and 5 are selected. The clicked row is always part of the range.
                for (int i = rows.Min(); i <= rows.Max(); i++)
                  sel.Add(i);

                SelectedRows = sel;
              }
              else
              {
                SelectedItem = page;
              }
            }
          }
        }
      }

      // A requirement of drag is that the user tries to drag AFTER we register
      // the mouse down in this grid cell.
      ResetDragHelpers();

      // We need the mouse down point so that we can work a threshold
      // around a click to determine if this is considered a drag or just
      // a high speed click.
      MouseDownPoint = args.Location;
    }

    // Called when the mouse moves inside the view
    protected override void OnMouseMove(MouseEventArgs args)
    {
      // We don't want to drag items while a label is being edited. Label editing and dragging does not
      // work well with the control.
      if (IsEditing || IsDragging) return;

      base.OnMouseMove(args);
      // Sanity check
      if (MouseDownCell == null || MouseDownCell.Type != GridCellType.Data) return;

      args.Handled = true;

      // If we have a high enough motion with the mouse button depressed and a valid
      // item under the mouse then we can get started.
      if (!IsDragging &&
        args.Buttons == MouseButtons.Primary &&
        IsMouseOverNameColumn(args) &&
        MouseDownPoint.HasValue &&
        MouseDownPoint.Value.Distance(args.Location) >= DragThreshold)
      {
        var cell = GetCellAt(args.Location);

        if (cell.Item != null)
        {
          var vm = ViewModel;
          if (vm != null)
          {
            // Set the selected items and selected item first 
            vm.SetSelectedItem(SelectedItem);
            vm.SetSelectedItems(SelectedItems);

            // Are the selected items something that can be dragged?
            if (vm.CanDragSelectedItems())
            {
              // Set before DoDragDrop so mouse moves arriving during the drag do not start a
              // second one.
              IsDragging = true;

              // We don't need to give the item to Drag Drop we already have a reference to it
              this.DoDragDrop(CreateDragDropData(), DragEffects.Copy | DragEffects.Move);
            }
          }
        }
      }
    }

    protected override void OnMouseUp(MouseEventArgs args)
    {
      base.OnMouseUp(args);

      // Call from set active view context menu internally, set focus, now that we give back focus to tree
      if (InSetActiveView)
      {
        // Clearing the flag here is needed because SetActiveView sets it again only for the length
        // of its own call.
        InSetActiveView = false;
        SetActiveView();
        args.Handled = true;
      }

      // If we are editing just push the mouse event through
      if (IsEditing) return;

      var cell = GetCellAt(args.Location);

      if (cell == null) return;

      // Clear internal state
      ResetDragHelpers();

      // Only if the renturned cell is the same we had mouse down for do we do something.
      var mouseDownSameAsMouseUpCell =
        MouseDownCell != null &&
        MouseDownCell.Item == cell.Item &&
        MouseDownCell.Type == cell.Type &&
        MouseDownCell.ColumnIndex == cell.ColumnIndex;

      MouseDownCell = null;

      if (!mouseDownSameAsMouseUpCell)
        return;

      if (cell.Type == GridCellType.ColumnHeader)
      {
        CommitEdit();
      }
      else
      {
        var vm = ViewModel;
        if (vm == null) return;

        vm.SetSelectedItem(cell.Item);
        vm.SetSelectedItems(SelectedItems);
      }
    }

    protected override void OnCellClick(GridCellMouseEventArgs args)
    {
      base.OnCellClick(args);
    }

    DataObject CreateDragDropData()
    {
      var dd = new DataObject();
      // The payload only marks the drag as coming from this grid; the dragged items come from the
      // view model's selection.
      dd.SetString(DragObjectType, DragObjectType);
      return dd;
    }

    void ResetDragHelpers()
    {
      IsDragging = false;
      MouseDownPoint = null;

      LastDragOverLocation = PointF.Empty;
      LastDragInfo = new DragInfoHelper();
      LastDragEffects = DragEffects.Move;
    }

    protected override void OnDragEnter(DragEventArgs args)
    {
      base.OnDragEnter(args);

      // Only accept drags that carry our own drag data
      if (!args.Data.Contains(DragObjectType))
      {
        args.Effects = DragEffects.None;
        if (args.SupportsDropDescription)
          args.SetDropDescription(null, null);
      }
    }

    protected override void OnDragOver(DragEventArgs args)
    {
      base.OnDragOver(args);

      if (!args.Data.Contains(DragObjectType))
      {
        args.Effects = DragEffects.None;
        if (args.SupportsDropDescription)
          args.SetDropDescription(null, null);
      }

      else if (LastDragOverLocation == args.Location)
      {
        args.Effects = LastDragEffects;
      }

      else
      {
        var di = GetDragInfo(args);

        LastDragOverLocation = args.Location;

        // When the drag info matches the last position, the previous effect is kept, which avoids
        // repeated model queries while moving inside the same target.
        if (di == null || LastDragInfo.CompareTo(di))
        {
          args.Effects = LastDragEffects;
        }
        else
        {
          LastDragInfo = (DragInfoHelper)di;

          if (args.Data.Contains(DragObjectType))
          {
            var vm = ViewModel;
            bool copyItems = Keyboard.Modifiers.HasFlag(Keys.Control);
            var result = vm.CanDropSelectedItems(di, copyItems, out string formatDesc);

            // Only if we really are drop capable do we create the formatted object to send back to the control
            // so that it can determine where on the grid we are currently pointing and it's modified effect state.
            if (result.HasFlag(DragEffects.Move) || result.HasFlag(DragEffects.Copy))
            {
              args.Effects = LastDragEffects = result;
              if (args.SupportsDropDescription)
                args.SetDropDescription(formatDesc, null);
              return;
            }
          }

          // Anything that is neither Move nor Copy is shown as no drop.
          args.Effects = LastDragEffects = DragEffects.None;
          if (args.SupportsDropDescription)
            args.SetDropDescription(null, null);
        }
      }
    }

    protected override void OnDragLeave(DragEventArgs args)
    {
      base.OnDragLeave(args);

      // We only want to indicate drag operations, but a mouse down click gets
      // a MouseDown, DragLeave, MouseUp notification so remove in that case 
      // too.
      MouseDownCell = null;
    }

    protected override void OnDragDrop(DragEventArgs args)
    {
      base.OnDragDrop(args);

      try
      {
        // Errors during the drop are swallowed so a failed drop does not leave the control
        // mid-drag.
        var di = GetDragInfo(args);

        if (di != null)
        {
          // Can only handle drops of things we are dragging
          if (args.Data.Contains(DragObjectType))
          {
            bool copyItems = Keyboard.Modifiers.HasFlag(Keys.Control);
            var vm = ViewModel;

            vm?.DropSelectedItems(di, copyItems);
          }
        }

        // We need to clear this because the drag will have set it but there will be no due to mouse up
        // after the drag operation is complete.
        MouseDownCell = null;
      }
      catch
      { }

      // Focus is taken back because the drop can move focus to the model's action.
      Focus();
    }

    protected override void OnDragEnd(DragEventArgs args)
    {
      base.OnDragEnd(args);

      ResetDragHelpers();

      // We need to clear this because the drag will have set it but there will be no due to mouse up
      // after the drag operation is complete.
      MouseDownCell = null;
    }

    protected override void OnKeyDown(KeyEventArgs args)
    {
      // check if he user is editing, but he pressed tab or insert on a group to bypass grid editing
      // Then create a new item and bring grid into edit mode
      if (IsEditing)
      {
        // Tab or Insert while editing a group commits the edit, creates a new page group there and
        // starts editing its name.
        if ((args.IsKeyDown(Keys.Tab) || args.IsKeyDown(Keys.Insert)) && SelectedItem is GroupItem item)
        {
          args.Handled = true;
          CommitEdit();

          if (ViewModel != null)
          {
            int index = ViewModel.CreateNewPageViewGroup(item.PageGroup);

            // A negative index means no group was created, so no edit is begun.
            if (index >= 0)
            {
              this.Focus();
              BeginEdit(index, 0);
            }
          }
        }
        else if (args.IsKeyDown(Keys.Escape) ||
                 args.IsKeyDown(Keys.Up) ||
                 args.IsKeyDown(Keys.Down))
        {
          // Let the key through and drop the edit without committing it in our view model
          args.Handled = false;
          CancelEdit();
        }
        else
        {
          base.OnKeyDown(args);
        }
      }
      // User didn't press key to modify text in the grid, so handle key normally
      else
      {
        if (ViewModel != null)
        {
          // Swallow enter on Windows
          if (HostUtils.RunningOnWindows && args.IsKeyDown(Keys.Enter))
          {
            args.Handled = true;
            return;
          }

          // Allow minus keys to collapse groups
          if (args.IsKeyDown(Keys.Minus) || args.IsKeyDown(Keys.Subtract))
          {
            args.Handled = true;

            // Because we're modifying a child attribute of this view, we must put the model into
            // the proper state before changing something of its child view model which is
            // used to back the enabled state of controls which in turn may cause this
            // code to not function.
            ViewModel.SetSelectedItem(SelectedItem);
            ViewModel.SetSelectedItems(SelectedItems);
            // Shift together with minus collapses every group, otherwise only the selected ones.
            ViewModel.ChangePageGroupExpanded(false, args.IsKeyDown(Keys.Shift));

            // Hand focus back to the control since command may have grabbed it before running
            Focus();
            return;
          }

          // Allow plus keys to expand groups
          if (args.IsKeyDown(Keys.Equal, Keys.Shift) || args.IsKeyDown(Keys.Add))
          {
            args.Handled = true;

            // Because we're modifying a child attribute of this view, we must put the model into
            // the proper state before changing something of its child view model which is
            // used to back the enabled state of controls which in turn may cause this
            // code to not function.
            ViewModel.SetSelectedItem(SelectedItem);
            ViewModel.SetSelectedItems(SelectedItems);
            ViewModel.ChangePageGroupExpanded(true, args.IsKeyDown(Keys.Shift));

            // Hand focus back to the control since command may have grabbed it before running
            Focus();
            return;
          }
          // Hook the situation when the user presses F1, so we can show the layouts panel help file.
          if (args.IsKeyDown(Keys.F1))
          {
            args.Handled = true;
            RhinoHelp.Show("commands/layouts.htm");
            return;
          }

          // Hook F2 when an item is selected so that we can help the user edit it
          if (args.IsKeyDown(Keys.F2))
          {
            args.Handled = true;
            var selectedItem = SelectedRow;

            // SelectedRow is negative when nothing is selected, so F2 does nothing then.
            if (selectedItem >= 0)
            {
              Focus();
              BeginEdit(selectedItem, 0);
            }
          }
          // Hook F5 to refill the collection
          else if (args.IsKeyDown(Keys.F5))
          {
            args.Handled = true;
            ViewModel?.FillCollection();
          }

          // See if the user pressed Home, then select first row
          else if (args.IsKeyDown(Keys.Home))
          {
            // Got 'home' key, so select first row
            args.Handled = true;

            this.Focus();
            this.UnselectAll();
            // Home selects row 0 even when the list is empty; no row count is checked.
            this.SelectRow(0);
            ScrollToRow(0);
          }
          // See if the user pressed End, then select last row
          else if (args.IsKeyDown(Keys.End))
          {
            // Got 'end' key, so select last row
            args.Handled = true;

            var rowCount = ViewModel.LayoutItemCollection.RowCount;

            // End is ignored on an empty list; the catch guards against the row count and the grid
            // disagreeing.
            if (rowCount > 0)
            {
              Focus();
              this.UnselectAll();

              try
              {
                this.SelectRow(rowCount - 1);
                ScrollToRow(rowCount - 1);
              }
              catch { }
            }
          }
        }

        // base.OnKeyDown must be applied in order for the grid to pass the key to the 
        // context menu which then controls key combinations for view functions.
        base.OnKeyDown(args);
      }
    }

    protected override void OnColumnHeaderClick(GridColumnEventArgs args)
    {
      base.OnColumnHeaderClick(args);
    }
  }
}
