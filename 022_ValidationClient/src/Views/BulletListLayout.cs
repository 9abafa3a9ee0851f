/*
 * Table layout listing one item per row: a bullet cell followed by a control. Overloads wrap a
 * label as a link that opens a URL or runs a click handler.
 */
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;

namespace ValidationClient.Views
{
  class BulletListLayout : TableLayout
  {
    public void AddItem(string label, string url)
    {
      // UseShellExecute has the system open the URL with its default handler.
      AddItem(label, (sender, e) => System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true }));
    }

    public void AddItem(string label, EventHandler<EventArgs> clickHandler)
    {
      var control = new WrappingLinkLabel { Text = label };
      control.Click += clickHandler;

      AddItem(control);
    }

    public void AddItem(Control control)
    {
      var cells = new List<TableCell>
      {
        new TableCell(new Label { Text = "•" }),
        new TableCell(control),
      };

      Rows.Add(new TableRow(cells));
    }
  }
}
