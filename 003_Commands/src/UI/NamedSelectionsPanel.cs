/*
 * Shows a document's named selections in a two-column tree grid, with a Save/Delete/Help button
 * strip and a search box above it. The grid's data store is bound to the view model's
 * TreeGridCollection through FilteredCollection, and RefreshDataStore reapplies that filter
 * whenever the search text, the collection contents or the sort order change. Collection changes
 * that arrive while the view model reports drawing disabled only mark the grid dirty. When drawing
 * is re-enabled for the same document, the selections are saved and the grid is refreshed. The
 * mouse-down, move, up and cell-click handlers share fields that tell a click, which copies the
 * grid selection into the view model, from a drag that reorders top-level rows. A column header
 * click swaps in a sorted copy of the collection and moves the CollectionChanged subscription onto
 * it.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Controls;
using Commands.ViewModels;
using System.Runtime.CompilerServices;
using Rhino.Runtime;
using static Rhino.UI.Localization;

namespace Commands.UI
{
  /// <summary>
  /// This attribute supplies the identifier that PanelId returns.
  /// </summary>
  [System.Runtime.InteropServices.Guid("679AF970-96D0-4C3A-831D-B4FF878E2884")]
  public class NamedSelectionsPanel : Panel, IPanel, IHelp
  {
    /// <summary>
    /// The drag format key, and also its payload; the drag handlers accept only data that carries
    /// this format.
    /// </summary>
    private static readonly String GDragType = typeof(NamedSelectionsPanel).FullName;
    /// <summary>
    /// The pointer must travel at least this many pixels before a press becomes a drag: 3 on macOS,
    /// 4 elsewhere.
    /// </summary>
    private readonly static int GDragOffset = HostUtils.RunningOnOSX ? 3 : 4;

    /// <summary>
    /// Set while SizeSelectionColumn writes a width, so a nested call made during that write
    /// returns at once.
    /// </summary>
    private bool m_sizing_selection_column;
    /// <summary>
    /// Set when the collection changed while drawing was disabled, and cleared once the data store
    /// has been rebuilt.
    /// </summary>
    private bool m_tree_grid_dirty;
    /// <summary>
    /// Set by CellClick and consumed by MouseUp, so MouseUp acts only when the press landed on a
    /// cell.
    /// </summary>
    private bool m_cell_clicked;
    /// <summary>
    /// The press location on a selected top-level item; while it is null, MouseMove never starts a
    /// drag.
    /// </summary>
    private PointF? m_mousedown_point;
    private bool m_is_dragging;
    /// <summary>
    /// Both sort flags start false, so the first header click sorts ascending and each later click
    /// flips the direction.
    /// </summary>
    private bool m_sort_descending;
    private bool m_sort_count_descending;

    /// <summary>
    /// This initial instance is replaced in ConstructTreeGridView.
    /// </summary>
    private TreeGridView m_tree_grid_view = new TreeGridView();
    public string HelpUrl => "commands/namedselections.htm";

    /// <summary>
    /// The trimmed search text; an empty string turns filtering off.
    /// </summary>
    private string m_filter_text = string.Empty;

    public NamedSelectionsPanel(uint documentSerial)
    {
      // Asks the document's runtime data for the view model stored under its type, creating one
      // through the factory if none exists. If the serial resolves to no document, a new view
      // model is made that is not stored anywhere.
      this.ViewModel = RhinoDoc.FromRuntimeSerialNumber(documentSerial)?.RuntimeData
        .GetValue(typeof(NamedSelectionsViewModel), _ => new NamedSelectionsViewModel(documentSerial))
        as NamedSelectionsViewModel ?? new NamedSelectionsViewModel(documentSerial);
      base.DataContext = this.ViewModel;

      // ConstructUi must run after ViewModel is set, because building the grid binds to
      // TreeGridCollection and subscribes to its events.
      ConstructUi();

      ViewModel?.WatchDocumentObjects(true);

      // The startup event runs only when the panel is created while a command is running.
      if (Rhino.Commands.Command.InCommand())
      {
        ViewModel?.RunStartupEvent();
      }
    }

    NamedSelectionsViewModel ViewModel { get; set; }

    public static Guid PanelId => typeof(NamedSelectionsPanel).GUID;

    private ControlGridLayout ImageButtonStrip()
    {
      var saveButton = new ImageButton(Rhino.Resources.ResourceIds.Tabs_TabNamedSelectionsSvg, LocalizeString("Save Selection", 2067))
      {
        UseOverlayIcon = true,
      };
      // Save passes a null name, interactive run mode and this panel to the view model.
      saveButton.Click += (_, _) => ViewModel?.CreateNamedSectionButtonClick(null, RunMode.Interactive, true, this);

      var deleteButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, LocalizeString("Delete", 1305));
      deleteButton.Click += (_, _) => ViewModel?.DeleteNamedSelectionButtonClick();

      var helpButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, LocalizeString("Help", 3197));
      helpButton.Click += (_, _) => RhinoHelp.Show(HelpUrl);

      var buttonStrip = new TopRowButtonLayout
      {
        ItemPadding = Padding.Empty,
      };
      buttonStrip.Items.Add(saveButton);
      buttonStrip.Items.Add(deleteButton);
      buttonStrip.Items.Add(helpButton);

      return buttonStrip;
    }

    private bool IsFiltered
    {
      get => !string.IsNullOrEmpty(m_filter_text);
    }

    private SearchBox ConstructSearchBox()
    {
      var search_box = new SearchBox
      {
        PlaceholderText = LocalizeString("Search", 1387),
      };
      search_box.TextChanged += (_, _) =>
      {
        // A null text counts as empty, and surrounding spaces are dropped, so "  wall " filters as
        // "wall".
        m_filter_text = search_box.Text?.Trim() ?? string.Empty;
        RefreshDataStore();
      };
      return search_box;
    }

    private TreeGridItemCollection FilteredCollection(TreeGridItemCollection items)
    {
      // Keep the top-level rows whose own name, or the name of any of their children,
      // matches the filter. The result is a copy used for display only.
      if (items == null || !IsFiltered)
      {
        // Without a filter, the live collection itself is returned, so the grid shows its changes
        // directly.
        return items;
      }
      // Only top-level rows are tested; children stay attached to their parent. For the filter
      // "door", a parent named "Doors" is kept, and so is a parent "Misc" whose child is named
      // "Front door".
      return new TreeGridItemCollection(
        items.OfType<NsGridItem>()
             .Where(i => NameMatchesFilter(i) || i.Children.OfType<NsGridItem>().Any(NameMatchesFilter)));
    }

    private bool NameMatchesFilter(NsGridItem item)
    {
      var name = item.NamedSelection;
      // The match is a case-insensitive substring test. A null NamedSelection or a null Name
      // yields false, because a null compared with >= 0 is false.
      return name != null && name.Name?.IndexOf(m_filter_text, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    private void RefreshDataStore()
    {
      // Assigning DataStore directly overrides the bound value until the binding fires again.
      m_tree_grid_view.DataStore = FilteredCollection(ViewModel.TreeGridCollection);
    }

    private TreeGridView ConstructTreeGridView()
    {
      this.m_tree_grid_view = new TreeGridView
      {
        AllowMultipleSelection = true,
        AllowDrop = true,
      };

      // Whenever the view model raises a change for TreeGridCollection, the binding passes the new
      // collection through FilteredCollection, so a replaced collection (as after sorting) reaches
      // the grid already filtered.
      m_tree_grid_view.Bind(c => c.DataStore, ViewModel,
        Binding.Property((NamedSelectionsViewModel m) => m.TreeGridCollection).Convert<ITreeGridStore<ITreeGridItem>>(FilteredCollection));

      m_tree_grid_view.Columns.Add(new GridColumn()
      {
        DataCell = new ImageTextCell
        {
          ImageBinding = Binding.Property<NsGridItem, Image>(i => i.Bitmap),
          TextBinding = Binding.Property<NsGridItem, string>(r => r.NamedSelection.Name)
        },
        HeaderText = LocalizeString("Selection", 2068),
        ID = "name",
        Sortable = true,
        Width = 100,
      });
      // The count column has a fixed width and cannot be resized, so SizeSelectionColumn subtracts
      // it from the viewport width.
      m_tree_grid_view.Columns.Add(new GridColumn()
      {
        DataCell = new TextBoxCell
        {
          Binding = Binding.Property<NsGridItem, string>(r => r.NamedSelection.ItemCount.ToString()),
          TextAlignment = TextAlignment.Center,
        },
        Editable = false,
        HeaderText = LocalizeString("Items", 2069),
        Resizable = false,
        ID = "count",
        Sortable = true,
        Width = 50,
      });

      m_tree_grid_view.ColumnHeaderClick += Tree_grid_view_ColumnHeaderClick;
      m_tree_grid_view.DragEnter += M_tree_grid_view_DragEnter;
      m_tree_grid_view.DragOver += M_tree_grid_view_DragOver;
      m_tree_grid_view.DragDrop += M_tree_grid_view_DragDrop;
      m_tree_grid_view.MouseDown += M_tree_grid_view_MouseDown;
      m_tree_grid_view.MouseUp += M_tree_grid_view_MouseUp;
      m_tree_grid_view.MouseMove += M_tree_grid_view_MouseMove;
      m_tree_grid_view.CellClick += M_tree_grid_view_CellClick;
      m_tree_grid_view.DisableHorizontalScrollbar();

      // Keep the selection column filling the panel width. A fixed column width overshoots the
      // grid viewport (which excludes the scrollbar lane), making the WPF ScrollViewer show a
      // spurious horizontal scrollbar, so the column is sized to the viewport directly.
      m_tree_grid_view.SizeChanged += (_, _) => SizeSelectionColumn();
      m_tree_grid_view.Shown += (_, _) => SizeSelectionColumn();

      m_tree_grid_view.MouseDoubleClick += (sender, args) =>
      {
        // By setting the Handled flag to true, the double click will not
        // allow the selection to change while the rename command is running.
        args.Handled = true;
      };

      // This subscription is tied to the current collection object; sorting swaps collections and
      // moves the subscription to the new one.
      ViewModel.TreeGridCollection.CollectionChanged += OnCollectionChanged;
      RhinoView.EnableDrawingChanged += OnEnableDrawingChanged;

      return m_tree_grid_view;
    }

    private void SizeSelectionColumn()
    {
      if (m_sizing_selection_column || m_tree_grid_view.Columns.Count < 2)
      {
        return;
      }
      var viewportWidth = GridViewportWidth();
      if (viewportWidth <= 0)
      {
        return;
      }
      // Worked example: a viewport of 250 with a count column of 50 gives 198. A viewport of 80
      // gives 28, which is raised to the 40 minimum.
      var width = (int)(viewportWidth - m_tree_grid_view.Columns[1].Width - 2);
      if (width < 40)
      {
        width = 40;
      }
      m_sizing_selection_column = true;
      try
      {
        m_tree_grid_view.Columns[0].Width = width;
      }
      finally
      {
        m_sizing_selection_column = false;
      }
    }

    private double GridViewportWidth()
    {
      // Off Windows, the control width is used as is.
      if (!HostUtils.RunningOnWindows)
      {
        return m_tree_grid_view.Width;
      }
      var controlObject = m_tree_grid_view.ControlObject;
      if (controlObject == null)
      {
        return 0;
      }
      try
      {
        // On Windows, reflection reaches the "DG_ScrollViewer" part of the native control's
        // template and reads its ViewportWidth, which excludes the scrollbar lane. Any exception
        // or non-positive value ends in 0, which the caller treats as "skip".
        var template = controlObject.GetType().GetProperty("Template")?.GetValue(controlObject);
        var findName = template?.GetType().GetMethods().FirstOrDefault(m =>
          m.Name == "FindName" && m.GetParameters().Length == 2);
        var scrollViewer = findName?.Invoke(template, new object[] { "DG_ScrollViewer", controlObject });
        var viewportWidth = scrollViewer?.GetType().GetProperty("ViewportWidth")?.GetValue(scrollViewer);
        if (viewportWidth is double width && width > 0)
        {
          return width;
        }
      }
      catch
      {
      }
      return 0;
    }

    public void PreselectNamedSelections(ICollection<Guid> objectIds)
    {
      // A row matches if any given id is a key in a standard type's ObjectsMap, the id of a
      // sub-object child, or a grip id. Row numbers are counted over the filtered top-level list.
      var match = FilteredCollection(ViewModel.TreeGridCollection).OfType<NsGridItem>()
        .Select((item, row) => new { NamedSelection = item.NamedSelection, row })
        .Where(c => c.NamedSelection.StandardObjectTypes.Any(so => objectIds.Any(so.ObjectsMap.ContainsKey))
          || c.NamedSelection.SubObjects.Any(so => so.SubObjectChildren.Any(child => objectIds.Contains(child.Id)))
          || c.NamedSelection.Grips.GripList.Any(grip => objectIds.Contains(grip.GripId)))
        .Select(c => c.row)
        .ToList();

      // When nothing matches, the grid's current selection is left unchanged.
      if (match.Any())
      {
        m_tree_grid_view.SelectedRows = match;
      }
    }

    private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
      // Rebuilding the grid is deferred while drawing is off; OnEnableDrawingChanged catches up
      // later.
      if (!ViewModel.DrawingEnabled)
      {
        m_tree_grid_dirty = true;
        return;
      }
      RefreshDataStore();
      m_tree_grid_dirty = false;
    }

    private void OnEnableDrawingChanged(object sender, ViewEnableDrawingEventArgs e)
    {
      // Events raised for other documents are ignored.
      if (e.DocumentSerialNumber != ViewModel.DocumentRuntimeSerial) { return; }
      // The flag is copied first, so OnCollectionChanged refreshes immediately again from this
      // point on.
      ViewModel.DrawingEnabled = e.DrawingEnabled;
      if (!e.DrawingEnabled) { return; }

      if (m_tree_grid_dirty)
      {
        // Pending changes are saved before the grid is rebuilt, and the selection lookup is
        // cleared afterward.
        ViewModel.SaveSelections();
        RefreshDataStore();
        m_tree_grid_dirty = false;
        ViewModel.SelectionLookup = null;
      }
    }

    private void M_tree_grid_view_CellClick(object sender, GridCellMouseEventArgs e)
    {
      m_cell_clicked = true;
    }

    private void M_tree_grid_view_MouseDown(object sender, MouseEventArgs e)
    {
      base.OnMouseDown(e);
      // SelectedItem here is whatever the grid held at the moment of the press. Only a top-level
      // item records a start point.
      if (m_tree_grid_view.SelectedItem is not NsGridItem nsGridItem)
      {
        return;
      }
      if (nsGridItem.Parent != null)
      {
        return;
      }

      m_mousedown_point = e.Location;
      m_is_dragging = false;
    }

    private void M_tree_grid_view_MouseUp(object sender, MouseEventArgs e)
    {
      if (!m_cell_clicked)
      {
        return;
      }
      m_cell_clicked = false;

      var hit = m_tree_grid_view.GetCellAt(e.Location);
      if (hit?.Item == null)
      {
        return;
      }

      // The hit item and the grid's current selection are copied into the view model, and then
      // name editing is enabled or disabled per NameEditable.
      ViewModel.SelectedItem = hit.Item;
      ViewModel.SelectedItems = m_tree_grid_view.SelectedItems;
      ViewModel.SelectedRows = m_tree_grid_view.SelectedRows;
      m_tree_grid_view.Columns[0].Editable = ViewModel.NameEditable;

      m_mousedown_point = null;
      m_is_dragging = false;
      // Drag state is reset, and keyboard focus goes back to the main window.
      RhinoApp.SetFocusToMainWindow();
    }

    private void M_tree_grid_view_MouseMove(object sender, MouseEventArgs e)
    {
      if (m_is_dragging || IsFiltered)
      {
        return; // drag-and-drop doesn't combine with a filtered (restricted) row view
      }
      if (e.Buttons != MouseButtons.Primary)
      {
        return;
      }
      if (!m_mousedown_point.HasValue)
      {
        return;
      }
      // On Windows, a press at (10,10) and a move to (12,12) is about 2.8 px away, so no drag
      // starts; (13,13) is about 4.2 px away and does start one.
      if (m_mousedown_point.Value.Distance(e.Location) < GDragOffset)
      {
        return;
      }

      var nsGridItem = m_tree_grid_view.GetCellAt(e.Location)?.Item as NsGridItem;
      if (nsGridItem is null)
      {
        return;
      }

      var dragEffects = DragEffects.Move;

      // Child items cannot be moved (don't allow DragEffects)
      if (nsGridItem.Parent is not null)
      {
        dragEffects = DragEffects.None;
      }

      // The payload only marks the drag as coming from this panel; DragDrop moves the grid's
      // selected items instead.
      var dataObj = new DataObject();
      dataObj.SetString(GDragType, GDragType);
      m_tree_grid_view.DoDragDrop(dataObj, dragEffects);

      // Further moves within the same press do nothing until MouseUp or a drop resets this flag.
      m_is_dragging = true;
      e.Handled = true;
    }

    private void M_tree_grid_view_DragEnter(object sender, DragEventArgs e)
    {
      base.OnDragEnter(e);
      if (!e.Data.Contains(GDragType))
      {
        return;
      }
      e.Effects = DragEffects.Move;
    }

    private void M_tree_grid_view_DragOver(object sender, DragEventArgs e)
    {
      base.OnDragOver(e);
      if (m_tree_grid_view.GetDragInfo(e) is not { } info)
      {
        return;
      }
      if (!e.Data.Contains(GDragType))
      {
        return;
      }
      if (info.Parent != null)
      {
        return; // cannot move children
      }

      // Drops are limited to positions between rows, so a row can never become a child of another.
      info.RestrictToInsert();
      e.Effects = DragEffects.Move;
    }

    private void M_tree_grid_view_DragDrop(object sender, DragEventArgs e)
    {
      try
      {
        base.OnDragDrop(e);

        if (m_tree_grid_view.GetDragInfo(e) is not { } info)
        {
          return;
        }
        if (!e.Data.Contains(GDragType))
        {
          return;
        }
        if (info.Parent != null)
        {
          return; // cannot move these
        }

        // Move items
        var moveIndex = info.InsertIndex - 1;
        if (moveIndex >= ViewModel.TreeGridCollection.Count)
        {
          moveIndex = ViewModel.TreeGridCollection.Count - 1;
        }
        if (moveIndex == 0)
        {
          moveIndex = 1;
        }

        if (moveIndex < 0)
        {
          moveIndex = 0;
        }

        // When moving multiple items it is important to visit the items in reverse order (if moving to
        // the end of the list). Otherwise each loop iteration would move the same 'moveIndex' causing
        // the select list to become inverted with the last selected moved first.
        var items = m_tree_grid_view.SelectedItems;
        if (info.Position == GridDragPosition.After)
        {
          items = items.Reverse<object>();
        }
        foreach (var item in items)
        {
          if (item is not NsGridItem gridItem)
          {
            continue;
          }

          // Child rows in a mixed selection are skipped, so only top-level named selections move.
          if (gridItem.Parent != null)
          {
            continue;
          }

          var selectedItem = (NsGridItem)item;
          var fromIndex = ViewModel.TreeGridCollection.IndexOf(selectedItem);

          // Each selected top-level item is moved to the same target index in turn.
          ViewModel.TreeGridCollection.Move(fromIndex, moveIndex);
          // This assignment bypasses FilteredCollection; drags start only when no filter is
          // active.
          m_tree_grid_view.DataStore = ViewModel.TreeGridCollection;
        }

        // Any exception thrown during the drop leaves this flag unchanged.
        m_is_dragging = false;
      }
      catch (Exception)
      {
        // ignored
      }
    }

    private void Tree_grid_view_ColumnHeaderClick(object sender, GridColumnEventArgs e)
    {
      if (e.Column.ID == "name")
      {
        // Only top-level items are copied into the sorted list; children travel with their
        // parents.
        var newCollection = !m_sort_descending
          ? ViewModel.TreeGridCollection.OfType<NsGridItem>().ToList().OrderBy(c => c.NamedSelection.Name)
          : ViewModel.TreeGridCollection.OfType<NsGridItem>().ToList().OrderByDescending(c => c.NamedSelection.Name);
        var treeGridItems = new TreeGridItemCollection();
        treeGridItems.AddRange(newCollection);
        // The handler is moved off the old collection and onto the new one, so later edits still
        // trigger refreshes and the old list no longer calls back into the panel.
        ViewModel.TreeGridCollection.CollectionChanged -= OnCollectionChanged;
        ViewModel.TreeGridCollection = treeGridItems;
        treeGridItems.CollectionChanged += OnCollectionChanged;

        // The view model may also push the new collection through the binding; the explicit
        // refresh applies the filter either way.
        RefreshDataStore();

        m_sort_descending = !m_sort_descending;
      }
      else if (e.Column.ID == "count")
      {
        // Sorting by item count mirrors the name sort, with its own direction flag.
        var newCollection = !m_sort_count_descending
          ? ViewModel.TreeGridCollection.OfType<NsGridItem>().ToList().OrderBy(c => c.NamedSelection.ItemCount)
          : ViewModel.TreeGridCollection.OfType<NsGridItem>().ToList().OrderByDescending(c => c.NamedSelection.ItemCount);
        var treeGridItems = new TreeGridItemCollection();
        treeGridItems.AddRange(newCollection);
        ViewModel.TreeGridCollection.CollectionChanged -= OnCollectionChanged;
        ViewModel.TreeGridCollection = treeGridItems;
        treeGridItems.CollectionChanged += OnCollectionChanged;

        RefreshDataStore();

        m_sort_count_descending = !m_sort_count_descending;
      }
    }

    private void ConstructUi()
    {
      if (IsDisposed)
      {
        // This probably means the Document was destroyed but we tried to refresh the UI
        return;
      }

      DataContext = ViewModel;

      var rhinoRootTableLayout = new RhinoPanelTableLayout();

      rhinoRootTableLayout.Rows.Add(new TableRow(
        new TableCell(ImageButtonStrip(), false))
      );

      rhinoRootTableLayout.Rows.Add(new TableRow(
        new TableCell(ConstructSearchBox(), true))
      );

      rhinoRootTableLayout.Rows.Add(new TableRow(
        new TableCell(ConstructTreeGridView(), true))
      {
        // The grid row takes up the remaining panel height, while the button and search rows keep
        // their natural heights.
        ScaleHeight = true,
      });

      Content = rhinoRootTableLayout;
    }

    /// <summary>
    /// Restarts object watching after a document finishes opening.
    /// </summary>
    private void RhinoDoc_EndOpenDocument(object sender, DocumentOpenEventArgs e)
    {
      ViewModel?.WatchDocumentObjects(true);
    }

    private void NamedSelectionsPanel_MouseLeave(object sender, MouseEventArgs e)
    {
    }

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Only a real show attaches handlers. Removing each handler before adding it keeps at most
      // one subscription over repeated shows.
      if (reason != ShowPanelReason.Show)
      {
        return;
      }
      this.MouseLeave -= NamedSelectionsPanel_MouseLeave;
      this.MouseLeave += NamedSelectionsPanel_MouseLeave;
      RhinoDoc.EndOpenDocument -= RhinoDoc_EndOpenDocument;
      RhinoDoc.EndOpenDocument += RhinoDoc_EndOpenDocument;
    }

    /// <summary>
    /// The static EndOpenDocument subscription is kept while the panel is hidden, and is removed
    /// only in PanelClosing.
    /// </summary>
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      this.MouseLeave -= NamedSelectionsPanel_MouseLeave;
    }

    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      this.MouseLeave -= NamedSelectionsPanel_MouseLeave;
      RhinoDoc.EndOpenDocument -= RhinoDoc_EndOpenDocument;
      // The static Rhino events are detached so they stop calling into a closed panel. After that,
      // the grid's store is cleared and the collection subscription is removed.
      RhinoView.EnableDrawingChanged -= OnEnableDrawingChanged;
      m_tree_grid_view.DataStore = null;
      ViewModel.TreeGridCollection.CollectionChanged -= OnCollectionChanged;
    }
  }
}
