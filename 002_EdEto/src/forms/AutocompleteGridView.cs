/*
 * Shows completion items in a headerless grid with two read-only columns, kind then label. It
 * keeps two lists: the full set from the last load, and a filtered subset that is bound as the
 * grid's DataStore, so adding to or clearing the filtered list changes what the grid shows.
 * SetCompletionItems loads both lists, FilterCompletionItems narrows the shown list by a
 * case-insensitive label prefix, and NextSelectedItem and PreviousSelectedItem move the selection
 * with wrap-around.
 */
using Ed.Common;
using Eto.Forms;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Ed.Eto.forms
{
    internal class AutocompleteGridView : GridView
    {
        /// <summary>
        /// Every item from the last SetCompletionItems call; a reset filter starts from this list.
        /// </summary>
        ObservableCollection<CompletionItem> completionItems;
        /// <summary>
        /// Bound as the DataStore, so it is only cleared and refilled in place, never replaced, or
        /// the grid would lose its binding.
        /// </summary>
        ObservableCollection<CompletionItem> filteredCompletionItems;

        public void SetCompletionItems(IList<CompletionItem> completionItems)
        {
            this.filteredCompletionItems.Clear();
            this.completionItems.Clear();

            if (completionItems != null && completionItems.Count > 0)
            {
                foreach (var item in completionItems)
                {
                    this.completionItems.Add(item);
                    this.filteredCompletionItems.Add(item);
                }
            }

            // Selects the first row when items were given, otherwise -1, which leaves no row
            // selected.
            SelectRow((completionItems?.Count ?? 0) > 0 ? 0 : -1);
        }

        public void FilterCompletionItems(string startWithText, bool resetFilter)
        {
            if (HasUnfilteredCompletionItems)
            {
                // With resetFilter the search starts over from the full list, so a shorter prefix
                // can bring items back; without it the current subset is narrowed further, e.g.
                // "Con" showing Console and Const, then "Cons" keeps both.
                var matchingItems = (resetFilter ? completionItems : filteredCompletionItems)
                    .Where(ci => ci.label.StartsWith(startWithText, StringComparison.OrdinalIgnoreCase))
                    .ToList();

                if (matchingItems.Count > 0)
                {
                    this.filteredCompletionItems.Clear();
                    foreach (var item in matchingItems)
                    {
                        this.filteredCompletionItems.Add(item);
                    }
                    this.SelectRow(0);
                }
                else
                {
                    // No match empties the grid, but completionItems is untouched, so a later
                    // reset filter can restore items.
                    this.filteredCompletionItems.Clear();
                }
            }
        }

        public void NextSelectedItem()
        {
            // The prefix increment assigns SelectedRow before SelectRow runs; reaching Count wraps
            // to the top, e.g. with 3 rows, row 2 moves to 3 and then to 0.
            var newSelectedRow = ++SelectedRow;
            this.SelectRow(newSelectedRow == this.filteredCompletionItems.Count ? 0 : newSelectedRow);
        }

        public void PreviousSelectedItem()
        {
            // Moving up from row 0 gives -1, which wraps to the last row.
            var newSelectedRow = --SelectedRow;
            this.SelectRow(newSelectedRow == -1 ? this.filteredCompletionItems.Count - 1 : newSelectedRow);
        }

        public CompletionItem SelectedCompletionItem => SelectedItem as CompletionItem;

        /// <summary>
        /// Reflects only what the grid currently shows, not the full list.
        /// </summary>
        public bool HasCompletionItems => filteredCompletionItems != null && filteredCompletionItems.Count > 0;

        public bool HasUnfilteredCompletionItems => completionItems != null && completionItems.Count > 0;

        public AutocompleteGridView()
        {
            this.ShowHeader = false;

            this.completionItems = new ObservableCollection<CompletionItem>();
            this.filteredCompletionItems = new ObservableCollection<CompletionItem>();
            this.DataStore = this.filteredCompletionItems;

            this.Columns.Add(new GridColumn()
            {
                DataCell = new TextBoxCell { Binding = Binding.Property<CompletionItem, string>(ci => ci.kind) },
                Editable = false,
                Resizable = true,
                Sortable = false,
                AutoSize = true
            });
            this.Columns.Add(new GridColumn()
            {
                DataCell = new TextBoxCell { Binding = Binding.Property<CompletionItem, string>(ci => ci.label) },
                Editable = false,
                Resizable = true,
                Sortable = false,
                AutoSize = true
            });
        }
    }
}
