/*
 * Models a tree of named sections and shows it in Eto either as an expandable tree or as a flat
 * grid with a search filter. A Section is itself the list of its child sections. SectionTreeItem
 * mirrors that tree for a TreeGridView, while SectionListGridView flattens it into rows. Entries
 * that implement ISection build the content for a selection, either through a supplied delegate or
 * through a button that opens a window. Both views derive from SectionList, which exposes the
 * hosted control, the selected ISection and a change event.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile
{
    public class Section : System.Collections.Generic.List<Section>, ISectionName
    {
        public string Text { get; set; }
        public Section() { }
        /// <summary>
        /// Children are copied in ascending Text order, ignoring case under the current culture, so
        /// "beta", "Alpha" becomes "Alpha", "beta"; later Add calls are not sorted.
        /// </summary>
        public Section(string text, System.Collections.Generic.IEnumerable<Section> sections) : base(sections.OrderBy(r => r.Text, StringComparer.CurrentCultureIgnoreCase).ToArray()) { Text = text; }
    }

    /// <summary>
    /// Wraps a Section and, recursively, each of its descendants, so the tree grid gets one item
    /// per section node; the root item also serves as the grid's data store.
    /// </summary>
    public class SectionTreeItem : System.Collections.Generic.List<SectionTreeItem>, ITreeGridItem<SectionTreeItem>, ITreeGridStore<SectionTreeItem>
    {
        public Section Section { get; private set; }

        public string Text { get { return Section.Text; } }

        public bool Expanded { get; set; }

        public bool Expandable { get { return Count > 0; } }

        public SectionTreeItem(Section section)
        {
            Section = section;
            Expanded = true;
            foreach (var child in section)
            {
                var item = new SectionTreeItem(child);
                // Parent links let the tree grid walk upward from a child; the root keeps null
                // unless Parent is set from outside.
                item.Parent = this;
                Add(item);
            }
        }

        public ITreeGridItem Parent { get; set; }
    }

    public class SectionItem : Section, ISection
    {
        public Func<Control> Creator { get; set; }
        /// <summary>
        /// Creator must be assigned before content is requested, since invoking a null delegate
        /// throws.
        /// </summary>
        public Control CreateContent() { return Creator(); }
    }

    /// <summary>
    /// Content is a centered button that opens a window when clicked; the window comes from the
    /// delegate given to the constructor or, when none was given, from GetWindow, which a subclass
    /// can override.
    /// </summary>
    public class WindowSection : Section, ISection
    {
        private Func<Window> Func { get; set; }
        public WindowSection(string text = null)
        {
            Text = text;
        }

        public WindowSection(string text, Func<Window> f)
        {
            Func = f;
            Text = text;
        }

        protected virtual Window GetWindow()
        {
            return null;
        }

        public Control CreateContent()
        {
            var showButton = new Button
            {
                Text = string.Format("Show the {0} test", Text)
            };
            var layout = new DynamicLayout();
            layout.AddCentered(showButton);
            showButton.Click += (sender, e) =>
            {					
                try
                {
                    // A supplied delegate takes precedence over GetWindow; with neither, window is
                    // null and the click does nothing.
                    var window = Func != null ? Func() : GetWindow();
                    if (window != null)
                    {
                        // A Dialog runs modally and blocks until closed, a Form is shown without
                        // blocking, and a window of any other type is ignored.
                        var dialog = window as Dialog;
                        if (dialog != null)
                        {
                            dialog.ShowModal();
                            return;
                        }

                        var form = window as Form;
                        if (form != null)
                        {
                            form.Show();
                            return;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception from creating or showing the window is logged with its
                    // innermost exception and does not escape the click handler.
                    Log.Write(this, "Error loading section: {0}", ex.GetBaseException());
                }
            };
            return layout;
        }
    }

    public interface ISection : ISectionName
    {
        Control CreateContent();
    }

    public interface ISectionName
    {
        string Text { get; }
    }

    public abstract class SectionList
    {
        public abstract Control Control { get; }
        public abstract ISection SelectedItem { get; }

        public string SectionTitle
        {
            get
            {
                var section = SelectedItem as Section;
                return section != null ? section.Text : null;
            }
        }

        public event EventHandler SelectedItemChanged;

        protected void OnSelectedItemChanged(object sender, EventArgs e)
        {
            // Passes on the original sender, so handlers see the underlying grid rather than this
            // list; the null check covers having no subscribers.
            if (SelectedItemChanged != null) SelectedItemChanged(sender, e);
        }

        public abstract void Focus();
    }

    public class SectionListTreeGridView : SectionList
    {
        TreeGridView treeView;

        public override Control Control
        {
            get
            {
                return treeView;
            }
        }

        public override void Focus()
        {
            Control.Focus();
        }

        public override ISection SelectedItem
        {
            get
            { 
                var item = treeView.SelectedItem as SectionTreeItem;
                // Group nodes are plain Section objects that do not implement ISection, so
                // selecting one yields null.
                return item != null ? item.Section as ISection : null;
            }
        }

        public SectionListTreeGridView(System.Collections.Generic.IEnumerable<Section> topNodes)
        {
            treeView = new TreeGridView();
            treeView.Style = "sectionList";
            treeView.ShowHeader = false;
            treeView.Columns.Add(new GridColumn
            {
                DataCell = new TextBoxCell
                {
                    Binding = new PropertyBinding<string>("Text")
                }
            });
            // The given sections become the sorted first level under a "Top" root, whose tree item
            // is the store.
            treeView.DataStore = new SectionTreeItem(new Section("Top", topNodes));
            treeView.SelectedItemChanged += OnSelectedItemChanged;
        }
    }


    public class SectionListGridView : SectionList
    {
        DynamicLayout layout;
        GridView gridView;
        SearchBox filterText;
        /// <summary>
        /// One grid row: the section's name, the name of its top-level group, and the section
        /// itself for selection.
        /// </summary>
        class MyItem
        {
            public string Name { get; set; }

            public string SectionName { get; set; }

            public Section Section { get; set; }
        }

        public override Control Control
        {
            get { return layout; }
        }

        public override ISection SelectedItem
        {
            get
            {
                var item = gridView.SelectedItem as MyItem;
                return item != null ? item.Section as ISection : null;
            }
        }

        public override void Focus()
        {
            filterText.Focus();
        }

        public SectionListGridView(System.Collections.Generic.IEnumerable<Section> topNodes)
        {

            gridView = new GridView
            {
                Columns =
                {
                    new GridColumn
                    {
                        HeaderText = "Name",
                        Width = 100,
                        AutoSize = false,
                        DataCell = new TextBoxCell("Name"),
                        Sortable = true
                    },
                    new GridColumn
                    {
                        HeaderText = "Section",
                        DataCell = new TextBoxCell("SectionName"),
                        Sortable = true
                    }
                }
            };
            var items = new FilterCollection<MyItem>();
            System.Collections.Generic.IEnumerable<Section> topLevel = topNodes;
            // Only the second level becomes rows: for top nodes A{x,y} and B{z} the rows are (x,
            // A), (y, A), (z, B); top nodes and deeper levels get no rows.
            foreach (var topLevelItem in topLevel)
            {
                foreach (var item in topLevelItem)
                {
                    items.Add(new MyItem { Name = item.Text, SectionName = topLevelItem.Text, Section = item });
                }
            }
            gridView.DataStore = items;
            gridView.SelectionChanged += OnSelectedItemChanged;

            layout = new DynamicLayout();
            layout.Add(filterText = new SearchBox { PlaceholderText = "Filter" });
            layout.Add(gridView);
            filterText.TextChanged += (s, e) =>
            {
                // Null or all-space text gives no terms, which clears the filter and shows every
                // row.
                var filterItems = (filterText.Text ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (filterItems.Length == 0)
                    items.Filter = null;
                else
                    items.Filter = i =>
                    {
                        // Every term must occur, ignoring case, in Name or SectionName; with "ed
                        // ba", "Editor" in group "Basic" passes, but "Editor" in group "Misc"
                        // fails on "ba".
                        foreach (var filter in filterItems)
                        {
                            if (i.Name.IndexOf(filter, StringComparison.CurrentCultureIgnoreCase) == -1
                                && i.SectionName.IndexOf(filter, StringComparison.CurrentCultureIgnoreCase) == -1)
                            {
                                return false;
                            }
                        }
                        return true;
                    };
            };
        }
    }
}
