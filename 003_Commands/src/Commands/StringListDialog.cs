/*
 * Shows a resizable modal dialog that lists the given strings. Selecting a row records its text,
 * which SelectedString returns, or an empty string if nothing was ever selected.
 */
using System.Collections.Generic;

using Eto.Forms;
using Eto.Drawing;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
    class StringListDialog : CommandDialog
    {
        string _selectedString = "";
        
        public StringListDialog(string title, IEnumerable<string> strings)
        {
            SavePosition = true;
            this.UseRhinoStyle();
            Style = Rhino.UI.Panels.EtoPanelStyleName;
            ShowHelpButton = false;
            Title = title;
            Resizable = true;
            MinimumSize = new Size(300, 360);

            var listbox = new ListBox();
            foreach (var s in strings)
            {
                listbox.Items.Add(s);
            }

            // Only ListItem selections update the text, so a cleared selection keeps the last
            // chosen string.
            listbox.SelectedValueChanged += (s, e) =>
            {
                if (listbox.SelectedValue is ListItem)
                {
                    _selectedString = ((ListItem)(listbox.SelectedValue)).Text;
                }
            };

            Content = listbox;
        }

        public string SelectedString()
        {
            return _selectedString;
        }
    }
}
