using Ed.Common;
using Eto.Drawing;
using Eto.Forms;
using System;
using System.Collections.Generic;

namespace Ed.Eto.forms
{
    /// <summary>
    /// Borderless floating form that hosts an AutocompleteGridView. Item loading, filtering and
    /// selection calls are passed straight to the grid, and closing is reported through
    /// FormHasBeenClosed and the callback given to the constructor.
    /// </summary>
    internal class AutocompleteWindow : FloatingForm
    {
        /// <summary>
        /// Set to true when the Closing event fires; nothing in this class sets it back to false.
        /// </summary>
        public bool FormHasBeenClosed;

        AutocompleteGridView completionsGV;

        public AutocompleteWindow(Action callWhenClosing)
        {
            Init(callWhenClosing: callWhenClosing);
        }

        public void SetWindowLocation(int x, int y)
        {
            Location = new Point(x, y);
        }

        public void SetCompletionItems(IList<CompletionItem> completionItems)
        {
            this.completionsGV.SetCompletionItems(completionItems);
        }

        public void FilterCompletionItems(string startsWithText, bool resetFilter)
        {
            this.completionsGV.FilterCompletionItems(startsWithText, resetFilter);   
        }

        public void NextSelectedItem()
        {
            this.completionsGV.NextSelectedItem();
        }

        public void PreviousSelectedItem()
        {
            this.completionsGV.PreviousSelectedItem();
        }

        public CompletionItem SelectedCompletionItem => this.completionsGV.SelectedCompletionItem;

        /// <summary>
        /// Returns false instead of throwing when the grid is absent.
        /// </summary>
        public bool HasCompletionItems => completionsGV?.HasCompletionItems ?? false;

        private void Init(Action callWhenClosing)
        {
            this.ClientSize = new Size(300, 600);
            this.WindowStyle = WindowStyle.None;
            // Showing the form does not activate it.
            this.ShowActivated = false;
            this.completionsGV = new AutocompleteGridView();
            this.completionsGV.Border = BorderType.None;

            // The grid gets a fixed height of 200 inside the 300 by 600 client area.
            this.completionsGV.Height = 200;

            var layout = new TableLayout
            {
                Rows = { this.completionsGV }
            };
            this.Content = layout;

            // The flag is set before the callback runs, so the callback already sees the form as
            // closed.
            this.Closing += (s, e) => { 
                FormHasBeenClosed = true;
                callWhenClosing?.Invoke();
            };
        }
    }
}
