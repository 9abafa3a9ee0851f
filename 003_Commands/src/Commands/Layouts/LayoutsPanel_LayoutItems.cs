/*
 * Builds and queries the tree shown in a layouts panel: a system group that lists every page view
 * of a document, followed by one node for each page view group with the pages that belong to it.
 * LayoutItemCollection.Fill clears the tree and rebuilds it from the document, keeping only pages
 * whose serial numbers are in a FilteredViews set when that set is non-empty. Items hold only
 * identifiers (document and page view serial numbers, group Ids) and look up the live Rhino
 * objects on every property read, so they yield null or -1 once those objects are gone. The row
 * lookups turn items into flattened row indices, where a collapsed group takes one row and an
 * expanded group takes one row plus one per child. PauseRhinoEventHandlers switches off a view
 * model's event processing for the span of a using block.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;

using Commands.ViewModels;

namespace Commands.Commands.Layouts
{
    /* This class stops the view model from processing Rhino events
     * while some portion of the code is executing.
     */
    internal class PauseRhinoEventHandlers : IDisposable
    {
        private readonly LayoutsPanelViewModel m_viewModel;

        /// <summary>
        /// Meant for a using block: the constructor clears ProcessRhinoEvents and Dispose sets it
        /// back. A null view model makes both steps do nothing.
        /// </summary>
        public PauseRhinoEventHandlers(LayoutsPanelViewModel viewModel)
        {
            m_viewModel = viewModel;
            if (m_viewModel != null) m_viewModel.ProcessRhinoEvents = false;
        }

        public void Dispose()
        {
            // Sets the flag to true rather than restoring a saved value, so with nested pauses the
            // first Dispose turns processing back on.
            if (m_viewModel != null) m_viewModel.ProcessRhinoEvents = true;
        }
    }

    /* A dictionary that maps page view serial numbers to page numbers. */
    internal class PageNumberUndoRecord : Dictionary<uint, int>
    {
        public PageNumberUndoRecord() { }
    }

    /* A helper class to manage the visib. toggle data
     * that I want to feed to the TreeGrid.
     */
    internal class FilteredViews : HashSet<uint>
    {
        private readonly uint m_documentSerialNumber;
        private string m_filter_text = string.Empty;

        /// <summary>
        /// The set starts empty, and Fill reads an empty set as no filter, so every page is shown
        /// until FilterText is given text that matches something.
        /// </summary>
        public FilteredViews(uint documentSerialNumber)
        {
            m_documentSerialNumber = documentSerialNumber;
        }

        public uint DocumentSerialNumber { get => m_documentSerialNumber; }


        /* filter to use when toggling the visibility of the Layout Items.
         * If the Name of a LayoutItem contains this text, then it can
         * be visible, otherwise it is hidden.
         */
        public string FilterText
        {
            get => m_filter_text;
            // Rebuilds the set from the document's current page views each time the text is
            // assigned. Pages added later are not in the set until the text is assigned again.
            set
            {
                m_filter_text = value;
                Clear();

                // Empty or null text leaves the set cleared, which Fill treats as showing all
                // pages. Text that matches no page also leaves it empty, with the same result.
                if (!string.IsNullOrEmpty(m_filter_text))
                {
                    var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
                    if (doc != null)
                    {
                        var views = doc.Views.GetPageViews();
                        foreach (var view in views)
                        {
                            var name = view.PageName;
                            // Text containing * or ? must match the whole page name as a wildcard
                            // pattern, so "Sheet*" keeps "sheet 2" but "Sheet" alone keeps any
                            // name that contains "sheet" anywhere, ignoring case.
                            bool is_visible = m_filter_text.Contains('*') || m_filter_text.Contains('?')
                                ? name.WildcardMatchIgnoreCase(m_filter_text)
                                : name.IndexOf(m_filter_text, StringComparison.OrdinalIgnoreCase) >= 0;
                            if (is_visible) Add(view.RuntimeSerialNumber);
                        }
                    }
                }
            }
        }

        public bool IsVisible(uint pageViewSerialNumber)
        {
            return Contains(pageViewSerialNumber);
        }
    }

    internal static class ExtensionMethods
    {
        /// <summary>
        /// Turns a simple wildcard pattern into an anchored regex. Escape first turns * and ? into
        /// \* and \?, which the next step replaces, so every other character of the pattern matches
        /// literally. For example "Sheet?" becomes "^Sheet.$", which matches "sheet1" but not
        /// "Sheet10".
        /// </summary>
        public static bool WildcardMatchIgnoreCase(this string input, string pattern)
        {
            // Escape the regex pattern to avoid unintended regex matches
            string regexPattern = System.Text.RegularExpressions.Regex.Escape(pattern);
            regexPattern = regexPattern
                .Replace("\\*", ".*")  // `*` matches any sequence of characters
                .Replace("\\?", ".");  // `?` matches a single character
            // The anchors force a match of the whole input instead of a match anywhere inside it.
            regexPattern = "^" + regexPattern + "$";

            // Perform a case-insensitive match
            return System.Text.RegularExpressions.Regex.IsMatch(input, regexPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }
    }

    internal class LayoutItemCollection : TreeGridItemCollection
    {
        /// <summary>
        /// Rebuilds the tree from scratch. Because Clear runs first, GetOrAddSystemGroup always
        /// makes a new system group and adds it as the first top-level item. A null document or
        /// filter leaves the collection empty.
        /// </summary>
        public void Fill(RhinoDoc doc, FilteredViews filteredViews)
        {
            Clear();

            if (doc != null && filteredViews != null)
            {
                // Only a non-empty filter set restricts which pages are added; an empty set lets
                // every page through.
                bool has_serial_numbers = filteredViews.Count > 0;

                // With no page views and no groups the collection stays empty, and no system group
                // is made.
                if (doc.Views.PageViewCount > 0 || doc.PageViewGroups.Count > 0)
                {
                    var systemGroup = GetOrAddSystemGroup(doc);
                    var pageViews = systemGroup.GetMembers();
                    foreach (var pageView in pageViews)
                    {
                        if (!has_serial_numbers || filteredViews.IsVisible(pageView.RuntimeSerialNumber))
                        {
                            var pageItem = new PageItem(pageView);
                            systemGroup.Children.Add(pageItem);
                        }
                    }

                    if (has_serial_numbers)
                    {
                        // SetExpanded is used here instead of the Expanded setter, so expanding
                        // for a filter result is not written to the persisted panel setting.
                        if (0 < systemGroup.Count) systemGroup.SetExpanded(true);
                    }

                    if (doc.PageViewGroups.Count > 0)
                    {
                        // GetSorted yields indices into PageViewGroups in display order. The range
                        // check skips any index that lies outside the table.
                        var sorted = doc.PageViewGroups.GetSorted();
                        foreach (var sort_index in sorted)
                        {
                            if (sort_index >= 0 && sort_index < doc.PageViewGroups.Count)
                            {
                                var group = doc.PageViewGroups[sort_index];
                                // Deleted and reference groups get no node.
                                if (group == null || group.IsDeleted || group.IsReference)
                                {
                                    continue;
                                }

                                var groupItem = new GroupItem(group);
                                // A page can appear both under the system group and under a user
                                // group, so one page view may have more than one PageItem.
                                var pageViews2 = groupItem.GetMembers();
                                foreach (var pageView in pageViews2)
                                {
                                    if (!has_serial_numbers || filteredViews.IsVisible(pageView.RuntimeSerialNumber))
                                    {
                                        var pageItem = new PageItem(pageView);
                                        groupItem.Children.Add(pageItem);
                                    }
                                }
                                if (has_serial_numbers)
                                {
                                    // When filtering, a group with matching pages is expanded. A
                                    // group with no matches is still added, collapsed or as it
                                    // was, with no children.
                                    if (0 < groupItem.Count) groupItem.Expanded = true;
                                }
                                Add(groupItem);
                            }
                        }
                    }
                }
            }
        }

        public int RowCount
        {
            // The number of visible rows, counting the children of expanded items, which is the
            // index space used by the row lookups below.
            get => this.GetExpandedRowCount();
        }

        public SystemGroupItem SystemGroup
        {
            get
            {
                // Finds the system group by type alone. After Fill it is always the first item,
                // but this scans the whole top level.
                foreach (var item in this)
                {
                    if (item is SystemGroupItem systemGroupItem) // Is this the Systemwide Layout GroupItem?
                    {
                        return systemGroupItem;
                    }
                }
                return null; // Doesn't exist yet. It gets added later.
            }
        }

        /// <summary>
        /// Returns null only for a null document; otherwise reuses the existing system group or
        /// creates one and appends it.
        /// </summary>
        public SystemGroupItem GetOrAddSystemGroup(RhinoDoc doc)
        {
            if (doc != null)
            {
                var systemGroup = SystemGroup;
                if (systemGroup == null)
                {
                    systemGroup = SystemGroupItem.Create(doc.RuntimeSerialNumber);
                    Add(systemGroup);
                }
                return systemGroup;
            }
            return null;
        }

        /// <summary>
        /// Only top-level items are examined, so the system group is included, since it derives
        /// from GroupItem, and PageItems nested under groups are not.
        /// </summary>
        public GroupItem[] AllGroupItems()
        {
            var groups = new List<GroupItem>(Count);
            foreach (var item in this)
            {
                if (item is GroupItem group) groups.Add(group);
            }

            return groups.ToArray();
        }

        public PageItem[] AllPageItems()
        {
            var pages = new List<PageItem>(Count);
            foreach (var item in this)
            {
                if (item is PageItem page) pages.Add(page);
            }

            return pages.ToArray();
        }

        /// <summary>
        /// Only pages under the system group that passed the last Fill filter are returned, ordered
        /// by page number; an empty array comes back if there is no system group or it has no
        /// children.
        /// </summary>
        public RhinoPageView[] AllPageViews()
        {
            var systemGroup = SystemGroup;
            if (systemGroup != null && systemGroup.Count > 0)
            {
                var pages = systemGroup.Children.OfType<PageItem>().Select(x => x.PageView).ToList();
                if (pages.Count > 1) pages.Sort((x, y) => x.PageNumber.CompareTo(y.PageNumber));
                return pages.ToArray();
            }

            return Array.Empty<RhinoPageView>();
        }

        /// <summary>
        /// Returns the new group's visible row, or -1 for a null group. With no sibling the group
        /// is appended and the last visible row is returned. Otherwise it is inserted right after
        /// the sibling's top-level position, or appended when that position is the last one.
        /// </summary>
        public int InsertGroupItem(PageViewGroup group, PageViewGroup sibling)
        {
            if (group == null) return -1;
            var groupItem = new GroupItem(group);

            if (sibling == null)
            {
                /* Add a new item to the end of the list */
                Add(groupItem);
                return RowCount - 1;
            }
            else
            {
                int index = 0;
                for (int i = 0; i < Count; i++)
                {
                    if (this[i] is GroupItem xItem)
                    {
                        if (sibling.Id == xItem.Id)
                        {
                            index = i;
                            break;
                        }
                    }
                }

                if (index >= 0 && index < Count - 1)
                    Insert(index + 1, groupItem);
                else Add(groupItem);

                // The row is recomputed by Id because the insertion point counts top-level items,
                // while the row counts the children of expanded groups too.
                return FindGroupItemRow(groupItem.Id);
            }
        }

        /// <summary>
        /// An empty Guid never matches. Ids are compared against the top-level items only.
        /// </summary>
        public GroupItem FindGroupItem(Guid groupId)
        {
            if (!groupId.IsEmpty())
            {
                foreach (var item in this)
                {
                    if (item is GroupItem groupItem && groupItem.Id == groupId)
                        return groupItem;
                }
            }

            return null;
        }

        /// <summary>
        /// Each top-level item adds one row, and each expanded group passed over adds one row per
        /// child. For example, an expanded system group with 3 pages puts the next group at row 4:
        /// row 0 for the system group, then 3 for its pages, then 1 more.
        /// </summary>
        public int FindGroupItemRow(Guid groupId)
        {
            int row = -1;
                                                                        /* If no specific group is selected, then We are definitely
                                                                         * "adding" a new group. This gets us to the end of the list. */
            foreach (var item in this)
            {
                row++;
                if (item is GroupItem groupItem)
                {
                    if (groupId == groupItem.Id)
                    {
                        break;
                    }
                    else
                    {
                        if (groupItem.Expanded) row += groupItem.Children.Count;
                    }
                }
            }
            return row;
        }

        /// <summary>
        /// Returns the visible row of a page inside a given group, or -1 when that group is
        /// collapsed or does not hold the page. Because a page may be listed under several groups,
        /// the group Id chooses which copy is meant.
        /// </summary>
        public int FindPageItemRow(Guid groupId, uint pageSerialNumber)
        {
            int row = -1;
            foreach (var item in this)
            {
                row++;
                if (item is GroupItem groupItem)
                {
                    if (groupItem.Expanded)
                    {
                        if (groupItem.Id == groupId)
                        {
                            // Each child adds one row, so the first child of a group at row 2 is
                            // at row 3.
                            foreach (var child in groupItem.Children)
                            {
                                row++;
                                if (child is PageItem pageItem && pageItem.PageViewSerialNumber == pageSerialNumber)
                                    return row;
                            }
                        }
                        else
                        {
                            row += groupItem.Children.Count;
                        }
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// Counts only PageItems sitting directly at the top level, and ignores groups and their
        /// children. With no match, the index of the last top-level PageItem is returned, or -1
        /// when there are none.
        /// </summary>
        public int PageItemRow(int pageNumber)
        {
            int row = -1;
            foreach (var item in this)
            {
                if (item is PageItem pageItem)
                {
                    row++;
                    if (pageNumber == pageItem.PageNumber)
                    {
                        break;
                    }
                }
            }
            return row;
        }

        /// <summary>
        /// Same counting as the page number overload, matching by page view serial number instead.
        /// </summary>
        public int PageItemRow(uint serialNumber)
        {
            int row = -1;
            foreach (var item in this)
            {
                if (item is PageItem pageItem)
                {
                    row++;
                    if (serialNumber == pageItem.PageViewSerialNumber)
                    {
                        break;
                    }
                }
            }
            return row;
        }

        /// <summary>
        /// Matches by reference, so only that exact PageItem instance is found. Pages in collapsed
        /// groups have no visible row and give -1.
        /// </summary>
        public int PageItemRow(PageItem pageItem)
        {
            int row = -1;
            if (pageItem != null)
            {
                foreach (var item in this)
                {
                    if (item is GroupItem groupItem)
                    {
                        row++;
                        if (groupItem.Expanded)
                        {
                            foreach (var child in groupItem.Children)
                            {
                                row++;
                                if (child is PageItem pageItem2 && child == pageItem) return row;
                            }
                        }
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// Returns every PageItem for the given page view across all groups, including the copy
        /// under the system group.
        /// </summary>
        public PageItem[] PageItems(uint pageViewSerialNumber)
        {
            var items = new List<PageItem>();
            foreach (var item in this)
            {
                if (item is GroupItem group)
                {
                    foreach (var child in group.Children)
                    {
                        if (child is PageItem pageItem && pageItem.PageViewSerialNumber == pageViewSerialNumber)
                            items.Add(pageItem);
                    }
                }
            }

            return items.ToArray();
        }

        /// <summary>
        /// Items without a visible row are dropped, so the result can be shorter than the input and
        /// no longer lines up with it position by position.
        /// </summary>
        public int[] PageItemRows(IEnumerable<PageItem> pageItems)
        {
            var rows = new List<int>(Count);
            foreach (var pageItem in pageItems)
            {
                var row = PageItemRow(pageItem);
                if (row >= 0) rows.Add(row);
            }

            return rows.ToArray();
        }

        /// <summary>
        /// Like PageItemRow(PageItem) but also matches group nodes. For example, a collapsed system
        /// group at row 0 and an expanded group with two pages gives that group row 1 and its pages
        /// rows 2 and 3.
        /// </summary>
        public int LayoutItemRow(LayoutTreeGridItem layoutItem)
        {
            int row = -1;
            if (layoutItem != null)
            {
                foreach (var item in this)
                {
                    if (item is GroupItem groupItem)
                    {
                        row++;
                        if (groupItem == layoutItem) return row;

                        if (groupItem.Expanded)
                        {
                            foreach (var child in groupItem.Children)
                            {
                                row++;
                                if (child is PageItem pageItem && child == layoutItem) return row;
                            }
                        }
                    }
                }
            }
            return -1;
        }

        public int[] LayoutItemRows(IEnumerable<LayoutTreeGridItem> layoutItems)
        {
            var rows = new List<int>(Count);
            foreach (var layoutItem in layoutItems)
            {
                var row = LayoutItemRow(layoutItem);
                if (row >= 0) rows.Add(row);
            }

            return rows.ToArray();
        }

        /// <summary>
        /// Document table indices of the user groups in tree order; the system group is skipped
        /// because it has no table entry.
        /// </summary>
        public int[] GroupItemIndices
        {
            get
            {
                var indices = new List<int>();
                foreach (var item in this)
                {
                    if (item is GroupItem group)
                    {
                        if (!group.IsSystemGroupItem) indices.Add(group.Index);
                    }
                }
                return indices.ToArray();
            }
        }
    }

    /// <summary>
    /// Records a tree item as the group Id and page serial number, which stay valid after Fill
    /// replaces all the item objects, rather than as an item reference.
    /// </summary>
    internal class SelectionState
    {
        public Guid PageGroupId { get; private set; } = Guid.Empty;
        public uint PageViewSerialNumber { get; private set; } = 0;

        /// <summary>
        /// A null item leaves both values empty. For a page, the Id comes from its parent group, so
        /// the page must already sit under a GroupItem.
        /// </summary>
        public SelectionState(LayoutTreeGridItem layoutItem)
        {
            if (layoutItem != null)
            {
                if (layoutItem is GroupItem groupItem) /* The layout item is a GroupItem. */
                {
                    PageGroupId = groupItem.Id;
                }
                else if (layoutItem is PageItem pageItem) /* The layout item is a PageItem. */
                {
                    PageGroupId = pageItem.GroupItem.Id;
                    PageViewSerialNumber = pageItem.PageViewSerialNumber;
                }
            }
        }

        /// <summary>
        /// Page view serial numbers are taken to be non-zero, so zero marks a selection of a group
        /// or of nothing.
        /// </summary>
        public bool IsGroupItem => PageViewSerialNumber == 0;
    }

    internal abstract class LayoutTreeGridItem : TreeGridItem
    {
        private uint m_document_serial_number;

        protected LayoutTreeGridItem()
        {
        }

        abstract public string ResourceId { get; }
        abstract public string Name { get; }
        abstract public string DisplayNumber { get; }
        abstract public string DisplaySize { get; }
        abstract public string Description { get; }

        /// <summary>
        /// Every icon is requested at 16 by 16 pixels.
        /// </summary>
        static private Size g_size = new(16, 16);

        public uint DocumentSerialNumber => m_document_serial_number;
        /// <summary>
        /// Looked up again on each read, so it is null once the document is closed.
        /// </summary>
        public RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
        public Image Icon => Icons.TryGet(ResourceId, g_size);

        /// <summary>
        /// A stored copy set by SetDisplayName and SetDisplayDescription; unlike Name and
        /// Description it does not follow later changes until those are called again.
        /// </summary>
        public string DisplayName { get; set; }
        public string DisplayDescription { get; set; }

        public void SetDisplayName() => DisplayName = Name;
        public void SetDisplayDescription() => DisplayDescription = Description;

        protected void SetDocumentSerialNumber(uint documentSerialNumber) => m_document_serial_number = documentSerialNumber;
    }

    internal class PageItem : LayoutTreeGridItem
    {
        /// <summary>
        /// A null view leaves the serial number at 0, so PageView, Name and PageNumber return null
        /// or -1.
        /// </summary>
        public PageItem(RhinoPageView view)
        {
            if (view != null)
            {
                PageViewSerialNumber = view.RuntimeSerialNumber;
                Expanded = true;
                SetDocumentSerialNumber(view.Document.RuntimeSerialNumber);
                SetDisplayName();
                SetDisplayDescription();
            }
        }

        public override string ResourceId
        {
            get
            {
                // The icon depends on the parent, so it is only right after the item has been
                // added to a group.
                return InSystemGroup ? ResourceIds.Svg_Layouts16x16Svg : ResourceIds.Svg_GroupedLayout16x16Svg;
            }
        }

        public override string Name => PageView?.PageName;

        /// <summary>
        /// Page numbers are zero-based, so page 0 shows as "1"; a missing view shows nothing.
        /// </summary>
        public override string DisplayNumber
        {
            get
            {
                int page_number = PageNumber;
                if (page_number >= 0) return (page_number + 1).ToString();
                return null;
            }
        }

        public override string DisplaySize
        {
            get
            {
                var pageView = PageView;
                if (pageView != null)
                {
                    var doc = pageView.Document;
                    if (doc != null)
                    {
                        // A known paper size is shown by name; otherwise the size is printed with
                        // one decimal, such as "8.5 x 11.0" followed by the page unit system's
                        // name.
                        var result = StandardPageName(pageView.PageWidth, pageView.PageHeight, doc.PageUnitSystem);
                        if (string.IsNullOrEmpty(result))
                        {
                            var units = Localization.UnitSystemName(doc.PageUnitSystem, false, false, true);
                            var width = pageView.PageWidth;
                            var height = pageView.PageHeight;
                            result = $"{width:F1} x {height:F1} {units}"; /* Convert to string. */
                        }
                        return result;
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Puts the size in a fixed orientation before comparing: in portrait width and height are
        /// used as given, otherwise they are swapped, so a landscape sheet is compared with its
        /// short side as the width. Both sides are scaled into each entry's units, and a match must
        /// be within 0.01 of those units. For example, 215.9 x 279.4 millimeters against an 8.5 x
        /// 11 inch entry scales by 1/25.4 to 8.5 x 11 and matches.
        /// </summary>
        private string StandardPageName(double width, double height, UnitSystem unitSystem)
        {
            bool isPortrait = height > width;
            foreach (var page in g_standardPages)
            {
                double scale = RhinoMath.UnitScale(unitSystem, page.UnitSystem);
                double currentWidth = isPortrait ? width * scale : height * scale;
                double currentHeight = isPortrait ? height * scale : width * scale;

                if (Math.Abs(page.Width - currentWidth) < 0.01 && Math.Abs(page.Height - currentHeight) < 0.01)
                    return page.Name;
            }
            return null;
        }

        public override string Description => PageView?.Description;

        public uint PageViewSerialNumber { get; private set; } = 0;

        /// <summary>
        /// Built once for the type and shared by every PageItem.
        /// </summary>
        static private readonly StandardPage[] g_standardPages = StandardPage.GetRhinoPDFPageSizes().ToArray();

        public RhinoPageView PageView => RhinoView.FromRuntimeSerialNumber(PageViewSerialNumber) as RhinoPageView;

        public int PageNumber
        {
            get
            {
                var pageView = PageView;
                // -1 stands for a view that no longer exists.
                return pageView != null ? PageView.PageNumber : -1;
            }
        }

        /// <summary>
        /// True only when the document's active view is this very page view.
        /// </summary>
        public bool IsActiveLayout
        {
            get
            {
                bool is_active = false;
                var pageView = PageView;
                if (pageView != null)
                {
                    var doc = pageView.Document;
                    if (doc != null)
                    {
                        var view = doc.Views.ActiveView;
                        if (view != null)
                            is_active =
                                view.RuntimeSerialNumber == pageView.RuntimeSerialNumber;
                    }
                }

                return is_active;
            }
        }

        /// <summary>
        /// Null when the item has no parent yet or its parent is not a group.
        /// </summary>
        public GroupItem GroupItem
        {
            get
            {
                var parent = Parent;
                if (parent != null) return parent as GroupItem;
                return null;
            }
        }

        public bool InSystemGroup
        {
            get
            {
                var parent = Parent;
                if (parent != null && parent is SystemGroupItem) return true;
                return false;
            }
        }

        public bool InGroup => !InSystemGroup;

        public override string ToString() => Name;

        /* Comparison values to use for sorting. */
        static public int ComparePageNumbers(PageItem a, PageItem b)
        {
            if (a.PageNumber == -1) return 1;
            if (b.PageNumber == -1) return -1;
            return a.PageNumber.CompareTo(b.PageNumber);
        }

        static public int ComparePageNames(PageItem a, PageItem b)
        {
            return string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase);
        }
    }

    internal class GroupItem : LayoutTreeGridItem
    {
        /// <summary>
        /// The group's stored expanded state is copied once here, through the base setter, so it is
        /// not written to settings.
        /// </summary>
        public GroupItem(PageViewGroup group)
        {
            if (group != null)
            {
                Id = group.Id;
                base.Expanded = group.IsExpanded;
                SetDocumentSerialNumber(group.ModelSerialNumber);
                SetDisplayName();
                SetDisplayDescription();
            }
        }

        public override string ResourceId => ResourceIds.Svg_LayoutGroups16x16Svg;
        public override string Name
        {
            get
            {
                // Resolved through PageGroup on each read, so a removed group gives null.
                var group = PageGroup;
                if (group != null) return group.Name;
                return null;
            }
        }

        public override string DisplayNumber => null;

        public override string DisplaySize => null;

        public override string Description => PageGroup?.Description;

        public Guid Id { get; private set; }

        public virtual int Index
        {
            get
            {
                var group = PageGroup;
                return group != null ? group.Index : -1;
            }
        }

        public virtual int SortIndex
        {
            get
            {
                var group = PageGroup;
                return group != null ? group.SortIndex : -1;
            }
        }

        /// <summary>
        /// A fresh lookup by Id in the document's group table on every call; null when the document
        /// is closed or the group is gone.
        /// </summary>
        public virtual PageViewGroup PageGroup
        {
            get
            {
                var doc = Document;
                if (doc != null) return doc.PageViewGroups.FindId(Id);
                return null;
            }
        }

        /// <summary>
        /// Members are ordered by page number; a missing group gives an empty array.
        /// </summary>
        public virtual RhinoPageView[] GetMembers()
        {
            var group = PageGroup;
            return group != null ? group.GetMembers().OrderBy(x => x.PageNumber).ToArray() : Array.Empty<RhinoPageView>();
        }

        /// <summary>
        /// Fetches and sorts the member list again on every call.
        /// </summary>
        public bool IsMember(uint pageViewSerialNumber)
        {
            var views = GetMembers();
            return views.Any(x => x.RuntimeSerialNumber == pageViewSerialNumber);
        }

        public bool IsSystemGroupItem => this is SystemGroupItem;
    }

    internal class SystemGroupItem : GroupItem
    {
        private readonly PageViewGroup m_group;

        /// <summary>
        /// The group object is made here and never added to the document's group table; PageGroup
        /// returns this same object.
        /// </summary>
        public static SystemGroupItem Create(uint documentSerialNumber)
        {
            var group = new PageViewGroup
            {
                Name = Localization.LocalizeString("All Layouts", 3385), /* "All Layouts" */
                Id = new Guid("FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF")    /* Very important. DO NOT CHANGE THIS *EVER*
                                                                          * because filtering via PageViewGroup.Id is
                                                                         * how we are indentifying the System Group. */
            };
            return new SystemGroupItem(group, documentSerialNumber);
        }

        /// <summary>
        /// The base constructor runs before m_group is set, so its virtual PageGroup call sees null
        /// and stores a null name. The serial number and display text are therefore set again here,
        /// and the saved expanded state is then loaded over the group's own default.
        /// </summary>
        private SystemGroupItem(PageViewGroup group, uint documentSerialNumber) : base(group)
        {
            m_group = group;
            SetDocumentSerialNumber(documentSerialNumber);
            SetDisplayName();
            SetDisplayDescription();
            LoadSettings();
        }

        public override PageViewGroup PageGroup => m_group;
        /* This is not a real DocObjects.PageViewGroup instance. */
        /* We create it on demand anytime we need one, ie for the
         * TreeGrid, and for anyone else who calls through the PageGroup
         * property. This means it won't be counted in the PageViewGroupTable
         * as a member of the document. */

        public override int Index => -1;
        /// <summary>
        /// -1 keeps the system group out of the document's index and sort orders.
        /// </summary>
        public override int SortIndex => -1;

        /// <summary>
        /// Lists every page view of the document, sorted by page number, not the members of any one
        /// group.
        /// </summary>
        public override RhinoPageView[] GetMembers()
        {
            var doc = Document;
            if (doc != null) {
                var views = doc.Views.GetPageViews();
                if (views != null && views.Length > 0) return views.OrderBy(x => x.PageNumber).ToArray();
            }
            return Array.Empty<RhinoPageView>();
        }

        /// <summary>
        /// Each assignment is also saved under a hidden "LayoutsPanel" entry of the application
        /// settings, so the choice is shared by all documents and reused by the next system group
        /// that is created.
        /// </summary>
        public override bool Expanded
        {
            get => base.Expanded;
            set
            {
                base.Expanded = value;
                var settings = PersistentSettings.RhinoAppSettings.AddChild("LayoutsPanel");
                if (settings != null)
                {
                    settings.HiddenFromUserInterface = true;
                    settings.SetBool("Expanded", base.Expanded);
                }
            }
        }

        /// <summary>
        /// For changes that should not be saved, such as Fill expanding the group to show filter
        /// results.
        /// </summary>
        public void SetExpanded(bool expanded)
        {
            /* Without using AppSettings. */
            base.Expanded = expanded;
        }

        /// <summary>
        /// When the key has never been saved, the expanded state from the base constructor stays in
        /// place.
        /// </summary>
        private void LoadSettings()
        {
            var settings = PersistentSettings.RhinoAppSettings.AddChild("LayoutsPanel");
            if (settings != null)
            {
                settings.HiddenFromUserInterface = true;
                bool result;
                if (settings.TryGetBool("Expanded", out result)) base.Expanded = result;
            }
        }
    }
}
