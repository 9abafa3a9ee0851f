/*
 * A two-column Eto grid that lists the items of a FilterCollection. The first column is a +/-
 * image column showing each item's Selected flag, and the second shows its name. Clicking a row's
 * image cell flips the Selected flag of that row and of every other selected row together.
 * Clicking the +/- header sets all items to one state, and clicking the name header switches the
 * sort order. Each change to Selected is followed by a call to the view model's
 * DefaultButtonEnabledChanged, and the grid's DataStore is the collection object it was given.
 */
namespace Commands.Commands.ExportBlockAttributes
{
    using Eto.Forms;
    using Rhino.Resources;
    using Rhino.UI;
    using System;
    using System.Linq;

    internal class BlockGridView : GridView
    {
        /// <summary>
        /// Value the +/- header applies on its next click. It starts false, so the first click
        /// clears every item, the second selects every item, and so on.
        /// </summary>
        bool m_check_state = false;
        /// <summary>
        /// Sort flag for the name header. It starts false, so the first click sorts names Z to A
        /// and the next click sorts them A to Z.
        /// </summary>
        bool m_desc = false;

        public BlockGridView(ExportBlockAttributesViewModel viewModel, FilterCollection<BlockGridItem> collection, string headerText) : base()
        {
            DataContext = ViewModel = viewModel;

            Height = 150;
            ShowHeader = true;
            Border = BorderType.Line;
            GridLines = GridLines.Both;
            AllowColumnReordering = false;
            AllowMultipleSelection = true;

            // Row height is the font's height for a sample string with tall and descending
            // letters, rounded up, plus 4, and never less than 20. A measured 17.2 gives 18 + 4 =
            // 22.
            RowHeight = Math.Max(20, (int)Math.Ceiling(EtoFonts.NormalFont.MeasureString("Awjqt").Height) + 4);

            Columns.Add(new GridColumn
            {
                HeaderText = "+/-",
                DataCell = new ImageViewCell("SelectedImage"),
                Editable = false,
                Sortable = true,
                Expand = false,
                AutoSize = true,
                Resizable = false,
                HeaderToolTip = Localization.LocalizeString("Click +/– to select or deselect all", 2749),
            });

            Columns.Add(new GridColumn
            {
                HeaderText = headerText,
                DataCell = new TextBoxCell("Name"),
                Editable = false,
                Sortable = true,
                AutoSize = true,
                Expand = true
            });

            ColumnHeaderClick += (_, args) =>
            {
                PerformColumnSorting(args);
            };

            DataStore = Collection = collection;
        }

        public ExportBlockAttributesViewModel ViewModel { get; private set; }

        public FilterCollection<BlockGridItem> Collection { get; private set; }

        protected override void OnMouseUp(MouseEventArgs args)
        {
            base.OnMouseUp(args);

            if ((args.Buttons & MouseButtons.Primary) == 0) // not a left-click
            {
                return;
            }

            var cell = GetCellAt(args.Location);
            // Because of the null-conditional chain, a click outside any cell also returns here,
            // since null is not equal to 0.
            if (cell?.Column?.DisplayIndex != 0) // click wasn't in the image column
            {
                return;
            }

            if (cell.RowIndex == -1) // click wasn't in a row
            {
                return;
            }

            ModifySelectedStates(cell.RowIndex);
        }

        private void ModifySelectedStates(int selectedRow)
        {
            try
            {
                // A click on an unselected row adds it to the selection, so the toggle below
                // always includes the clicked row.
                if (!SelectedRows.Contains(selectedRow))
                {
                    SelectRow(selectedRow);
                }

                if (!SelectedRows.Any())
                {
                    return;
                }

                var clickedItem = Collection.ElementAtOrDefault(selectedRow);
                if (clickedItem is null)
                {
                    return;
                }

                // The clicked row decides the new state for the whole selection. If it was
                // Selected, every selected row becomes unselected, including rows that were not
                // Selected before.
                bool state = !clickedItem.Selected;

                foreach (var row in SelectedRows.ToList())
                {
                    Collection[row].Selected = state;
                }

                // Only the changed rows are reloaded, through the application's Invoke on the UI
                // thread.
                Application.Instance.Invoke(() => ReloadData(SelectedRows));

                ViewModel?.DefaultButtonEnabledChanged();
            }
            catch { }
        }

        private void PerformColumnSorting(GridColumnEventArgs args)
        {
            if (args.Column.DisplayIndex == 0)
            {
                foreach (var item in Collection)
                {
                    item.Selected = m_check_state;
                }

                m_check_state = !m_check_state;
                // Every item changed, so the whole collection is refreshed rather than single
                // rows.
                Collection.Refresh();
                ViewModel?.DefaultButtonEnabledChanged();
            }

            if (args.Column.DisplayIndex == 1)
            {
                if (m_desc)
                {
                    Collection.Sort = (x, y) => string.Compare(x.Name, y.Name, StringComparison.InvariantCulture);
                }
                else
                {
                    Collection.Sort = (x, y) => string.Compare(y.Name, x.Name, StringComparison.InvariantCulture);
                }

                m_desc = !m_desc;
            }
        }
    }

}
