/*
 * Backs a Rhino Layouts panel for one document: it keeps a tree of page-view groups and page
 * items, tracks the tree view's selection, and turns panel commands into document edits.
 * FillCollection clears and refills one shared LayoutItemCollection, then restores the selection
 * by group id and page serial number. ReloadData and ReloadItem only raise events asking the view
 * to redraw. Static Rhino event handlers, subscribed once per process, find the view model stored
 * in the document's RuntimeData and refill it when ProcessRhinoEvents is true. Page reorders push
 * page-number snapshots onto undo and redo stacks, which a custom undo callback replays.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Rhino.UI.Forms.ViewModels;

#pragma warning disable 1591

namespace Commands.Commands.Layouts
{
  class LayoutsPanelViewModel : ViewModel
  {
    //--------------------------------------------------------------
    #region fields
    private static EventHandler<DocumentEventArgs> g_new_document;
    /// <summary>
    /// These static handler fields, together with g_new_document, are set the first time
    /// HookRhinoEvents runs. A non-null field means that Rhino event is already subscribed, so
    /// later view models never subscribe again. The handlers are static and use TryGetFromDocument
    /// to find the view model for the document that raised the event.
    /// </summary>
    private static EventHandler<DocumentOpenEventArgs> g_open_document;
    private static EventHandler<ViewEventArgs> g_create_view;
    private static EventHandler<ViewEventArgs> g_rename_view;
    private static EventHandler<ViewEventArgs> g_setactive_view;
    private static EventHandler<ViewEventArgs> g_destroy_view;
    private static EventHandler<PageViewPropertiesChangeEventArgs> g_pageview_properties;
    private static EventHandler<PageViewGroupTableEventArgs> g_pageview_group_table_event;
    /// <summary>
    /// Unlike the fields above, this field holds an instance method and is cleared again.
    /// OnRhinoIdle removes it after the first idle pass on which the document is available.
    /// </summary>
    private static EventHandler g_rhino_idle;

    /// <summary>
    /// There is one instance for the life of the view model. FillCollection empties and refills it
    /// in place and never replaces it.
    /// </summary>
    private readonly LayoutItemCollection m_collection = new LayoutItemCollection();
    private IEnumerable<int> m_selected_rows = Array.Empty<int>();
    /// <summary>
    /// This is the selection every helper reads. GetSelectedLayoutItems and everything built on it
    /// derive from these objects, not from the row indices above. It starts as an empty array so
    /// those helpers can enumerate it before the view reports anything.
    /// </summary>
    private IEnumerable<object> m_selected_items = Array.Empty<object>();
    private object m_selected_item = null;

    /// <summary>
    /// Each record maps a page view's runtime serial number to its page number. OnPageNumberUndo
    /// pops from one stack and pushes a fresh snapshot onto the other, so the two stacks alternate
    /// as undo and redo are replayed.
    /// </summary>
    private readonly Stack<PageNumberUndoRecord> m_undo;
    private readonly Stack<PageNumberUndoRecord> m_redo;
    /// <summary>
    /// This field is created on first use by the FilteredViews property with this view model's
    /// document serial number.
    /// </summary>
    private FilteredViews m_filtered_views;
    #endregion

    //--------------------------------------------------------------
    #region constants
    #endregion

    //--------------------------------------------------------------
    #region events
    internal delegate void ReloadDataRequiredEventHandler(ReloadDataEventArgs args);
    internal delegate void ReloadItemRequiredEventHandler(ReloadItemEventArgs args);
    /// <summary>
    /// These are plain delegate fields rather than events. They are always invoked through ?., so a
    /// reload request does nothing when no view has attached a handler.
    /// </summary>
    public ReloadDataRequiredEventHandler ReloadDataRequired;
    public ReloadItemRequiredEventHandler ReloadItemRequired;

    internal class ReloadDataEventArgs : EventArgs
    {
      public ReloadDataEventArgs() { }
    }

    internal class ReloadItemEventArgs : EventArgs
    {
      public TreeGridItem Item;
      public bool ReloadChildren = false;

      public ReloadItemEventArgs()
      { }
    }
    #endregion

    //--------------------------------------------------------------
    #region locals
    public bool ProcessRhinoEvents { get; set; } = true;
    /// <summary>
    /// A value of -1 means no copy is pending. CreateNewPageView and CopyPageLayout store the
    /// source page's number here before running their command. OnCreateView, while events are
    /// paused, gives the new page that number plus one and resets this to -1. While
    /// ProcessRhinoEvents is true, the event handlers refill the panel. While it is false, they
    /// leave the panel alone.
    /// </summary>
    public int PageNumberBeingCopied { get; set; } = -1;
    #endregion

    //--------------------------------------------------------------
    #region construction
    public LayoutsPanelViewModel(uint documentSerialNumber)
    {
      // The serial number must be set before FillCollection runs, because Document and
      // FilteredViews are both resolved from it. Both stacks must exist before any reorder can
      // record undo.
      DocumentSerialNumber = documentSerialNumber;

      m_undo = new Stack<PageNumberUndoRecord>();
      m_redo = new Stack<PageNumberUndoRecord>();
      // This only subscribes when the static handler fields are still null, so only the first view
      // model in the process adds handlers to Rhino. FillCollection then builds the initial tree
      // at once.
      HookRhinoEvents();
      FillCollection();
    }
    #endregion

    //--------------------------------------------------------------
    #region properties
    public uint DocumentSerialNumber { get; private set; }
    /// <summary>
    /// The document is looked up from the runtime serial number on every access, so this returns
    /// null once the document has closed instead of keeping an old reference.
    /// </summary>
    public RhinoDoc Document { get { return RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber); } }
    public bool DocumentIsAvailable { get { RhinoDoc doc = Document; return doc != null && doc.IsAvailable; } }
    public LayoutItemCollection LayoutItemCollection { get { return m_collection; } }

    private string m_filter_text = string.Empty;
    /// <summary>
    /// The filter object is created on first access and then reused, so the filter text survives
    /// collection refills.
    /// </summary>
    public FilteredViews FilteredViews { get { if (m_filtered_views == null) m_filtered_views = new FilteredViews(DocumentSerialNumber); return m_filtered_views; } }

    public string FilterText
    {
      get { return FilteredViews.FilterText; }
      set
      {
        // The filter lives on FilteredViews, not in this class. Every assignment also refills the
        // collection, so rows match the new filter at once. The Rhino event handlers clear the
        // filter through this setter.
        FilteredViews.FilterText = value;
        RaisePropertyChanged(nameof(FilterText));
        FillCollection();
      }
    }

    public bool IsFiltering
    {
      get { return !string.IsNullOrEmpty(m_filter_text); }
    }

    /// <summary>
    /// Get and set the indices of the selected rows in TreeView
    /// Note, we get the selected rows from TreeView, or wherever SetSelectedRows is called from
    /// By setting this property, you are trying to alter the selected rows on TreeView
    ///  (it does not function as a readonly property, as you can set the property in code to alter selected rows)
    /// </summary>
    public IEnumerable<int> SelectedPageView
    {
      get { return m_selected_rows; }
      set
      {
        // Assigning here pushes a new selection to the tree view and re-raises every control
        // property. That re-runs the MoveUp and MoveDown tests on each assignment. The view uses
        // SetSelectedRows to report its own changes without echoing them back.
        m_selected_rows = value;
        RaisePropertyChanged(nameof(SelectedPageView));
        RaiseControlPropertyChanged();
      }
    }

    /// <summary>
    /// Update m_selected_rows only, this will not modify the UI TreeView
    /// </summary>
    public void SetSelectedRows(IEnumerable<int> rows)
    {
      // Only the field changes and no notification is raised, so the tree is not told to reselect
      // what it just reported.
      m_selected_rows = rows;
    }

    /// <summary>
    /// Get and set the indices of the selected rows in TreeView
    /// Note, we get the selected rows from TreeView, or wherever SetSelectedRows is called from
    /// By setting this property, you are trying to alter the selected rows on TreeView
    ///  (it does not function as a readonly property, as you can set the property in code to alter selected rows)
    /// </summary>
    public IEnumerable<object> SelectedItems
    {
      get { return m_selected_items; }
      set
      {
        // Assigning here changes what every selection helper returns, because they all read
        // SelectedItems.
        m_selected_items = value;
        RaisePropertyChanged(nameof(SelectedItems));
        RaiseControlPropertyChanged();
      }
    }

    public void SetSelectedItems(IEnumerable<object> items)
    {
      // This is the silent counterpart of the SelectedItems setter. It stores the view's selection
      // without raising property changes.
      m_selected_items = items;
    }

    public object SelectedItem
    {
      get { return m_selected_item; }
      set
      {
        SetProperty(value, ref m_selected_item);
        RaisePropertyChanged(nameof(SelectedItems));
        RaiseControlPropertyChanged();
      }
    }

    public void SetSelectedItem(object item)
    {
      m_selected_item = item;
    }

    /// <summary>
    /// Keeps the LayoutTreeGridItem entries from SelectedItems in the view's order and drops nulls
    /// and objects of any other type. It returns an empty array rather than null, so every caller
    /// can simply test Length.
    /// </summary>
    private LayoutTreeGridItem[] GetSelectedLayoutItems()
    {
      if (SelectedItems != null)
      {
        List<object> objects = SelectedItems.ToList<object>();
        if (objects.Count > 0)
        {
          List<LayoutTreeGridItem> items = new List<LayoutTreeGridItem>(objects.Count);
          foreach (object obj in objects)
          {
            LayoutTreeGridItem item = obj as LayoutTreeGridItem;
            if (item != null)
            {
              items.Add(item);
            }
          }
          return items.ToArray();
        }
      }
      return Array.Empty<LayoutTreeGridItem>();
    }

    /// <summary>
    /// Takes a SelectionState per selected item. FillCollection rebuilds every tree item, so the
    /// old objects cannot be reselected after a refill. These states let it find the matching new
    /// rows by group id and page serial number.
    /// </summary>
    private SelectionState[] GetSelectedState()
    {
      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      if (layoutItems.Length > 0)
      {
        List<SelectionState> states = new List<SelectionState>();
        foreach (LayoutTreeGridItem layoutItem in layoutItems)
        {
          SelectionState state = new SelectionState(layoutItem);
          states.Add(state);
        }
        return states.ToArray();
      }
      return Array.Empty<SelectionState>();
    }

    /// <summary>
    /// Keeps only page items and sorts them by ascending page number. For example, a selection of
    /// pages 5, 2 and 3 comes back as 2, 3, 5. Most commands rely on this order: CopyPageLayout
    /// takes element 0 as the lowest-numbered page.
    /// </summary>
    private PageItem[] GetSelectedPageItems()
    {
      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      if (layoutItems.Length > 0)
      {
        List<PageItem> items = new List<PageItem>();
        foreach (LayoutTreeGridItem layoutItem in layoutItems)
        {
          PageItem item = layoutItem as PageItem;
          if (item != null)
          {
            items.Add(item);
          }
        }

        if (items.Count > 1)
          items.Sort((PageItem x, PageItem y) => x.PageNumber.CompareTo(y.PageNumber));

        return items.ToArray();
      }
      return Array.Empty<PageItem>();
    }

    /// <summary>
    /// One page view can be selected twice, once under the system group and once under a user
    /// group. After sorting by page number, the views are therefore grouped by runtime serial
    /// number and the first of each is kept. For example, serials 7, 7, 9 become 7, 9. A single
    /// view cannot repeat, so that step is skipped.
    /// </summary>
    private RhinoPageView[] GetSelectedPageViews()
    {
      PageItem[] pageItems = GetSelectedPageItems();
      if (pageItems.Length > 0)
      {
        List<RhinoPageView> items = new List<RhinoPageView>();
        foreach (PageItem pageItem in pageItems)
        {
          var pageView = pageItem.PageView;
          if (pageView != null)
          {
            items.Add(pageView);
          }
        }

        if (items.Count > 1)
        {
          items.Sort((RhinoPageView x, RhinoPageView y) => x.PageNumber.CompareTo(y.PageNumber));
          var nonDuplicated = items.GroupBy(x => x.RuntimeSerialNumber).Select(x => x.First()).ToList();
          return nonDuplicated.ToArray();
        }

        return items.ToArray();
      }
      return Array.Empty<RhinoPageView>();
    }

    /// <summary>
    /// The result is sorted by serial number, not by page number, and duplicates from the same view
    /// under two groups collapse to one entry.
    /// </summary>
    public uint[] GetSelectedPageViewSerialNumbers()
    {
      PageItem[] pageItems = GetSelectedPageItems();
      if (pageItems.Length > 0)
      {
        List<uint> items = pageItems.Select(x => x.PageViewSerialNumber).ToList();
        items.Sort();
        var newItems = new List<uint>();
        newItems.AddRange(items.Distinct());
        return newItems.ToArray();
      }
      return Array.Empty<uint>();
    }

    /// <summary>
    /// Collects every GroupItem in the selection, the system group included, and sorts them by
    /// SortIndex so callers process groups in displayed order.
    /// </summary>
    private GroupItem[] GetSelectedGroupItems(bool includeSystemGroup)
    {
      if (SelectedItems != null)
      {
        List<object> objects = SelectedItems.ToList<object>();
        if (objects.Count > 0)
        {
          List<GroupItem> groups = new List<GroupItem>();
          foreach (object obj in objects)
          {
            GroupItem item = obj as GroupItem;
            if (item != null)
            {
              if (includeSystemGroup && item.IsSystemGroupItem)
                groups.Add(item);
              else
                groups.Add(item);
            }
          }

          if (groups.Count > 1)
            groups.Sort((GroupItem x, GroupItem y) => x.SortIndex.CompareTo(y.SortIndex));

          return groups.ToArray();
        }
      }
      return Array.Empty<GroupItem>();
    }

    /// <summary>
    /// Shared code checking if selected items may be dragged.
    /// </summary>
    /// <returns>True if selected items may be dragged; false otherwise.</returns>
    private bool GetSelectedDragDropItems(out List<GroupItem> selectedGroups, out List<PageItem> selectedPages, out GroupItem parentGroup)
    {
      // All three out values are set before any return, so callers may read them even when the
      // result is false. An early return leaves the lists partly filled.
      selectedGroups = new List<GroupItem>();
      selectedPages = new List<PageItem>();
      parentGroup = null;
      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      if (layoutItems.Length == 0)
        return false;
      foreach (LayoutTreeGridItem layoutItem in layoutItems)
      {
        GroupItem groupItem = layoutItem as GroupItem;
        if (groupItem != null)
        {
          // The system group can never be dragged, so selecting it anywhere makes the whole
          // selection undraggable.
          if (groupItem.IsSystemGroupItem)
            return false;

          // You cannot drag both groups and pages.
          // You cannot have mixed groups.
          // You cannot drag groups and pages
          if (selectedPages.Count > 0)
            return false;

          selectedGroups.Add(groupItem);
          continue;
        }

        PageItem pageItem = layoutItem as PageItem;
        if (pageItem != null)
        {
          // You cannot drag groups and pages
          // You cannot have mixed groups.
          // You cannot have pages from different groups.
          if (selectedGroups.Count > 0)
            return false;

          // Parents are compared by reference. For example, pages 3 and 4 under group A give
          // parentGroup A. Adding a page from group B returns false when B's page is reached.
          if (parentGroup != null && parentGroup != pageItem.GroupItem)
            return false;

          selectedPages.Add(pageItem);
          parentGroup = pageItem.GroupItem;
        }
      }

      //  You cannot drag both groups and pages.

      if (selectedGroups.Count > 1)
        selectedGroups.Sort((GroupItem x, GroupItem y) => x.SortIndex.CompareTo(y.SortIndex));

      if (selectedPages.Count > 1)
        selectedPages.Sort((PageItem x, PageItem y) => x.PageNumber.CompareTo(y.PageNumber));

      // Exactly one of the two shapes is accepted: groups with no pages, or pages whose shared
      // parent is known. A page whose GroupItem is null leaves parentGroup null and fails both
      // tests.
      if (selectedGroups.Count != 0 && selectedPages.Count == 0 && parentGroup == null)
        return true;

      if (selectedGroups.Count == 0 && selectedPages.Count != 0 && parentGroup != null)
        return true;

      return false;
    }

    private GroupItem[] GetSelectedGroupItems()
    {
      return GetSelectedGroupItems(true);
    }

    private void ReloadData()
    {
      // On macOS the selected items are captured before the view reloads. They are then converted
      // to their current rows, sorted, and assigned back to SelectedPageView, so the tree shows
      // the same items after the reload. Other platforms only raise the reload event.
      if (HostUtils.RunningOnOSX)
      {
        LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
        ReloadDataRequired?.Invoke(new ReloadDataEventArgs());
        if (layoutItems.Length > 0)
        {
          int[] rows = LayoutItemCollection.LayoutItemRows(layoutItems);
          if (rows.Length > 0)
          {
            Array.Sort(rows);
            SelectedPageView = rows;
            RaisePropertyChanged(nameof(SelectedPageView));
          }
        }
      }
      else
      {
        ReloadDataRequired?.Invoke(new ReloadDataEventArgs());
      }
    }

    /// <summary>
    /// Walks the tree depth first and asks the view to reload each item before its children. A
    /// child that is not a TreeGridItem becomes null and stops at the guard.
    /// </summary>
    private void ReloadItemHelper(TreeGridItem item)
    {
      if (item == null) return;
      ReloadItemRequired?.Invoke(new ReloadItemEventArgs { Item = item });
      if (item.Count > 0)
      {
        foreach (ITreeGridItem treeItem in item.Children)
          ReloadItemHelper((treeItem) as TreeGridItem);
      }
    }

    /// <summary>
    /// Without reloadChildren, or for a leaf, exactly one reload event is raised for the item
    /// itself.
    /// </summary>
    private void ReloadItem(TreeGridItem item, bool reloadChildren)
    {
      if (item == null) return;
      if (reloadChildren && item.Count > 0)
        ReloadItemHelper(item);
      else
        ReloadItemRequired?.Invoke(new ReloadItemEventArgs { Item = item });
    }

    public string StatusBarMessage
    {
      get
      {
        string result = string.Empty;
        RhinoDoc doc = Document;
        if (doc != null)
        {
          // The total counts every page view in the document, ignoring the filter. The selected
          // count comes from page items, so a layout selected under two groups counts twice. For
          // example, 4 views with 2 selected pages give the plural form with 4 and 2. Zero
          // selected also takes the plural branch.
          int countPageView = doc.Views.PageViewCount;
          int countSelected = GetSelectedPageItems().Length;
          if (1 == countPageView)
          {
            if (1 == countSelected)
              result = string.Format(Localization.LocalizeString("1 layout, 1 layout selected.", 3401));
            else
              result = string.Format(Localization.LocalizeString("1 layout, {0} layouts selected.", 3402), countSelected);
          }
          else
          {
            if (1 == countSelected)
              result = string.Format(Localization.LocalizeString("{0} layouts, 1 layout selected.", 3403), countPageView);
            else
              result = string.Format(Localization.LocalizeString("{0} layouts, {1} layouts selected.", 3404), countPageView, countSelected);
          }
        }
        return result;
      }
    }
    #endregion

    #region Undo/Redo record page numbers when resorting

    /// <summary>
    /// Callback executed when RhinoDoc.AddCustomUndoEvent processed.
    /// Also used with RhinoDoc.AddCustomRedoEvent.
    /// </summary>
    public void OnPageNumberUndo(object sender, CustomUndoEventArgs args)
    {
      if (args.Document != null)
      {
        // Pops from the stack that matches the direction: redo events pop m_redo and undo events
        // pop m_undo. Each undo event therefore needs a record pushed by RecordPageNumberUndo, and
        // each redo event one pushed by RecordPageNumberRedo. Pop on an empty stack throws.
        PageNumberUndoRecord record = args.CreatedByRedo ? m_redo.Pop() : m_undo.Pop();
        if (record != null)
        {
          // The current numbers are snapshotted onto the opposite stack before the popped record
          // is applied, so this step can be reversed again. An undo saves a redo state, and a redo
          // saves an undo state.
          if (args.CreatedByRedo)
            RecordPageNumberUndo(args.Document);
          else
            RecordPageNumberRedo(args.Document);

          RhinoPageView[] pageViews = LayoutItemCollection.AllPageViews();
          // The snapshot is applied only when the panel holds the same number of page views as
          // when it was taken. Otherwise the numbers stay as they are, but the panel still reloads
          // and refills.
          if (pageViews.Length == record.Count)
          {
            foreach (RhinoPageView pageView in pageViews)
            {
              // A view missing from the record keeps its current page number. Keys are runtime
              // serial numbers, so a record matches views only within the current session.
              if (record.TryGetValue(pageView.RuntimeSerialNumber, out int pageNumber))
                pageView.PageNumber = pageNumber;
            }
          }
          ReloadData();
          FillCollection();
        }
      }
    }

    private PageNumberUndoRecord CreatePageNumberUndoRecord()
    {
      // Returns null when there are fewer than two page views, because there is no order to
      // restore. Both record methods then push nothing and register no undo event.
      RhinoPageView[] pageViews = LayoutItemCollection.AllPageViews();
      if (pageViews.Length > 1)
      {
        PageNumberUndoRecord record = new PageNumberUndoRecord();
        foreach (RhinoPageView pageView in pageViews)
          record[pageView.RuntimeSerialNumber] = pageView.PageNumber;
        return record;
      }
      return null;
    }

    /// <summary>
    /// Add a record of the current page numbers to Undo stack
    /// </summary>
    private void RecordPageNumberUndo(RhinoDoc doc)
    {
      // This must run before page numbers change, because the record captures the numbers as they
      // are now. The custom undo event is wrapped in its own undo record, so document undo calls
      // OnPageNumberUndo, which pops the record pushed here.
      if (doc != null)
      {
        PageNumberUndoRecord record = CreatePageNumberUndoRecord();
        if (record != null)
        {
          m_undo.Push(record);
          string undoString = Localization.LocalizeString("Layouts - sort", 733);
          using (new RhinoDocUndoRecord(doc, undoString))
          {
            doc.AddCustomUndoEvent(undoString, OnPageNumberUndo);
          }
        }
      }
    }
    /// <summary>
    /// Add a record of the current page numbers to Redo stack
    /// </summary>
    private void RecordPageNumberRedo(RhinoDoc doc)
    {
      if (doc != null)
      {
        // This is called from OnPageNumberUndo while an undo is replayed. It pushes onto m_redo
        // and registers the same callback, which pops m_redo when the redo is replayed.
        PageNumberUndoRecord record = CreatePageNumberUndoRecord();
        if (record != null)
        {
          m_redo.Push(record);
          string redoString = Localization.LocalizeString("Layouts - sort", 735);
          using (new RhinoDocUndoRecord(doc, redoString))
          {
            doc.AddCustomUndoEvent(redoString, OnPageNumberUndo);
          }
        }
      }
    }
    #endregion

    public uint ActivePageViewSerialNumber
    {
      get
      {
        // Returns 0 when there is no document, no active view, or the active view is a model view
        // rather than a page, so 0 stands for no active page.
        RhinoDoc doc = Document;
        RhinoView view = doc?.Views.ActiveView;
        if (view is RhinoPageView pageView)
          return pageView.RuntimeSerialNumber;
        return 0; // NULL
      }
    }

    public void FillCollection()
    {
      // Save the selection state
      SelectionState[] selectedState = GetSelectedState(); 

      // Remove all nodes from the collection.
      // Don't create a new collection, because other pointers are bound to the collection.
      LayoutItemCollection.Clear();

      // If the document has gone, the collection is left empty and no change is raised.
      RhinoDoc doc = Document;
      if (doc == null)
        return;

      LayoutItemCollection.Fill(doc, FilteredViews);
      RaisePropertyChanged(nameof(LayoutItemCollection)); // caller

      // Restore the selection state
      if (selectedState.Length > 0)
      {
        List<int> newSelectedRows = new List<int>();
        foreach (SelectionState state in selectedState)
        {
          if (state.IsGroupItem)
          {
            // Groups are found again by group id and pages by group id plus view serial number. A
            // page that still exists in the same group is reselected at whatever row it now
            // occupies. Only rows greater than zero are kept.
            int row = LayoutItemCollection.FindGroupItemRow(state.PageGroupId);
            if (row > 0)
              newSelectedRows.Add(row);
          }
          else
          {
            int row = LayoutItemCollection.FindPageItemRow(state.PageGroupId, state.PageViewSerialNumber);
            if (row > 0)
              newSelectedRows.Add(row);
          }

          if (newSelectedRows.Count > 0)
          {
            newSelectedRows.Sort();
            SelectedPageView = newSelectedRows;
          }
        }
      }
      // This is reached only when a document exists. It refreshes button states even when nothing
      // was reselected.
      RaiseControlPropertyChanged();
    }

    public void SelectPageItem(PageItem pageItem)
    {
      if (pageItem != null)
      {
        // A negative row means the item is not in the current tree, and the selection is then left
        // unchanged.
        int row = LayoutItemCollection.PageItemRow(pageItem);
        if (row >= 0)
        {
          SelectedPageView = new int[] { row };
          ReloadData();
          RaiseControlPropertyChanged();
        }
      }
    }

    public void SelectActivePageView()
    {
      // The first PageItem in the collection's own enumeration whose serial matches the active
      // view is selected. No match, or no active page (0), leaves the selection as it is.
      PageItem pageItem = LayoutItemCollection.OfType<PageItem>().FirstOrDefault(s => s.PageViewSerialNumber == ActivePageViewSerialNumber);
      if (pageItem != null)
        SelectPageItem(pageItem);
    }

    #region rhino event handlers

    private void HookRhinoEvents()
    {
      // Each subscription is guarded by its static field. Only the first view model in the process
      // adds handlers, and every later one is found through TryGetFromDocument.
      if (g_new_document == null)
      {
        EventHandler<DocumentEventArgs> handler = OnNewDocument;
        g_new_document = handler;
        RhinoDoc.NewDocument += handler;
      }

      if (g_open_document == null)
      {
        EventHandler<DocumentOpenEventArgs> handler = OnOpenDocument;
        g_open_document = handler;
        RhinoDoc.EndOpenDocument += handler;
      }

      if (g_create_view == null)
      {
        EventHandler<ViewEventArgs> handler = OnCreateView;
        g_create_view = handler;
        RhinoView.Create += handler;
      }

      if (g_rename_view == null)
      {
        EventHandler<ViewEventArgs> handler = OnRenameView;
        g_rename_view = handler;
        RhinoView.Rename += handler;
      }

      if (g_setactive_view == null)
      {
        EventHandler<ViewEventArgs> handler = OnSetActiveView;
        g_setactive_view = handler;
        RhinoView.SetActive += handler;
      }

      if (g_destroy_view == null)
      {
        EventHandler<ViewEventArgs> handler = OnDestroyView;
        g_destroy_view = handler;
        RhinoView.Destroy += handler;
      }

      if (g_pageview_properties == null)
      {
        EventHandler<PageViewPropertiesChangeEventArgs> handler = OnPageViewPropertiesChange;
        g_pageview_properties = handler;
        RhinoPageView.PageViewPropertiesChange += handler;
      }

      if (g_pageview_group_table_event == null)
      {
        EventHandler<PageViewGroupTableEventArgs> handler = OnPageViewGroupTableEvent;
        g_pageview_group_table_event = handler;
        RhinoDoc.PageViewGroupTableEvent += handler;
      }
    }

    private void HookRhinoIdle()
    {
      // The assignment inside += both records and subscribes the same delegate instance, so
      // UnhookRhinoIdle can remove exactly that delegate. While another view model's idle handler
      // is stored, this one is not added.
      if (g_rhino_idle == null)
        RhinoApp.Idle += (g_rhino_idle = OnRhinoIdle);
    }

    private void UnhookRhinoIdle()
    {
      if (g_rhino_idle != null)
      {
        RhinoApp.Idle -= g_rhino_idle;
        g_rhino_idle = null;
      }
    }

    private static LayoutsPanelViewModel TryGetFromDocument(RhinoDoc document)
    {
      // The view model is found in the document's RuntimeData under its own type. A null document
      // or a missing entry gives null, and every static handler then does nothing.
      object value = null;
      document?.RuntimeData.TryGetValue(typeof(LayoutsPanelViewModel), out value);
      return value as LayoutsPanelViewModel;
    }

    private static void OnNewDocument(object sender, DocumentEventArgs args)
    {
      // The refill is not done here. The idle hook waits until DocumentIsAvailable is true and
      // fills the collection then.
      TryGetFromDocument(args?.Document)?.HookRhinoIdle();
    }

    private static void OnOpenDocument(object sender, DocumentOpenEventArgs args)
    {
      TryGetFromDocument(args?.Document)?.HookRhinoIdle();
    }

    private static void OnCreateView(object sender, ViewEventArgs args)
    {
      // EnsureUIThread throws off the UI thread. The catch then reposts the same call to the UI
      // thread and returns, so the body below only ever runs there. If there is no Eto application
      // instance, the check is skipped.
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        RhinoApp.InvokeOnUiThread(new Action(() => OnCreateView(sender, args)));
        return;
      }

      try
      {
        // Model views are ignored. Any exception inside is swallowed, so a panel failure does not
        // propagate back to the code that raised the Rhino event.
        if (args.View is RhinoPageView pageView)
        {
          LayoutsPanelViewModel vm = TryGetFromDocument(args.View.Document);
          if (vm != null && vm.DocumentIsAvailable)
          {
            if (vm.ProcessRhinoEvents)
            {
              // When events are processed, the filter is cleared so the new layout is visible, and
              // the collection is rebuilt.
              vm.FilterText = string.Empty;
              vm.FillCollection();
            }
            else
            {
              // While a panel command runs with events paused, the only work done is numbering the
              // new page. Copying page 4 stores 4, so the new view becomes page 5. The marker then
              // resets to -1, so later creations keep Rhino's own numbering.
              if (vm.PageNumberBeingCopied >= 0)
              {
                pageView.PageNumber = vm.PageNumberBeingCopied + 1;
                vm.PageNumberBeingCopied = -1;
              }
            }
          }
        }
      }
      catch
      {
      }
    }

    private static void OnRenameView(object sender, ViewEventArgs args)
    {
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        // This uses the same UI-thread redirect as OnCreateView.
        RhinoApp.InvokeOnUiThread(new Action(() => OnRenameView(sender, args)));
        return;
      }

      try
      {
        // Any rename of a page view clears the filter and rebuilds the tree, so the new name shows
        // and re-sorts.
        if (args.View is RhinoPageView)
        {
          LayoutsPanelViewModel vm = TryGetFromDocument(args.View.Document);
          if (vm != null && vm.DocumentIsAvailable)
          {
            if (vm.ProcessRhinoEvents)
            {
              vm.FilterText = string.Empty;
              vm.FillCollection();
            }
          }
        }
      }
      catch
      {
      }
    }

    private static void OnSetActiveView(object sender, ViewEventArgs args)
    {
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        // This uses the same UI-thread redirect as OnCreateView.
        RhinoApp.InvokeOnUiThread(new Action(() => OnSetActiveView(sender, args)));
        return;
      }

      try
      {
        RhinoView view = args?.View;
        // Unlike the other handlers, this one does not require DocumentIsAvailable and does not
        // rebuild the collection. It only asks the view to redraw and refreshes
        // PageViewIsActiveView for the menu.
        if (view is RhinoPageView)
        {
          LayoutsPanelViewModel vm = TryGetFromDocument(view.Document);
          if (vm != null)
          {
            if (vm.ProcessRhinoEvents)
            {
              vm.ReloadData();
              vm.RaisePropertyChanged(nameof(PageViewIsActiveView)); // for the menu
            }
          }
        }
      }
      catch
      {
      }
    }

    private static void OnDestroyView(object sender, ViewEventArgs args)
    {
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        // This uses the same UI-thread redirect as OnCreateView.
        RhinoApp.InvokeOnUiThread(new Action(() => OnDestroyView(sender, args)));
        return;
      }

      try
      {
        // A destroyed page view is removed from the tree by a full refill. Commands that close
        // views themselves run with events paused and refill on their own.
        if (args.View is RhinoPageView)
        {
          LayoutsPanelViewModel vm = TryGetFromDocument(args.View.Document);
          if (vm != null && vm.DocumentIsAvailable)
          {
            if (vm.ProcessRhinoEvents)
            {
              vm.FilterText = string.Empty;
              vm.FillCollection();
            }
          }
        }
      }
      catch
      {
      }
    }

    private static void OnPageViewPropertiesChange(object sender, PageViewPropertiesChangeEventArgs args)
    {
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        // This uses the same UI-thread redirect as OnCreateView.
        RhinoApp.InvokeOnUiThread(new Action(() => OnPageViewPropertiesChange(sender, args)));
        return;
      }

      try
      {
        // The document comes from the event arguments rather than the view, and events without a
        // page view are ignored.
        if (args != null && args.PageView != null)
        {
          LayoutsPanelViewModel vm = TryGetFromDocument(args.Document);
          if (vm != null && vm.DocumentIsAvailable)
          {
            if (vm.ProcessRhinoEvents)
            {
              vm.FilterText = string.Empty;
              vm.FillCollection();
            }
          }
        }
      }
      catch
      {
      }
    }

    private static void OnPageViewGroupTableEvent(object sender, PageViewGroupTableEventArgs args)
    {
      try
      {
        Application.Instance?.EnsureUIThread();
      }
      catch
      {
        // This uses the same UI-thread redirect as OnCreateView.
        RhinoApp.InvokeOnUiThread(new Action(() => OnPageViewGroupTableEvent(sender, args)));
        return;
      }

      try
      {
        // Any change to the page-view group table rebuilds the whole tree, because group
        // membership and order both come from that table.
        LayoutsPanelViewModel vm = TryGetFromDocument(args.Document);
        if (vm != null && vm.DocumentIsAvailable)
        {
          if (vm.ProcessRhinoEvents)
          {
            vm.FilterText = string.Empty;
            vm.FillCollection();
          }
        }
      }
      catch
      {
      }
    }

    private void OnRhinoIdle(object sender, EventArgs e)
    {
      // This runs on every idle pass until the document is available. It then unhooks before
      // filling, so the refill happens once per hook.
      if (DocumentIsAvailable)
      {
        UnhookRhinoIdle();
        FillCollection();
      }
    }
    #endregion

    public bool SetActivePageView(uint serialNumber)
    {
      bool activated = false;
      // The view is found by serial number alone. The result is true whenever the view has a
      // document, and activation runs with handlers paused, so OnSetActiveView does not reload the
      // panel.
      RhinoView view = RhinoView.FromRuntimeSerialNumber(serialNumber);
      RhinoDoc doc = view?.Document;
      if (doc != null)
      {
        using (new PauseRhinoEventHandlers(this))
        {
          doc.Views.ActiveView = view;
          activated = true;
        }
      }
      return activated;
    }

    public bool SetActivePageView(PageItem pageItem)
    {
      bool activated = false;
      if (pageItem != null)
      {
        activated = SetActivePageView(pageItem.PageViewSerialNumber);
        if (activated)
        {
          // After activation, the item becomes the sole selection and the tree redraws.
          SelectedItems = new object[] { pageItem };
          ReloadData();
        }
      }
      return activated;
    }

    public bool SetActivePageView()
    {
      PageItem[] pageItems = GetSelectedPageItems();
      // Activation needs exactly one selected page. Zero or several selected pages return false
      // without touching the document.
      if (1 == pageItems.Length)
        return SetActivePageView(pageItems[0]);
      return false;
    }

    #region commands
    public void CreateNewPageView()
    {
      RhinoDoc doc = Document;
      if (doc == null)
        return;
      int selectedPageNumber = -1;
      Guid pageViewGroupId = Guid.Empty;

      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      // Placement is worked out from a single selected item. A page gives its page number and its
      // group id (if it is in a group). A non-system group gives its id. Anything else keeps -1
      // and Guid.Empty.
      if (1 == layoutItems.Length)
      {
        LayoutTreeGridItem layoutItem = layoutItems[0]; // Pull out selected item
        if (layoutItem != null)
        {
          PageItem pageItem = layoutItem as PageItem;
          if (pageItem != null)
          {
            SetActivePageView(pageItem.PageViewSerialNumber);
            selectedPageNumber = pageItem.PageNumber;
            // This is the number OnCreateView adds one to when the Layout command creates the view
            // while events are paused.
            PageNumberBeingCopied = selectedPageNumber;
            if (pageItem.InGroup)
              pageViewGroupId = pageItem.GroupItem.Id;
          }
          else
          {
            GroupItem groupItem = layoutItem as GroupItem;
            if (groupItem != null && !groupItem.IsSystemGroupItem)
            {
              pageViewGroupId = groupItem.Id;
            }
          }
        }
      }

      // Views are captured before the command so new ones can be found by serial number
      // afterwards.
      List<RhinoPageView> beforeList = doc.Views.GetPageViews().ToList();

      using (new PauseRhinoEventHandlers(this))
      {
        RhinoApp.RunScript("! _NoEcho _Layout", false);
        List<RhinoPageView> afterList = doc.Views.GetPageViews().ToList();
        // New views are those whose serial number was absent before. For example, before {11, 12}
        // and after {11, 12, 15} gives [15]. If the command made no layout, the list is empty and
        // the panel is left as it was.
        List<RhinoPageView> newViewList = afterList.Where(a => !beforeList.Any(b => b.RuntimeSerialNumber == a.RuntimeSerialNumber)).ToList();
        if (newViewList.Count == 0)
          return;

        PageItem pageItem = null;
        // Each new view is added as a tree item to the system group first, then to the target
        // group when one is found. If no group is found, the second pass adds nothing.
        for (int pass = 0; pass < 2; pass++)
        {
          // First pass inserts into the "system" group
          // Second pass inserts into the selected group or Layout tab
          GroupItem groupItem = null;
          if (pass == 0)
          {
            groupItem = LayoutItemCollection.GetOrAddSystemGroup(doc);
          }
          else
          {
            groupItem = LayoutItemCollection.FindGroupItem(pageViewGroupId);
          }

          if (groupItem != null)
          {
            foreach (RhinoPageView pageView in newViewList)
            {
              // The system group has index -1, so the first pass only adds a tree item. Document
              // group membership is added only for real groups.
              if (groupItem.Index >= 0)
                pageView.AddToPageViewGroup(groupItem.Index);

              pageItem = new PageItem(pageView);

              bool added = false;
              var items = groupItem.Children.OfType<PageItem>();
              // The new item goes right after the selected page. With children [p1, p2, p3] and
              // page 2 selected, index 1 is less than 2, so the new item is inserted at 2. A
              // selected last child or no match falls through to Add at the end.
              var item = items.FirstOrDefault(x => x.PageNumber == selectedPageNumber);
              if (item != null)
              {
                var index = groupItem.Children.IndexOf(item);
                if (index >= 0 && index < groupItem.Count - 1)
                {
                  groupItem.Children.Insert(index + 1, pageItem);
                  added = true;
                }
              }

              if (!added)
                groupItem.Children.Add(pageItem);

              if (!groupItem.Expanded)
                groupItem.Expanded = true;
            }
          }
        }

        ReloadData();

        // pageItem holds the item from the last pass that ran. The selection therefore goes to the
        // copy in the target group when there is one, and otherwise to the system group copy.
        if (pageItem != null)
        {
          int row = LayoutItemCollection.PageItemRow(pageItem);

          // update selection
          if (row > 0)
          {
            SelectedPageView = new int[] { row };
            RaisePropertyChanged(nameof(SelectedPageView));
          }
        }
      }
    }

    // LAYOUT_PANEL: Copy Layout
    public int CopyPageLayout()
    {
      // -1 is returned when there is no document, no selected page, or no new view. Otherwise the
      // result is the new item's row.
      int row = -1;

      RhinoDoc doc = Document;
      if (doc == null)
        return row;

      PageItem[] pageItems = GetSelectedPageItems();
      if (pageItems.Length == 0)
        return row;

      // The selection is sorted by page number, so the lowest-numbered selected page is copied.
      PageItem pageItem = pageItems[0];
      if (pageItem == null)
        return row;

      int selectedPageNumber = -1;
      Guid pageViewGroupId = Guid.Empty;
      SetActivePageView(pageItem.PageViewSerialNumber);
      selectedPageNumber = pageItem.PageNumber;
      // Stored so OnCreateView numbers the copy directly after its source.
      PageNumberBeingCopied = selectedPageNumber;

      if (pageItem.InGroup)
        pageViewGroupId = pageItem.GroupItem.Id;

      List<RhinoPageView> beforeList = doc.Views.GetPageViews().ToList();

      using (new PauseRhinoEventHandlers(this))
      {
        RhinoApp.RunScript("! _NoEcho _CopyLayout", false);
        List<RhinoPageView> afterList = doc.Views.GetPageViews().ToList();
        List<RhinoPageView> newViewList = afterList.Where(a => !beforeList.Any(b => b.RuntimeSerialNumber == a.RuntimeSerialNumber)).ToList();
        if (newViewList.Count == 0)
          return -1;

        // Only the first new view is placed, even if the command produced several.
        RhinoPageView pageView = newViewList.First();
        if (pageView == null)
        {
          FillCollection();
          return -1;
        }

        PageItem newPageItem = null;

        for (int pass = 0; pass < 2; pass++)
        {
          // First pass inserts into the "system" group
          // Second pass inserts into the selected group or Layout tab
          GroupItem groupItem = null;
          if (pass == 0)
          {
            // SystemGroup is read here without being created. If it does not exist, the first pass
            // is skipped and only the target group receives the copy.
            groupItem = LayoutItemCollection.SystemGroup;
          }
          else
          {
            groupItem = LayoutItemCollection.FindGroupItem(pageViewGroupId);
          }

          if (groupItem != null)
          {
            if (groupItem.Index >= 0)
              pageView.AddToPageViewGroup(groupItem.Index);

            newPageItem = new PageItem(pageView);

            bool added = false;
            var items = groupItem.Children.OfType<PageItem>();
            var item = items.FirstOrDefault(x => x.PageNumber == selectedPageNumber);
            if (item != null)
            {
              var index = groupItem.Children.IndexOf(item);
              if (index >= 0 && index < groupItem.Count - 1)
              {
                groupItem.Children.Insert(index + 1, newPageItem);
                added = true;
              }
            }

            if (!added)
              groupItem.Children.Add(newPageItem);

            if (!groupItem.Expanded)
              groupItem.Expanded = true;
          }
        }
        ReloadData();

        row = -1;
        if (newPageItem != null)
        {
          row = LayoutItemCollection.PageItemRow(newPageItem);
          if (row > 0)
          {
            SelectedPageView = new int[] { row };
            RaisePropertyChanged(nameof(SelectedPageView));
          }
        }
        // Assigning null goes through the FilterText setter, which passes it to FilteredViews and
        // refills the collection.
        FilterText = null;
      }
      return row;
    }

    public int CreateNewPageViewGroup(PageViewGroup src)
    {
      // Returns the new group's position in the collection, or -1 when there is no document or the
      // table add fails.
      int selectedIndexPageViewGroup = -1;
      RhinoDoc doc = Document;
      if (doc == null)
        return selectedIndexPageViewGroup;

      // Make sure that the System group, Index= -1, exists prior to adding a new group.
      LayoutItemCollection.GetOrAddSystemGroup(doc);

      int srcIndex = src != null ? src.Index : -1;

      int pageViewGroupIndex = -1;
      string nameDefault = Localization.LocalizeString("Group", 1499);
      // The name is made unique from the localized base name, so repeated creations never clash.
      string unusedName = doc.PageViewGroups.GetUnusedName(nameDefault);
      PageViewGroup pageViewGroup = new PageViewGroup { Name = unusedName };

      // Selected pages become members of the new group in the same table add, so one undo step
      // covers the group and its members.
      RhinoPageView[] pageViews = GetSelectedPageViews();

      using (new PauseRhinoEventHandlers(this))
      {
        using (RhinoDocUndoRecord undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Layout group - new", 2051)))
        {
          if (pageViews.Length > 0)
            pageViewGroupIndex = doc.PageViewGroups.Add(pageViewGroup, pageViews);
          else
            pageViewGroupIndex = doc.PageViewGroups.Add(pageViewGroup);

          if (pageViewGroupIndex >= 0)
          {
            PageViewGroup newPageViewGroup = doc.PageViewGroups[pageViewGroupIndex];
            // src decides where the new group item is inserted among the existing groups. The
            // return value becomes the row selected afterwards.
            selectedIndexPageViewGroup = LayoutItemCollection.InsertGroupItem(newPageViewGroup, src);

            if (pageViews.Length > 0)
            {
              GroupItem newGroupItem = LayoutItemCollection.FindGroupItem(newPageViewGroup.Id);
              foreach (RhinoPageView pageView in pageViews)
              {
                PageItem pageItem = new PageItem(pageView);
                newGroupItem.Children.Add(pageItem);
              }
            }

            // The collection order after insertion is written back as document sort indices. False
            // is passed for recordUndo.
            UpdatePageGroupSortIndices(false);
            ReloadData();
            SelectedPageView = new int[] { selectedIndexPageViewGroup };
          }
          return selectedIndexPageViewGroup;
        }
      }
    }

    // LAYOUT_PANEL: Delete
    public void DeleteLayoutItems()
    {
      RhinoDoc doc = Document;
      if (doc == null)
        return;

      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      if (layoutItems.Length == 0)
        return;

      // There are three categories: pages in the system group are closed as views; selected user
      // groups are deleted from the table; pages in user groups only leave their group, and the
      // view itself stays.
      List<PageItem> systemPageItems = new List<PageItem>();
      List<GroupItem> groupItems = new List<GroupItem>();
      List<PageItem> pageItems = new List<PageItem>();

      // First pass collects the groups to delete, skipping the system group.
      foreach (LayoutTreeGridItem layoutItem in layoutItems)
      {
        GroupItem groupItem = layoutItem as GroupItem;
        if (groupItem != null)
        {
          if (groupItem.IsSystemGroupItem)
            continue; // user wants to delete a system group, ignore it.
          groupItems.Add(groupItem);
        }
      }

      // Second pass skips system pages and pages within deleted groups.
      foreach (LayoutTreeGridItem layoutItem in layoutItems)
      {
        PageItem pageItem = layoutItem as PageItem;
        if (pageItem != null)
        {
          if (pageItem.InSystemGroup)
            systemPageItems.Add(pageItem);
          else
          {
            // Pages whose group is also being deleted are skipped, because deleting the group
            // covers them.
            if (groupItems.Contains(pageItem.GroupItem))
              continue;
            pageItems.Add(pageItem);
          }
        }
      }

      // Delete system pages;
      int countSystemPages = systemPageItems.Count;
      // Confirmation is asked only when views will actually be closed. Answering No cancels
      // everything, including group deletions and membership removals.
      if (countSystemPages > 0)
      {
        string msgT3 = 1 == countSystemPages ? Localization.LocalizeString("Permanently delete the selected layout?", 1494) : Localization.LocalizeString("Permanently delete the selected layouts?", 1495);
        string msgB3 = 1 == countSystemPages ? Localization.LocalizeString("Delete Layout", 1497) : Localization.LocalizeString("Delete Layouts", 1498);
        ShowMessageResult result = Dialogs.ShowMessage(msgT3, msgB3, ShowMessageButton.YesNo, ShowMessageIcon.Question);
        if (result == ShowMessageResult.No)
          return;
      }

      using (new PauseRhinoEventHandlers(this))
      {
        if (countSystemPages > 0)
        {
          RhinoPageView[] pageViews = systemPageItems.Select(x => x.PageView).ToArray();
          foreach (RhinoPageView pageView in pageViews)
          {
            if (pageView != null)
            {
              // On Windows the view is closed directly. Elsewhere the view is activated and closed
              // through a command, with RhinoApp.Wait before and after so pending work is
              // processed between the steps.
              if (HostUtils.RunningOnWindows)
              {
                pageView.Close();
              }
              else
              {
                SetActivePageView(pageView.RuntimeSerialNumber);
                RhinoApp.Wait();
                RhinoApp.RunScript("! _NoEcho _-CloseViewport _Yes", false);
                RhinoApp.Wait();
              }
            }
          }
        }

        int countGroups = groupItems.Count;
        if (countGroups > 0)
        {
          string undo1 = 1 == countGroups ? Localization.LocalizeString("Layout group - deleted", 2052) : Localization.LocalizeString("Layout groups - deleted", 2053);
          // All group deletions share one undo record, so a single undo restores them together.
          using (new RhinoDocUndoRecord(doc, undo1))
          {
            PageViewGroup[] pageGroups = groupItems.Select(x => x.PageGroup).ToArray();
            foreach (PageViewGroup pageGroup in pageGroups)
              doc.PageViewGroups.Delete(pageGroup, false);
          }
        }

        int countPages = pageItems.Count;
        if (countPages > 0)
        {
          foreach (PageItem pageItem in pageItems)
          {
            RhinoPageView pageView = pageItem.PageView;
            // Only the page's membership in its parent group's index is removed. The view and its
            // other memberships stay.
            pageView?.RemoveFromPageViewGroup(pageItem.GroupItem.Index);
          }
        }

        // The selection is cleared before the refill, so FillCollection has no deleted items to
        // try to restore.
        SelectedItems = Enumerable.Empty<object>();
        SelectedPageView = Enumerable.Empty<int>();

        FillCollection();
      }
    }

    // LAYOUT_PANEL: Create New Detail
    public void CreateNewDetail()
    {
      // The Detail command needs a page to be current, so nothing happens while a model view is
      // active.
      if (PageViewIsActiveView)
        RhinoApp.RunScript("! _NoEcho _Detail _Add", false);
    }

    // Returns true if move is allowed.  Returns false if not allowed. justTest should be set to true to only
    // check if moving is allowed and false to check and perform the move.
    public bool MoveLayoutItemsUpDown(bool moveUp, bool justTest)
    {
      // The same drag rules decide what can move. Groups move among groups, and pages move only
      // inside their shared parent group.
      if (!GetSelectedDragDropItems(out List<GroupItem> selectedGroups, out List<PageItem> selectedPages, out GroupItem parentGroup))
        return false;
      if (selectedGroups.Count > 0)
        return MoveGroupItemsUpDown(selectedGroups.ToArray(), moveUp, justTest);
      else if (selectedPages.Count > 0 && parentGroup != null)
        return MovePageItemsUpDown(selectedPages.ToArray(), parentGroup, moveUp, justTest);
      return false;
    }

    /// <summary>
    /// For groups, this method moves the page views in a given group.
    /// </summary>
    private bool MovePageItemsUpDown(PageItem[] selectedPageItems, GroupItem parentGroup, bool moveUp, bool justTest)
    {
      RhinoDoc doc = Document;
      if (doc == null || selectedPageItems == null || selectedPageItems.Length == 0 || parentGroup == null || parentGroup.Count == 0)
        return false;
      var xorderedPageItems = new List<PageItem>();
      xorderedPageItems.AddRange(selectedPageItems.OrderBy(x => x.PageNumber));
      PageItem[] orderedPageItems = xorderedPageItems.ToArray();
      // Verify there is somewhere to move in given direction.
      if (moveUp)
      {
        // Moving up is refused when the lowest-numbered selected page is already the first child
        // of its group. Moving down is refused when the highest-numbered selected page is already
        // the last child. Items are compared by reference.
        PageItem topItem = parentGroup.Children.First() as PageItem;
        if (topItem == null || topItem == orderedPageItems.First())
          return false;
      }
      else
      {
        PageItem bottomItem = parentGroup.Children.Last() as PageItem;
        if (bottomItem == null || bottomItem == orderedPageItems.Last())
          return false;
      }

      // If we're just testing, return "true" so the caller knows a move is allowed.
      if (justTest)
        return true;

      List<RhinoPageView> pageViews = orderedPageItems.Select(x => x.PageView).ToList();
      // Numbers are captured before any assignment, so each view is moved relative to its original
      // number.
      List<int> selectedPageNums = pageViews.Select(x => x.PageNumber).ToList();

      // This is recorded before the numbers change so undo restores the current order. It runs
      // outside the pause.
      RecordPageNumberUndo(Document);

      using (new PauseRhinoEventHandlers(this))
      {
        if (moveUp)
        {
          // Moving up assigns each selected view its old number minus one, in ascending order. For
          // example, selected pages 3 and 4 become 2 and 3.
          for (int i = 0; i < pageViews.Count; i++)
          {
            RhinoPageView pageView = pageViews[i];
            if (pageView != null)
              pageView.PageNumber = selectedPageNums[i] - 1;
          }
        }
        else
        {
          // Moving down runs from the highest page down, so a lower page never lands on the number
          // still held by a selected page that has not moved yet. For example, 3 and 4 become 5
          // and then 4.
          for (int i = selectedPageNums.Count - 1; i >= 0; i--)
          {
            RhinoPageView pageView = pageViews[i];
            if (pageView != null)
              pageView.PageNumber = selectedPageNums[i] + 1;
          }
        }

        FillCollection();

        return true;
      }
    }

    /// <summary>
    /// Moves the selected groups up or down among the groups.
    /// </summary>
    private bool MoveGroupItemsUpDown(GroupItem[] selectedGroupItems, bool moveUp, bool justTest)
    {
      RhinoDoc doc = Document;
      if (doc == null || selectedGroupItems == null || selectedGroupItems.Length == 0)
        return false;

      var xordered = new List<GroupItem>();
      xordered.AddRange(selectedGroupItems.OrderBy(x => x.PageGroup.SortIndex));
      GroupItem[] orderedGroupItems = xordered.ToArray();
      if (moveUp)
      {
        // Slot 0 of the collection is the system group, so the first movable group is at index 1.
        // Groups already at the top or bottom cannot move further.
        GroupItem topItem = LayoutItemCollection.Skip(1).First() as GroupItem;
        if (topItem == null || topItem == orderedGroupItems.First())
          return false;
      }
      else
      {
        GroupItem bottomItem = LayoutItemCollection.Last() as GroupItem;
        if (bottomItem == null || bottomItem == orderedGroupItems.Last())
          return false;
      }

      // If we're just testing, return "true" so the caller knows a move is allowed.
      if (justTest)
        return true;

      if (moveUp)
      {
        for (int i = 0; i < orderedGroupItems.Length; i++)
        {
          GroupItem groupItem = orderedGroupItems[i];
          if (groupItem != null)
          {
            // Groups move one slot in ascending order when going up and descending order when
            // going down, so adjacent selected groups shift as a block. For example, groups at 2
            // and 3 move up: 2 goes to 1, then 3 goes to 2.
            int index = LayoutItemCollection.IndexOf(groupItem);
            LayoutItemCollection.Move(index, index - 1);
          }
        }
      }
      else
      {
        for (int i = orderedGroupItems.Length - 1; i >= 0; i--)
        {
          GroupItem groupItem = orderedGroupItems[i];
          if (groupItem != null)
          {
            int index = LayoutItemCollection.IndexOf(groupItem);
            LayoutItemCollection.Move(index, index + 1);
          }
        }
      }

      ReloadData();
      // The new collection order is written to the document's sort indices with undo recorded.
      UpdatePageGroupSortIndices(true);
      return true;
    }

    public bool CanDragSelectedItems()
    {
      // This uses the same rule set as moving, so anything draggable can also be moved with the
      // buttons when space allows.
      return GetSelectedDragDropItems(out _, out _, out _);
    }

    public DragEffects CanDropSelectedItems(TreeGridViewDragInfo info, bool copyItems, out string description)
    {
      GroupItem tGroup = null;
      description = null;
      DragEffects result = DragEffects.None;
      if (info == null || (info.Item == null && info.Parent == null))
        return result;

      if (!GetSelectedDragDropItems(out List<GroupItem> sGroups, out List<PageItem> sPages, out GroupItem sParent))
        return result;

      // There are three cases. In the first, pages are dropped onto a non-system group. The drop
      // is refused if any page is already a member. It is a copy when the pages come from the
      // system group or a copy is requested, and a move otherwise.
      if (info.Position == GridDragPosition.Over)
      {
        if (info.Item != null && (tGroup = info.Item as GroupItem) != null && !tGroup.IsSystemGroupItem && sPages.Count > 0 && sParent != null)
        {
          foreach (PageItem pageItem in sPages)
          {
            if (tGroup.IsMember(pageItem.PageViewSerialNumber))
              return result; // already a member of the group, cannot copy/move.
          }

          // Our liberal interpretation of system here causes us to do COPY instead of MOVE always
          if (sParent.IsSystemGroupItem || copyItems)
          {
            description = Localization.LocalizeString("Copy to Group", 3607);
            result = DragEffects.Copy;
          }
          else
          {
            description = Localization.LocalizeString("Move to Group", 3608);
            result = DragEffects.Move;
          }
        }
      }
      else if (sPages.Count > 0 && sParent != null)
      {
        // In the second case, pages are dropped between rows, which only reorders them. The target
        // row must be a page under the same parent as the selection, so pages cannot be reordered
        // across groups this way.
        PageItem pageItem = info.Item as PageItem;
        if (pageItem != null && pageItem.Parent == sParent)
        {
          if (sPages.Count > 1)
            description = Localization.LocalizeString("Move Layouts", 2055);
          else
            description = Localization.LocalizeString("Move Layout", 2056);
          result = DragEffects.Move;
        }
      }
      else
      {
        if (sGroups.Count > 0)
        {
          GroupItem groupItem = info.Item as GroupItem;
          if (groupItem != null)
          {
            // In the third case, groups are dropped between rows. Only a group row is a valid
            // target, and a drop before index 0 is refused.
            if (info.Position != GridDragPosition.Before || info.InsertIndex != 0) // Don't move groups before the system group
            {
              if (sGroups.Count > 1)
                description = Localization.LocalizeString("Move Groups", 2057);
              else
                description = Localization.LocalizeString("Move Group", 2058);
              result = DragEffects.Move;
            }
          }
        }
      }

      return result;
    }

    public void DropSelectedItems(TreeGridViewDragInfo info, bool copyItems)
    {
      if (info == null)
        return;

      // An Over drop changes group membership. Any other position reorders items.
      if (info.Position == GridDragPosition.Over)
        DropSelectedItemsOver(info, copyItems);
      else
        DropSelectedItemsInsert(info, copyItems);
    }

    private void DropSelectedItemsOver(TreeGridViewDragInfo info, bool copyItems)
    {
      // The drop is re-validated, because the selection or the tree may have changed since the
      // drag began.
      DragEffects dragEffects = CanDropSelectedItems(info, copyItems, out string _);
      if (dragEffects == DragEffects.None)
        return;

      RhinoDoc doc = Document;
      if (doc == null)
        return;

      if (!GetSelectedDragDropItems(out List<GroupItem> sGroups, out List<PageItem> sPages, out GroupItem sParent))
        return;

      using (new PauseRhinoEventHandlers(this))
      {
        GroupItem tGroup = null;
        if (info.Item != null && (tGroup = info.Item as GroupItem) != null && !tGroup.IsSystemGroupItem && sPages.Count > 0 && sParent != null)
        {
          if (!tGroup.Expanded)
          {
            // The target is expanded both in the tree and in the document group, so the dropped
            // pages are visible and the state is saved.
            tGroup.Expanded = true;
            tGroup.PageGroup.IsExpanded = true;
          }

          List<PageItem> newPageItems = new List<PageItem>();

          int groupIndex = tGroup.Index;

          foreach (PageItem pageItem in sPages)
          {
            RhinoPageView pageView = pageItem.PageView;
            if (pageView != null)
            {
              pageView.AddToPageViewGroup(groupIndex);

              PageItem newPageItem = new PageItem(pageView);
              newPageItems.Add(newPageItem);
              tGroup.Children.Add(newPageItem);

              // For a move, the page leaves its source group in the document and in the tree.
              // Pages from the system group are always copied, because system membership is not a
              // document group.
              if (!copyItems && !sParent.IsSystemGroupItem)
              {
                pageView.RemoveFromPageViewGroup(sParent.Index);
                sParent.Children.Remove(pageItem);
              }
            }
          }

          // Children are rebuilt in page-number order. For example, a target holding pages 2 and 7
          // that receives page 4 becomes 2, 4, 7.
          PageItem[] orderedPageItems = tGroup.Children.OfType<PageItem>().OrderBy(x => x.PageNumber).ToArray();
          tGroup.Children.Clear();
          foreach (PageItem pageItem in orderedPageItems)
            tGroup.Children.Add(pageItem);
          ReloadData();

          var newRows = new List<int>();
          foreach (PageItem pageItem in newPageItems)
          {
            int row = LayoutItemCollection.FindPageItemRow(tGroup.Id, pageItem.PageViewSerialNumber);
            if (row > 0)
              newRows.Add(row);
          }
          SelectedPageView = newRows.Count() > 0 ? newRows : new List<int>();
        }
      }
    }

    private void DropSelectedItemsInsert(TreeGridViewDragInfo info, bool copyItems)
    {
      DragEffects dragEffects = CanDropSelectedItems(info, copyItems, out string _);
      if (dragEffects == DragEffects.None)
        return;

      RhinoDoc doc = Document;
      if (doc == null)
        return;

      if (!GetSelectedDragDropItems(out List<GroupItem> sGroups, out List<PageItem> sPages, out GroupItem sParent))
        return;

      using (new PauseRhinoEventHandlers(this))
      {
        if (sPages.Count > 0 && sParent != null)
        {
          RecordPageNumberUndo(Document);

          // The insert index is clamped to a valid child, and a drop past the end means after the
          // last child. For example, with 4 children, InsertIndex 4 clamps to 3, and the target
          // page's number gets +1.
          int insertIndex = RhinoMath.Clamp(info.InsertIndex, 0, sParent.Count - 1);
          bool afterItem = info.InsertIndex >= sParent.Count;
          if (sParent.Children[insertIndex] is PageItem tPageItem)
          {
            RhinoPageView tPageView = tPageItem.PageView;
            if (tPageView != null)
            {
              int pageNumber = tPageView.PageNumber;
              if (afterItem)
                pageNumber++;
              foreach (PageItem sPageItem in sPages)
              {
                RhinoPageView sPageView = sPageItem.PageView;
                if (sPageView != null)
                {
                  // When the target number is above a dragged page's current number, it is
                  // decremented first, because that page leaves a gap ahead of the target. For
                  // example, dragging page 2 to target page 5 gives page 2 the number 4, and the
                  // next dragged page gets 5.
                  if (pageNumber > sPageView.PageNumber)
                    pageNumber--;
                  sPageView.PageNumber = pageNumber;
                  pageNumber++;
                }
              }
            }
          }
        }
        else if (sGroups.Count > 0)
        {
          // The range starts at 1 so no group is ever moved into the system group's slot 0. Each
          // group then takes the next slot, which keeps the selected groups in order.
          int insertIndex = RhinoMath.Clamp(info.InsertIndex, 1, this.LayoutItemCollection.Count - 1);
          bool afterItem = info.InsertIndex >= this.LayoutItemCollection.Count;
          foreach (GroupItem sGroupItem in sGroups)
          {
            int groupIndex = this.LayoutItemCollection.IndexOf(sGroupItem);
            if (afterItem)
            {
              this.LayoutItemCollection.Remove(sGroupItem);
              this.LayoutItemCollection.Add(sGroupItem);
            }
            else
            {
              this.LayoutItemCollection.Move(groupIndex, insertIndex++);
            }
          }
          UpdatePageGroupSortIndices(true);
        }

        // The collection is rebuilt from the document, so the tree reflects the new page numbers
        // and group sort indices.
        FillCollection();
      }
    }

    public void MovePagesToIndex(int index)
    {
      PageItem[] pageItems = GetSelectedPageItems();
      int count = pageItems.Length;
      if (0 == count)
        return;

      // Views are taken in ascending page order, so the target numbers are assigned from lowest to
      // highest.
      List<RhinoPageView> pageViews = pageItems.Select(x => x.PageView).ToList();

      RecordPageNumberUndo(Document);

      foreach (RhinoPageView pageView in pageViews)
      {
        if (pageView != null)
        {
          // This is the same gap rule as DropSelectedItemsInsert. For example, index 1 with
          // selected pages 3 and 4 gives 1 and 2. Unlike the drop path, this runs without pausing
          // events and only asks the view to redraw.
          if (index > pageView.PageNumber)
            index--;
          pageView.PageNumber = index;
          index++;
        }
      }
      ReloadData();
    }

    public void ChangePageGroupExpanded(GroupItem groupItem, bool setExpanded)
    {
      RhinoDoc doc = Document;
      if (doc == null || groupItem == null)
        return;

      string undoString = setExpanded ? Localization.LocalizeString("Layout group - expanded", 2059) : Localization.LocalizeString("Layout group - collapsed", 2060);

      // The system group has no document group, so collapsing it changes nothing in the document.
      // The view still reloads.
      if (!groupItem.IsSystemGroupItem)
      {
        using (new PauseRhinoEventHandlers(this))
        using (new RhinoDocUndoRecord(doc, undoString))
        {
          PageViewGroup group = groupItem.PageGroup;
          if (group != null && !group.IsDeleted)
          {
            // The property is written only when it changes, so an unchanged state does not modify
            // the group inside the undo record.
            if (group.IsExpanded != setExpanded)
              group.IsExpanded = setExpanded;
          }
        }
      }

      ReloadData();
    }

    public void ChangePageGroupExpanded(bool setExpanded, bool allGroups)
    {
      RhinoDoc doc = Document;
      if (doc == null)
        return;

      string undoString = setExpanded ? Localization.LocalizeString("Layout group - expanded", 2061) : Localization.LocalizeString("Layout group - collapsed", 2062);

      using (new PauseRhinoEventHandlers(this))
      using (new RhinoDocUndoRecord(doc, undoString))
      {
        // Either every group or the selected groups are changed under one undo record.
        GroupItem[] groupItems = allGroups ? LayoutItemCollection.AllGroupItems() : GetSelectedGroupItems();
        foreach (GroupItem groupItem in groupItems)
        {
          if (!groupItem.IsSystemGroupItem)
          {
            PageViewGroup group = groupItem.PageGroup;
            // Deleted groups and groups already in the requested state are skipped entirely, and
            // their tree flag is not set either. The system group only has its tree flag changed.
            if (group == null || group.IsDeleted || group.IsExpanded == setExpanded)
              continue;
            group.IsExpanded = setExpanded;
          }
          groupItem.Expanded = setExpanded;
        }

        ReloadData();
      }
    }

    public void ChangePageViewName(PageItem pageItem)
    {
      if (pageItem == null)
        return;

      RhinoPageView pageView = pageItem.PageView;
      if (pageView == null)
        return;

      // The edited text comes from the tree item. An empty, unchanged or invalid name restores the
      // item's display from the model and writes nothing.
      string name = pageItem.DisplayName?.Trim();

      if (string.IsNullOrEmpty(name))
      {
        ResetItemDisplayName(pageItem);
        return;
      }

      if (string.Equals(pageView.PageName, name, StringComparison.Ordinal))
      {
        ResetItemDisplayName(pageItem);
        return;
      }

      if (!ModelComponent.IsValidComponentName(name))
      {
        ResetItemDisplayName(pageItem);

        string msg1 = Rhino.UI.Localization.LocalizeString("The layout name you specified is not valid.\nSpecify a different layout name.", 2063);
        string msg2 = Rhino.UI.Localization.LocalizeString("Rename Layout", 2361);
        MessageBox.Show(RhinoEtoApp.MainWindow, msg1, msg2, MessageBoxType.Error);
        return;
      }

      using (new PauseRhinoEventHandlers(this))
      {
        pageView.PageName = name;
        // One view can appear under several groups, so every item showing it is refreshed, not
        // just the one edited.
        PageItem[] pageItems = LayoutItemCollection.PageItems(pageView.RuntimeSerialNumber);
        foreach (PageItem aPageItem in pageItems)
          ResetItemDisplayName(aPageItem);
      }
    }

    public void ChangePageGroupName(GroupItem groupItem)
    {
      RhinoDoc doc = Document;
      if (doc == null || groupItem == null)
        return;

      PageViewGroup group = groupItem.PageGroup;
      // Deleted and reference groups cannot be renamed, and the edit is dropped without restoring
      // the display.
      if (group == null || group.IsDeleted || group.IsReference)
        return;

      string name = groupItem.DisplayName?.Trim();
      if (string.IsNullOrEmpty(name))
      {
        ResetItemDisplayName(groupItem);
        return;
      }

      if (string.Equals(group.Name, name, StringComparison.Ordinal))
      {
        ResetItemDisplayName(groupItem);
        return;
      }

      if (!ModelComponent.IsValidComponentName(name))
      {
        ResetItemDisplayName(groupItem);

        string msg1 = Localization.LocalizeString("The layout group name you specified is not valid.\nSpecify a different layout group name.", 2362);
        string msg2 = Localization.LocalizeString("Rename Layout Group", 2831);
        MessageBox.Show(RhinoEtoApp.MainWindow, msg1, msg2, MessageBoxType.Error);
        return;
      }

      PageViewGroup duplicate = doc.PageViewGroups.FindName(name);
      // A name held by another group is refused, while a match on the same id is allowed.
      if (duplicate != null && duplicate.Id != group.Id)
      {
        ResetItemDisplayName(groupItem);

        string msg1 = Localization.LocalizeString("A layout group with the name you specified already exists.\nSpecify a different layout group name.", 2832);
        string msg2 = Localization.LocalizeString("Rename Layout Group", 3271);
        MessageBox.Show(RhinoEtoApp.MainWindow, msg1, msg2, MessageBoxType.Error);
        return;
      }

      using (new PauseRhinoEventHandlers(this))
      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Layout group - change name", 3283)))
      {
        // The group is edited through a copy: its attributes are cloned, the name is changed, and
        // Modify replaces the stored group by id inside the undo record.
        PageViewGroup newGroup = new PageViewGroup();
        newGroup.CopyAttributesFrom(group);
        newGroup.Name = name;
        doc.PageViewGroups.Modify(newGroup, group.Id, true);
        ResetItemDisplayName(groupItem);
      }
    }

    public void ChangePageViewDescription(PageItem pageItem)
    {
      if (pageItem == null)
        return;

      RhinoPageView pageView = pageItem.PageView;
      if (pageView == null)
        return;

      string description = string.Empty;
      // A null description becomes empty, so clearing the text removes the description. Unlike
      // names, an empty description is valid.
      if (pageItem.DisplayDescription != null)
        description = pageItem.DisplayDescription.Trim();

      if (string.Equals(pageView.Description, description, StringComparison.Ordinal))
      {
        ResetItemDisplayDescription(pageItem);
        return;
      }

      using (new PauseRhinoEventHandlers(this))
      {
        pageView.Description = description;
        // Every item showing this view gets the new description.
        PageItem[] pageItems = LayoutItemCollection.PageItems(pageView.RuntimeSerialNumber);
        foreach (PageItem aPageItem in pageItems)
          ResetItemDisplayDescription(aPageItem);
      }
    }

    public void ChangePageGroupDescription(GroupItem groupItem)
    {
      RhinoDoc doc = Document;
      if (doc == null || groupItem == null)
        return;

      PageViewGroup group = groupItem.PageGroup;
      if (group == null)
        return;

      string description = string.Empty;
      // Null becomes empty here as well, and the text is trimmed before it is compared with the
      // stored description.
      if (groupItem.DisplayDescription != null)
        description = groupItem.DisplayDescription.Trim();

      if (string.Equals(group.Description, description, StringComparison.Ordinal))
      {
        ResetItemDisplayDescription(groupItem);
        return;
      }

      using (new PauseRhinoEventHandlers(this))
      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Layout group - change description", 3382)))
      {
        // Descriptions use the same copy-and-Modify pattern as renaming, with its own undo record.
        PageViewGroup newGroup = new PageViewGroup();
        newGroup.CopyAttributesFrom(group);
        newGroup.Description = description;
        doc.PageViewGroups.Modify(newGroup, group.Id, true);
        ResetItemDisplayDescription(groupItem);
      }
    }

    private void ResetItemDisplayName(LayoutTreeGridItem layoutItem, bool reload = true)
    {
      if (layoutItem != null)
      {
        // The display text is reset from the model. On macOS only that item reloads; elsewhere the
        // whole tree redraws.
        layoutItem.SetDisplayName();
        if (reload)
        {
          if (HostUtils.RunningOnOSX)
            ReloadItem(layoutItem, false);
          else
            ReloadData();
        }
      }
    }

    private void ResetItemDisplayDescription(LayoutTreeGridItem layoutItem, bool reload = true)
    {
      if (layoutItem != null)
      {
        // This mirrors ResetItemDisplayName for the description column.
        layoutItem.SetDisplayDescription();
        if (reload)
        {
          if (HostUtils.RunningOnOSX)
            ReloadItem(layoutItem, false);
          else
            ReloadData();
        }
      }
    }

    public void ChangePageViewProperties()
    {
      PageItem[] pageItems = GetSelectedPageItems();
      if (1 == pageItems.Length)
      {
        PageItem pageItem = pageItems.FirstOrDefault();
        if (pageItem != null)
        {
          // The layout is made current first, and Wait lets the activation finish before the
          // LayoutProperties command runs on it.
          if (!pageItem.IsActiveLayout)
          {
            SetActivePageView(pageItem.PageViewSerialNumber);
            RhinoApp.Wait();
          }
          RhinoApp.RunScript("! _NoEcho _LayoutProperties", false);
        }
      }
    }

    public void ImportPageViews()
    {
      RhinoDoc doc = Document;
      if (doc == null)
        return;

      RhinoPageView[] originalPageViews = doc.Views.GetPageViews();

      using (new PauseRhinoEventHandlers(this))
      {
        RhinoApp.RunScript("! _NoEcho _ImportLayout", false);
        RhinoPageView[] newPageViews = doc.Views.GetPageViews();
        // The tree is refilled only when the number of page views changed, so an import that adds
        // nothing leaves the panel untouched.
        if (originalPageViews.Length != newPageViews.Length)
          FillCollection();
      }
    }

    public void PrintPageViews()
    {
      // This static list is shared with the print dialog. It is emptied before and after printing,
      // so other ways of opening the dialog see no leftover selection.
      PrintOptionsViewModel.LayoutsPanelSelectedPages = new List<uint>();
      LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
      if (layoutItems.Length == 0)
      {
        RhinoApp.RunScript("! _Print", false);
      }
      else
      {
        List<uint> allSerialNumbers = new List<uint>();
        List<GroupItem> processedGroups = new List<GroupItem>();
        foreach (LayoutTreeGridItem layoutItem in layoutItems)
        {
          GroupItem groupItem = layoutItem as GroupItem;
          // Special case: if a group is selected, select all pages in the group.
          if (groupItem != null && groupItem.Count > 0)
          {
            // A selected group contributes all its pages. A page is skipped when its group was
            // taken earlier in the selection. An empty group falls through to the page branch, and
            // that cast fails, so it adds nothing.
            List<uint> pageSerialNumbers = groupItem.Children.OfType<PageItem>().Select(x => x.PageViewSerialNumber).ToList();
            allSerialNumbers.AddRange(pageSerialNumbers);
            // Mark groupItem as processed so child pages aren't added again
            processedGroups.Add(groupItem);
          }
          else
          {
            PageItem pageItem = layoutItem as PageItem;
            if (pageItem != null)
            {
              // Only add the page if the parent group wasn't added in the condition above ^
              if (!processedGroups.Contains(pageItem.GroupItem))
                allSerialNumbers.Add(pageItem.PageViewSerialNumber);
            }
          }
        }

        if (allSerialNumbers.Count > 0)
          PrintOptionsViewModel.LayoutsPanelSelectedPages = allSerialNumbers;
        else
          PrintOptionsViewModel.LayoutsPanelSelectedPages = new List<uint>();

        RhinoApp.RunScript("! _Print", false);
        // Reset list to be empty in case the Print dialog is invoked by another method
        // that needs the list to be empty so 'only pages with test objects' can be used
        PrintOptionsViewModel.LayoutsPanelSelectedPages = new List<uint>();
      }
    }

    public void Help()
    {
      RhinoHelp.Show("Commands/Layouts.htm");
    }

    #endregion

    void UpdatePageGroupSortIndices(bool recordUndo)
    {
      RhinoDoc doc = Document;
      if (doc == null)
        return;

      // Nothing is written when there are no groups. Otherwise the collection's group order is
      // passed as a native integer array, which the using block releases after the call.
      int[] groupItemIndices = LayoutItemCollection.GroupItemIndices;
      if (groupItemIndices.Length > 0)
      {
        using (SimpleArrayInt indices = new SimpleArrayInt(groupItemIndices))
        {
          IntPtr pIndices = indices.ConstPointer();
          UnsafeNativeMethods.CRhinoPageViewGroupTable_UpdateSortIndices(doc.RuntimeSerialNumber, pIndices, recordUndo);
        }
      }
    }

    private void RaiseControlPropertyChanged()
    {
      // This code gets called a lot, always make it as effecient as you can.
      RaisePropertyChanged("ItemsSelected");              // items selected in the collection
      // Each name raised here makes bound controls re-read that getter. MoveUpEnabled and
      // MoveDownEnabled run the full drag checks on every call.
      RaisePropertyChanged("OneItemSelected");            // An 'Item' is a groupItem or a pageItem
      RaisePropertyChanged("OnePageItemSelected");        // One item, and it is an actual page (this is a subset of groups and pages)
      RaisePropertyChanged("DeletedEnabled");             // Deleted button is only enabled if something is selected.
      RaisePropertyChanged("RenameEnabled");              // Same with the rename button
      RaisePropertyChanged("MoveUpEnabled");              // MonUp/MoveDown buttons need to be considered only in special cases
      RaisePropertyChanged("MoveDownEnabled");            // if only one item is selected or multiple+contiguous pages selected
      RaisePropertyChanged("PageViewIsActiveView");       // Active vs. selected is a subtle but significant difference
      RaisePropertyChanged("HaveLayoutItems");            // We're trying to convince users there is a global collection of views
      RaisePropertyChanged("StatusBarMessage");           // status bar
    }

    public bool ItemsSelected { get => GetSelectedLayoutItems().Length > 0; }

    public bool OneItemSelected { get => GetSelectedLayoutItems().Length == 1; }

    /// <summary>
    /// True only when the single selected item is a page rather than a group.
    /// </summary>
    public bool OnePageItemSelected { get => OneItemSelected && GetSelectedPageItems().Length == 1; }

    /// <summary>
    /// Delete is disabled as soon as the system group is part of the selection, even alongside
    /// other items.
    /// </summary>
    public bool DeletedEnabled { get => ItemsSelected && !SystemGroupItemSelected; }

    public bool RenameEnabled { get => OneItemSelected && !SystemGroupItemSelected; }

    /// <summary>
    /// justTest is true, so this getter only checks the move and never moves anything.
    /// </summary>
    public bool MoveUpEnabled { get => MoveLayoutItemsUpDown(true, true); }

    public bool MoveDownEnabled { get => MoveLayoutItemsUpDown(false, true); }

    /// <summary>
    /// Counts top-level entries, so a collection holding only the system group still counts as
    /// having items.
    /// </summary>
    public bool HaveLayoutItems { get => this.LayoutItemCollection.Count > 0; }

    public bool SystemGroupItemSelected
    {
      get
      {
        LayoutTreeGridItem[] layoutItems = GetSelectedLayoutItems();
        foreach (LayoutTreeGridItem layoutItem in layoutItems)
        {
          if (layoutItem != null)
          {
            // The system group is recognized by its item type, not by IsSystemGroupItem.
            if (layoutItem is SystemGroupItem systemGroupItem)
              return true;
          }
        }
        return false;
      }
    }

    // 'Active' is found within the document (and evaluated in real time) while
    // 'selected' is a UI construct.
    public bool PageViewIsActiveView
    {
      get
      {
        RhinoDoc doc = Document;
        if (doc != null)
        {
          RhinoView view = doc.Views.ActiveView;
          // Read live from the document on each access, so it follows activations made outside the
          // panel.
          if (view != null && (view is RhinoPageView))
            return true;
        }
        return false;
      }
    }

    #region label providers
    /// <summary>
    /// Each label is localized again on every read and is never cached.
    /// </summary>
    public static string Title { get { return Localization.LocalizeString("Layouts", 1493); } }
    public static string NewTooltip { get { return Localization.LocalizeString("New Layout...", 1500); } }
    public static string CopyTooltip { get { return Localization.LocalizeString("Duplicate Layout", 1543); } }
    public static string NewDetailTooltip { get { return Localization.LocalizeString("New Detail", 2865); } } 
    public static string NewLayoutGroupTooltip { get { return Localization.LocalizeString("New Group", 3383); } }
    public static string DeleteTooltip { get { return Localization.LocalizeString("Delete", 1544); } }
    public static string MoveUpTooltip { get { return Localization.LocalizeString("Move Up", 1585); } }
    public static string MoveDownTooltip { get { return Localization.LocalizeString("Move Down", 1749); } }
    public static string PropertiesTooltip { get { return Localization.LocalizeString("Properties...", 1750); } }
    public static string ImportTooltip { get { return Localization.LocalizeString("Import...", 1751); } }
    public static string HelpTooltip { get { return Localization.LocalizeString("Help", 1752); } }
    public static string PrintTooltip { get { return Localization.LocalizeString("Print", 725); } }
    public static string SearchPlaceholder { get { return Localization.LocalizeString("Search", 1753); } }

    public static string SetCurrentMenu { get { return Localization.LocalizeString("Set Current", 1754); } }
    public static string CopyMenu { get { return Localization.LocalizeString("Duplicate Layout", 1996); } }
    public static string DeleteMenu { get { return Localization.LocalizeString("Delete", 1756); } }
    public static string RenameMenu { get { return Localization.LocalizeString("Rename", 1757); } }
    public static string NewDetailMenu { get { return Localization.LocalizeString("New Detail", 2347); } }
    public static string PrintMenu { get { return Localization.LocalizeString("Print...", 2348); } }
    public static string PropertiesMenu { get { return Localization.LocalizeString("Properties...", 1758); } }
    public static string CreateMenu { get { return Localization.LocalizeString("New Layout...", 1759); } }

    public static string SortMenu { get { return Localization.LocalizeString("Sort", 1855); } }
    public static string SortAscendingMenu { get { return Localization.LocalizeString("Sort Ascending", 1857); } }
    public static string SortDecendingMenu { get { return Localization.LocalizeString("Sort Descending", 1896); } }
    public static string ListViewMenu { get { return Localization.LocalizeString("List", 1898); } }
    public static string ThumbViewMenu { get { return Localization.LocalizeString("Thumbnail", 1899); } }
    public static string NameColumnHeaderText { get { return Localization.LocalizeString("Layout", 1900); } }
    public static string SizeColumnHeaderText { get { return Localization.LocalizeString("Size", 1901); } }
    public static string DescriptionColumnHeaderText { get { return Localization.LocalizeString("Description", 3384); } }
    #endregion
  }
}
